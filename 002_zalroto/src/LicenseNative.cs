using System;
using System.Runtime.InteropServices;
using System.IO;

namespace ___zalroto
{
    /// <summary>
    /// Bindings to the 32-bit native licensing library. Its entry points, order and types must
    /// match the native exports exactly, because a wrong signature corrupts the stack instead of
    /// failing cleanly.
    /// </summary>
    public sealed class LicenseNative : IStorageEngine
    {

        /// <summary>
        /// Writes a session handle back through the ref parameter. Later feature and data-item
        /// calls take that handle as their first argument.
        /// </summary>
        [DllImport(NativeLibraryName, EntryPoint = "Bit_Login")]
        private static extern int Login(string p0, string p1, byte[] p2, ref UInt32 handle, int p4);

        /// <summary>
        /// Extended sign-in with an extra numeric and string argument. It returns the handle the
        /// same way as Login.
        /// </summary>
        [DllImport(NativeLibraryName, EntryPoint = "Bit_LoginEx")]
        private static extern int LoginEx(string p0, string p1, UInt32 p2, string p3, byte[] p4, ref UInt32 handle, int p6);

        /// <summary>
        /// Ends the session for the given handle. Once it returns, the handle should not be passed
        /// to other calls.
        /// </summary>
        [DllImport(NativeLibraryName, EntryPoint = "Bit_Logout")]
        private static extern int Logout(UInt32 handle);

        /// <summary>
        /// Every value goes in and out as UInt32. The result comes back only through the last ref
        /// argument.
        /// </summary>
        [DllImport(NativeLibraryName, EntryPoint = "Bit_ConvertFeature")]
        private static extern int ConvertFeature(UInt32 handle, UInt32 p1, UInt32 p2, UInt32 p3, UInt32 p4, UInt32 p5, ref UInt32 p6);

        /// <summary>
        /// The feature value is returned through the ref argument and the status code through the
        /// return value.
        /// </summary>
        [DllImport(NativeLibraryName, EntryPoint = "Bit_ReadFeature")]
        private static extern int ReadFeature(UInt32 handle, UInt32 p1, ref UInt32 p2);

        [DllImport(NativeLibraryName, EntryPoint = "Bit_WriteFeature")]
        private static extern int WriteFeature(UInt32 handle, UInt32 p1, UInt32 p2);

        /// <summary>
        /// The input and output buffers are passed with one length. Both arrays must hold at least
        /// that many bytes, or native code may read or write past them.
        /// </summary>
        [DllImport(NativeLibraryName, EntryPoint = "Bit_EncryptFeature")]
        private static extern int EncryptFeature(UInt32 handle, UInt32 p1, byte[] p2, byte[] p3, UInt32 p4);

        [DllImport(NativeLibraryName, EntryPoint = "Bit_DecryptFeature")]
        private static extern int DecryptFeature(UInt32 handle, UInt32 p1, byte[] p2, byte[] p3, UInt32 p4);

        [DllImport(NativeLibraryName, EntryPoint = "Bit_QueryFeature")]
        private static extern int QueryFeature(UInt32 handle, UInt32 p1, ref UInt32 p2);

        [DllImport(NativeLibraryName, EntryPoint = "Bit_ReleaseFeature")]
        private static extern int ReleaseFeature(UInt32 handle, UInt32 p1, ref UInt32 p2);

        /// <summary>
        /// FileRecord is marshalled by reference, so its layout must match the native structure
        /// field for field.
        /// </summary>
        [DllImport(NativeLibraryName, EntryPoint = "Bit_GetFeatureInfo")]
        private static extern int GetFeatureInfo(UInt32 handle, UInt32 p1, ref FileRecord p2);

        /// <summary>
        /// Returns the count of stored data items. Indexes for GetDataItemName presumably run from
        /// zero to that count minus one.
        /// </summary>
        [DllImport(NativeLibraryName, EntryPoint = "Bit_GetDataItemNum")]
        private static extern int GetDataItemNum(UInt32 handle, ref UInt32 p1);

        /// <summary>
        /// The byte buffer receives the name, and the ref length carries a value back from the
        /// native side, so the array must be allocated before the call.
        /// </summary>
        [DllImport(NativeLibraryName, EntryPoint = "Bit_GetDataItemName")]
        private static extern int GetDataItemName(UInt32 handle, UInt32 p1, byte[] p2, ref UInt32 p3);

        [DllImport(NativeLibraryName, EntryPoint = "Bit_GetDataItem")]
        private static extern int GetDataItem(UInt32 handle, string p1, byte[] p2, ref UInt32 p3);

        /// <summary>
        /// The last argument is the number of bytes to store from the array. It must not exceed the
        /// array length.
        /// </summary>
        [DllImport(NativeLibraryName, EntryPoint = "Bit_SetDataItem")]
        private static extern int SetDataItem(UInt32 handle, string p1, byte[] p2, UInt32 p3);

        [DllImport(NativeLibraryName, EntryPoint = "Bit_RemoveDataItem")]
        private static extern int RemoveDataItem(UInt32 handle, string p1);

        [DllImport(NativeLibraryName, EntryPoint = "Bit_GetSessionInfo")]
        private static extern int GetSessionInfo(UInt32 handle, UInt32 p1, byte[] p2, ref UInt32 p3);

        /// <summary>
        /// Output is written into a caller-supplied buffer, with a length reported back through the
        /// final ref argument.
        /// </summary>
        [DllImport(NativeLibraryName, EntryPoint = "Bit_GetRequestInfo")]
        private static extern int GetRequestInfo(string p0, byte[] p1, UInt32 p2, byte[] p3, ref UInt32 p4);
        
        [DllImport(NativeLibraryName, EntryPoint = "Bit_GetUpdateInfo")]
        private static extern int GetUpdateInfo(string p0, string p1, byte[] p2, string p3, byte[] p4, ref UInt32 p5);

        [DllImport(NativeLibraryName, EntryPoint = "Bit_ApplyUpdateInfo")]
        private static extern int ApplyUpdateInfo(byte[] p0, string p1, byte[] p2, ref UInt32 p3);

        [DllImport(NativeLibraryName, EntryPoint = "Bit_UpdateOnline")]
        private static extern int UpdateOnline(string p0, string p1, byte[] p2);

        [DllImport(NativeLibraryName, EntryPoint = "Bit_SetDbPath")]
        private static extern int SetDbPath(string p0);

        [DllImport(NativeLibraryName, EntryPoint = "Bit_GetProductPath")]
        private static extern int GetProductPath(byte[] p0, byte[] p1, ref UInt32 p2);

        [DllImport(NativeLibraryName, EntryPoint = "Bit_Revoke")]
        private static extern int Revoke(string p0, string p1, byte[] p2, byte[] p3, ref UInt32 p4);

        [DllImport(NativeLibraryName, EntryPoint = "Bit_GetInfo")]
        private static extern int GetInfo(string p0, byte[] p1, UInt32 p2, byte[] p3, ref UInt32 p4);

        [DllImport(NativeLibraryName, EntryPoint = "Bit_SetProxy")]
        private static extern int SetProxy(byte[] p0, string p1, UInt32 p2, string p3, string p4);

        [DllImport(NativeLibraryName, EntryPoint = "Bit_SetLocalServer")]
        private static extern int SetLocalServer(byte[] p0, string p1, UInt32 p2, UInt32 p3);

        [DllImport(NativeLibraryName, EntryPoint = "Bit_RemoveSn")]
        private static extern  int RemoveSn(string p0, byte[] p1);

        /// <summary>
        /// Reports the library version through the ref argument. No session handle is needed.
        /// </summary>
        [DllImport(NativeLibraryName, EntryPoint = "Bit_GetVersion")]
        private static extern  int GetVersion(ref UInt32 p0);

        [DllImport(NativeLibraryName, EntryPoint = "Bit_CheckOutSn")]
        private static extern int CheckOutSn(string p0, UInt32 p1, byte[] p2, UInt32 p3);

		/// <summary>
		/// The UInt32 array and the count after it go together, so the count must not exceed the
		/// array length.
		/// </summary>
		[DllImport(NativeLibraryName, EntryPoint = "Bit_CheckOutFeatures")]
        private static extern int CheckOutFeatures(string p0, byte[] p1, UInt32[] p2, UInt32 p3, UInt32 p4);

        [DllImport(NativeLibraryName, EntryPoint = "Bit_CheckIn")]
        private static extern int CheckIn(string p0, UInt32 p1, byte[] p2);

        [DllImport(NativeLibraryName, EntryPoint = "Bit_TestBitService")]
        private static extern int TestBitService(string p0, string p1, UInt32 p2, byte[] p3);

        /// <summary>
        /// The file name is resolved by the normal DLL search when the first binding is called. A
        /// missing file surfaces as DllNotFoundException at that point, not at load time.
        /// </summary>
        public const string NativeLibraryName = "System.Data.Silverlight.File.dll";

        /// <summary>
        /// Static, so it is shared by every instance of this class in the process.
        /// </summary>
        private static byte[] buffer;

        /// <summary>
        /// Zero until a sign-in call returns a handle.
        /// </summary>
        private UInt32 handle = 0;
    }
}
