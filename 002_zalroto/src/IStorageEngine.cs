namespace ___zalroto
{
    /// <summary>
    /// The type that both native licensing bindings, 32-bit and 64-bit, stand for.
    /// </summary>
    public interface IStorageEngine
    {
    }
}
