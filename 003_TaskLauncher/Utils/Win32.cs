/*
 * Declares the user32 functions, the message numbers and the WM_COPYDATA payload layout used to
 * send data to another window, hide it and close it.
 */
using System;
using System.Runtime.InteropServices;

namespace Utils
{
    /// <summary>
    /// The user32 calls and structures TaskLauncher talks to its owner window with.
    /// </summary>
    public static class Win32
    {
        public enum WindowShowStyle
        {
            SW_HIDE = 0,
        }

        public enum WindowMessage
        {
            WM_CLOSE = 0x0010,
            WM_COPYDATA = 0x004A,
        }

        /// <summary>
        /// Sequential layout mirrors the native struct: dwData is a caller-chosen tag, and cbData
        /// is the byte count at lpData.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct COPYDATASTRUCT
        {
            public IntPtr dwData;
            public int cbData;
            public IntPtr lpData;
        }

        /// <summary>
        /// SendMessage waits until the target window has handled the message, while PostMessage
        /// only queues it.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);

        [DllImport("user32.dll")]
        [return: MarshalAs(UnmanagedType.Bool)]
        public static extern bool PostMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);

        [DllImport("user32.dll")]
        [return: MarshalAs(UnmanagedType.Bool)]
        public static extern bool ShowWindow(IntPtr hWnd, int nCmdShow);
    }
}
