/*
 * Declares user32 functions for reading the cursor position and for getting and setting a window's
 * long values, plus the extended-style index and the layered and transparent style bits that go
 * with them.
 */
using System;
using System.Runtime.InteropServices;

namespace iExplorer
{
    public static class Win32
    {
        public struct POINT
        {
            public int X;
            public int Y;
            public POINT(int x, int y)
            {
                X = x;
                Y = y;
            }
        }

        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        public static extern bool GetCursorPos(out POINT pt);

        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        public static extern int GetWindowLong(IntPtr hWnd, int nIndex);

        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        public static extern int SetWindowLong(IntPtr hWnd, int nIndex, int newVal);
        /// <summary>
        /// GWL_EXSTYLE selects the extended style in GetWindowLong and SetWindowLong; WS_EX_LAYERED
        /// and WS_EX_TRANSPARENT are bits to OR into that value.
        /// </summary>
        public static int GWL_EXSTYLE = -20;
        public static int WS_EX_LAYERED = 0x00080000;
        public static int WS_EX_TRANSPARENT = 0x00000020;
    }
}
