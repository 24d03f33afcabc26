/*
 * Mirrors a native LED substate record field for field, packed without padding for interop.
 */
using System.Runtime.InteropServices;


namespace CANL2dotNET
{
    #region Structures dependent to C

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct LED_SUBSTATE
    {
        public byte live_time;
        public uint is_led_on;
    }


    #endregion
}
