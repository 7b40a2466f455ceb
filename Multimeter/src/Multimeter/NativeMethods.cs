using System;
using System.Runtime.InteropServices;
using System.ComponentModel;
namespace Multimeter
{
    ///<summary>
    /// P/Invoke and interop goes here.
    ///</summary>
    [System.Security.SuppressUnmanagedCodeSecurity] // We won't use this maliciously
    static internal class NativeMethods
    {
        #region shell32.dll

        //LPWSTR *CommandLineToArgvW(
        //  __in   LPCWSTR lpCmdLine,
        //  __out  int *pNumArgs
        //);
        [DllImport("shell32.dll", EntryPoint = "CommandLineToArgvW", CharSet = CharSet.Unicode, SetLastError = true)]
        static extern private IntPtr _CommandLineToArgvW(
            [MarshalAs(UnmanagedType.LPWStr)]
                string cmdLine,
            out int numArgs);

        //HLOCAL LocalFree(
        //  __in  HLOCAL hMem
        //);
        [DllImport("kernel32.dll", EntryPoint = "LocalFree", SetLastError = true)]
        static extern private IntPtr _LocalFree(IntPtr hMem);

        /// <summary>
        /// A wrapper around CommandLineToArgvW. Takes in the commandline string and returns the result as a string array
        /// </summary>
        /// <param name="cmdLine">The command line string</param>
        /// <returns>The tokenized command line arguments</returns>
        public static string[] CommandLineToArgvW(string cmdLine)
        {
            int numArgs;
            IntPtr ptrToArray = IntPtr.Zero;
            try
            {
                // On success the result is a single local allocation holding the pointer array and
                // its strings, so one LocalFree releases both.
                ptrToArray = _CommandLineToArgvW(cmdLine, out numArgs);
                // A null result means parsing failed and numArgs can't be used.
                if (ptrToArray == IntPtr.Zero)
                    throw new Win32Exception();
                string[] argv = new string[numArgs];

                for (int i = 0; i < numArgs; i++)
                {
                    // Each slot is pointer-sized, so offset i * IntPtr size works for both 32-bit
                    // and 64-bit processes.
                    IntPtr str = Marshal.ReadIntPtr(ptrToArray, i * Marshal.SizeOf(typeof(IntPtr)));
                    argv[i] = Marshal.PtrToStringUni(str);
                }

                return argv;
            }
            finally
            {
                // The strings are already copied into managed strings, so the block can be freed
                // before the array is used; this also runs on the exception path.
                _LocalFree(ptrToArray);
            }
        }

        #endregion

        #region User32.dll delegates

        public delegate IntPtr MessageHandler(WM uMsg, IntPtr wParam, IntPtr lParam, out bool handled);

        #endregion
    }

    /// <summary>
    /// Window message codes, as MessageHandler receives them.
    /// </summary>
    public enum WM : uint
    {
    }
}
