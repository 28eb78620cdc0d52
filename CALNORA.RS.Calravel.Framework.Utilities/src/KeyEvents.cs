namespace CALNORA.RS.Calravel.Framework.Utilities
{
    public static class KeyEvents
    {
        public static void GenerateKeyClick(System.Windows.Forms.Keys eKeyCode)
        {
            GenerateKeyDown(eKeyCode);
            GenerateKeyUp(eKeyCode);
        }

        public static void GenerateKeyDown(System.Windows.Forms.Keys eKeyCode)
        {
            NativeMethods.keybd_event((byte)eKeyCode, 0, 0, 0);
        }

        public static void GenerateKeyUp(System.Windows.Forms.Keys eKeyCode)
        {
            NativeMethods.keybd_event((byte)eKeyCode, 0, NativeMethods.KEYEVENTF_KEYUP, 0);
        }
    }
}
