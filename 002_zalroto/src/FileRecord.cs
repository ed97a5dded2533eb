using System.Runtime.InteropServices;

namespace ___zalroto
{
    /// <summary>
    /// The feature information that Bit_GetFeatureInfo fills in, marshalled by reference.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct FileRecord
    {
    }
}
