/*
 * Synthesizes keyboard input through the Win32 keybd_event call. The Send overloads press one to
 * three virtual keys and release them in reverse order. CaptureForm sends a Print Screen keystroke
 * whose form depends on the Windows major version that GetOsMajorVersion reads.
 */
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;

namespace WjDataGrid
{
    public class KB
    {
        const int KEYEVENTF_KEYUP = 0x2;
        const int VK_SNAPSHOT = 0x2C;
        const int VK_MENU = 0x12;

        // Keys
        [DllImport("user32", CharSet = CharSet.Ansi, SetLastError = true, ExactSpelling = true)]
        private static extern void keybd_event(byte bVk, byte bScan, int dwFlags, int dwExtraInfo);
        public static void Send(byte vkey)
        {
            // A single key is pressed and released at once; with no scan code and no extra info,
            // only the virtual key code identifies it.
            keybd_event(vkey, 0, 0, 0);
            keybd_event(vkey, 0, KEYEVENTF_KEYUP, 0);
        }
        /// <summary>
        /// Presses vkey1 then vkey2 and releases them last-first, so vkey1 stays held while vkey2
        /// is struck, as a modifier would be.
        /// </summary>
        public static void Send(byte vkey1, byte vkey2)
        {
            keybd_event(vkey1, 0, 0, 0);
            keybd_event(vkey2, 0, 0, 0);
            keybd_event(vkey2, 0, KEYEVENTF_KEYUP, 0);
            keybd_event(vkey1, 0, KEYEVENTF_KEYUP, 0);
        }
        /// <summary>
        /// Uses the same nesting with three keys: all go down in the order given and come up in
        /// reverse.
        /// </summary>
        public static void Send(byte vkey1, byte vkey2, byte vkey3)
        {
            keybd_event(vkey1, 0, 0, 0);
            keybd_event(vkey2, 0, 0, 0);
            keybd_event(vkey3, 0, 0, 0);
            keybd_event(vkey3, 0, KEYEVENTF_KEYUP, 0);
            keybd_event(vkey2, 0, KEYEVENTF_KEYUP, 0);
            keybd_event(vkey1, 0, KEYEVENTF_KEYUP, 0);

        }


        /// <summary>
        /// When the major version is above 4, Print Screen alone is sent with scan code 1.
        /// Otherwise Alt is held down around Print Screen.
        /// </summary>
        public static void CaptureForm()
        {
            if (blnAboveVer4())
            {
                keybd_event(VK_SNAPSHOT, 1, 0, 0);
                keybd_event(VK_SNAPSHOT, 1, KEYEVENTF_KEYUP, 0);
            }
            else
            {
                keybd_event(VK_MENU, 0, 0, 0);
                keybd_event(VK_SNAPSHOT, 0, 0, 0);
                keybd_event(VK_SNAPSHOT, 0, KEYEVENTF_KEYUP, 0);
                keybd_event(VK_MENU, 0, KEYEVENTF_KEYUP, 0);
            }
        }

        private struct OSVERSIONINFO
        {
            public int dwOSVersionInfoSize;
            public int dwMajorVersion;
            public int dwMinorVersion;
            public int dwBuildNumber;
            public int dwPlatformId;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 128)]
            public string szCSDVersion;
        }

        [DllImport("kernel32", CharSet = CharSet.Ansi, SetLastError = true, ExactSpelling = true)]
        private static extern int GetVersionExA(ref OSVERSIONINFO lpVersionInformation);
        
        public static int GetOsMajorVersion()
        {
            var udtOSInfo = default(OSVERSIONINFO);
            // The size is five 4-byte int fields plus the 128-character ANSI buffer: 5 * 4 + 128 =
            // 148.
            udtOSInfo.dwOSVersionInfoSize = 148;
            // The string is marshalled inline as the 128-byte buffer that the size field counts.
            udtOSInfo.szCSDVersion = Strings.Space(128);
            GetVersionExA(ref udtOSInfo);
            return udtOSInfo.dwMajorVersion;
        }

        private static bool blnAboveVer4()
        {
            // Versions 5 and up return true, which picks the plain Print Screen path in
            // CaptureForm.
            if (GetOsMajorVersion() > 4)
                return true;

            return false;
        }
    }
}
