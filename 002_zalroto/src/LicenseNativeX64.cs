using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;

namespace ___zalroto
{
    /// <summary>
    /// 64-bit twin of LicenseNative. The entry points and signatures must stay identical to the
    /// 32-bit class, and only the library name differs, so a change to one class has to be made in
    /// both.
    /// </summary>
    public sealed class LicenseNativeX64 : IStorageEngine
    {

        /// <summary>
        /// Unlike the other bindings this one is public, so callers outside the class can sign in
        /// directly. The resulting handle is written back through the ref argument.
        /// </summary>
        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_Login")]
        public static extern int Login(string p0, string p1, byte[] p2, ref UInt32 handle, int p4);

        /// <summary>
        /// Extended sign-in. It returns the handle through the ref argument just as Login does.
        /// </summary>
        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_LoginEx")]
        private static extern int LoginEx(string p0, string p1, UInt32 p2, string p3, byte[] p4, ref UInt32 handle, int p6);

        /// <summary>
        /// Releases the session tied to the handle.
        /// </summary>
        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_Logout")]
        private static extern int Logout(UInt32 handle);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_ConvertFeature")]
        private static extern int ConvertFeature(UInt32 handle, UInt32 p1, UInt32 p2, UInt32 p3, UInt32 p4, UInt32 p5, ref UInt32 p6);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_ReadFeature")]
        private static extern int ReadFeature(UInt32 handle, UInt32 p1, ref UInt32 p2);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_WriteFeature")]
        private static extern int WriteFeature(UInt32 handle, UInt32 p1, UInt32 p2);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_EncryptFeature")]
        private static extern int EncryptFeature(UInt32 handle, UInt32 p1, byte[] p2, byte[] p3, UInt32 p4);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_DecryptFeature")]
        private static extern int DecryptFeature(UInt32 handle, UInt32 p1, byte[] p2, byte[] p3, UInt32 p4);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_QueryFeature")]
        private static extern int QueryFeature(UInt32 handle, UInt32 p1, ref UInt32 p2);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_ReleaseFeature")]
        private static extern int ReleaseFeature(UInt32 handle, UInt32 p1, ref UInt32 p2);

        /// <summary>
        /// The FileRecord layout must match the native structure under 64-bit packing as well.
        /// </summary>
        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_GetFeatureInfo")]
        private static extern int GetFeatureInfo(UInt32 handle, UInt32 p1, ref FileRecord p2);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_GetDataItemNum")]
        private static extern int GetDataItemNum(UInt32 handle, ref UInt32 p1);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_GetDataItemName")]
        private static extern int GetDataItemName(UInt32 handle, UInt32 p1, byte[] p2, ref UInt32 p3);

        /// <summary>
        /// The caller allocates the byte buffer, and the ref length carries a value back from the
        /// native side.
        /// </summary>
        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_GetDataItem")]
        private static extern int GetDataItem(UInt32 handle, string p1, byte[] p2, ref UInt32 p3);

        /// <summary>
        /// The final argument gives how many bytes of the array are stored, so it must be no larger
        /// than the array.
        /// </summary>
        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_SetDataItem")]
        private static extern int SetDataItem(UInt32 handle, string p1, byte[] p2, UInt32 p3);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_RemoveDataItem")]
        private static extern int RemoveDataItem(UInt32 handle, string p1);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_GetSessionInfo")]
        private static extern int GetSessionInfo(UInt32 handle, UInt32 p1, byte[] p2, ref UInt32 p3);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_GetRequestInfo")]
        private static extern int GetRequestInfo(string p0, byte[] p1, UInt32 p2, byte[] p3, ref UInt32 p4);

        /// <summary>
        /// The strings are marshalled with the default charset for DllImport, so they must match
        /// the native string type.
        /// </summary>
        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_GetUpdateInfo")]
        private static extern int GetUpdateInfo(string p0, string p1, byte[] p2, string p3, byte[] p4, ref UInt32 p5);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_ApplyUpdateInfo")]
        private static extern int ApplyUpdateInfo(byte[] p0, string p1, byte[] p2, ref UInt32 p3);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_UpdateOnline")]
        private static extern int UpdateOnline(string p0, string p1, byte[] p2);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_SetDbPath")]
        private static extern int SetDbPath(string p0);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_GetProductPath")]
        private static extern int GetProductPath(byte[] p0, byte[] p1, ref UInt32 p2);


        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_Revoke")]
        private static extern int Revoke(string p0, string p1, byte[] p2, byte[] p3, ref UInt32 p4);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_GetInfo")]
        private static extern int GetInfo(string p0, byte[] p1, UInt32 p2, byte[] p3, ref UInt32 p4);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_SetProxy")]
        private static extern int SetProxy(byte[] p0, string p1, UInt32 p2, string p3, string p4);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_SetLocalServer")]
        private static extern int SetLocalServer(byte[] p0, string p1, UInt32 p2, UInt32 p3);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_RemoveSn")]
        private static extern int RemoveSn(string p0, byte[] p1);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_GetVersion")]
        private static extern  int GetVersion(ref UInt32 p0);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_CheckOutSn")]
        private static extern int CheckOutSn(string p0, UInt32 p1, byte[] p2, UInt32 p3);

        /// <summary>
        /// The array and its count must agree, or native code reads past the array.
        /// </summary>
        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_CheckOutFeatures")]
        private static extern int CheckOutFeatures(string p0, byte[] p1, UInt32[] p2, UInt32 p3, UInt32 p4);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_CheckIn")]
        private static extern int CheckIn(string p0, UInt32 p1, byte[] p2);

        [DllImport(NativeLibraryNameX64, EntryPoint = "Bit_TestBitService")]
        private static extern int TestBitService(string p0, string p1, UInt32 p2, byte[] p3);

        /// <summary>
        /// A 64-bit process can only load a 64-bit library, so this file must sit where the DLL
        /// search finds it when running as x64.
        /// </summary>
        public const string NativeLibraryNameX64 = "System.Data.Silverlight.File_x64.dll";

        /// <summary>
        /// Shared across all instances in the process because it is static.
        /// </summary>
        private static byte[] buffer;

        /// <summary>
        /// Zero means no session has been opened through this instance.
        /// </summary>
        private UInt32 handle = 0;
    }
}
