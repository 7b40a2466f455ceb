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
        [DllImport("shell32.dll", EntryPoint = "CommandLineToArgvW", CharSet = CharSet.Unicode)]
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
                IntPtr ptr = _LocalFree(ptrToArray);
            }
        }

        #endregion

        #region User32.dll delegates

        public delegate IntPtr MessageHandler(WM uMsg, IntPtr wParam, IntPtr lParam, out bool handled);

        #endregion
    }

    /// <summary>
    /// Window message codes, as MessageHandler receives them (the usual WM_ names without the
    /// prefix).
    /// </summary>
    public enum WM : uint
    {
        NULL = 0x0000,
        CREATE = 0x0001,
        DESTROY = 0x0002,
        MOVE = 0x0003,
        SIZE = 0x0005,
        ACTIVATE = 0x0006,
        SETFOCUS = 0x0007,
        KILLFOCUS = 0x0008,
        ENABLE = 0x000A,
        SETTEXT = 0x000C,
        GETTEXT = 0x000D,
        PAINT = 0x000F,
        CLOSE = 0x0010,
        QUIT = 0x0012,
        ERASEBKGND = 0x0014,
        SHOWWINDOW = 0x0018,
        ACTIVATEAPP = 0x001C,
        SETCURSOR = 0x0020,
        MOUSEACTIVATE = 0x0021,
        GETMINMAXINFO = 0x0024,
        WINDOWPOSCHANGING = 0x0046,
        WINDOWPOSCHANGED = 0x0047,
        COPYDATA = 0x004A,
        NCCREATE = 0x0081,
        NCDESTROY = 0x0082,
        NCCALCSIZE = 0x0083,
        NCHITTEST = 0x0084,
        NCPAINT = 0x0085,
        NCACTIVATE = 0x0086,
        KEYDOWN = 0x0100,
        KEYUP = 0x0101,
        CHAR = 0x0102,
        SYSKEYDOWN = 0x0104,
        SYSKEYUP = 0x0105,
        COMMAND = 0x0111,
        SYSCOMMAND = 0x0112,
        TIMER = 0x0113,
        MOUSEMOVE = 0x0200,
        LBUTTONDOWN = 0x0201,
        LBUTTONUP = 0x0202,
        LBUTTONDBLCLK = 0x0203,
        RBUTTONDOWN = 0x0204,
        RBUTTONUP = 0x0205,
        MOUSEWHEEL = 0x020A,
        SIZING = 0x0214,
        MOVING = 0x0216,
        DEVICECHANGE = 0x0219,
        DPICHANGED = 0x02E0,
        USER = 0x0400,
        APP = 0x8000,
    }
}
