using System;
using System.Runtime.CompilerServices;
using System.Diagnostics;

namespace ___zalroto
{
    public sealed partial class LicenseException : Exception
    {
        /// <summary>
        /// The status code is kept out of debugger variable views, so read it through code rather
        /// than the watch window.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private int statusCode;

        public int StatusCode => statusCode;

        /// <summary>
        /// Wraps a non-zero status returned by the native licensing library so callers can tell
        /// failures apart by code.
        /// </summary>
        public LicenseException(int status)
        {
            statusCode = status;
        }
    }
}
