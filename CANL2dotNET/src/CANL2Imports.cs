/*
 * Declares the native CAN layer-2 driver's entry points for P/Invoke, plus two small holders that
 * pass values through unmanaged memory. Functions that take an IntPtr expect memory the caller
 * owns: for an int slot, a caller makes a UM_INT, passes its pInt, and calls M_INT once afterwards
 * to read the result and free it; UM_STRING does the same for ANSI strings. Every import returns
 * an int. For most it is a status where INIL2_SUCCESSFUL (0) means success, while some, such as
 * the FIFO-level reads and CANL2_read_ac, return a count or a type.
 */
using System;
using System.Runtime.InteropServices;

namespace CANL2dotNET
{
    /// <summary>
    /// The native CAN layer-2 driver's functions. "canL2" is libcanL2.so on Linux and canL2.dll on
    /// Windows; here the stand-in from stubs/ answers.
    /// </summary>
    internal class CANL2
    {
        public const uint MAXUINT = uint.MaxValue;
        /// <summary>
        /// The status the driver returns on success; the tests also see negative error codes such
        /// as -2, -3, -4 and -5.
        /// </summary>
        public const int INIL2_SUCCESSFUL = 0;
        /// <summary>
        /// One name for all imports, so changing it points every declaration at another library.
        /// </summary>
        private const string Driver = "canL2";

        /// <summary>
        /// Both arguments are raw pointers the caller allocates and frees: an int slot for the
        /// channel handle and an ANSI, null-terminated channel name.
        /// </summary>
        [DllImport(Driver)] public static extern int INIL2_initialize_channel(IntPtr pChannelHandle, IntPtr pChannelName);
        [DllImport(Driver)] public static extern int INIL2_close_channel(uint handle);
        /// <summary>
        /// The count goes in as the capacity of snapshot and comes back as the number of channels
        /// listed; in the tests 8 goes in and 2 comes out.
        /// </summary>
        [DllImport(Driver)] public static extern int CANL2_get_all_CAN_channels_dot_net(ref uint pu32NumOfChannels, IntPtr[] snapshot);

        [DllImport(Driver)] public static extern int CANL2_reset_chip(uint handle);
        [DllImport(Driver)] public static extern int CANL2_start_chip(uint handle);
        [DllImport(Driver)] public static extern int CANL2_initialize_chip(uint handle, int presc, int sjw, int tseg1, int tseg2, int sam);
        [DllImport(Driver)] public static extern int CANL2_set_acceptance(uint handle, uint AccCodeStd, uint AccMaskStd, uint AccCodeXtd, uint AccMaskXtd);
        [DllImport(Driver)] public static extern int CANL2_set_output_control(uint handle, int OutputControl);
        [DllImport(Driver)] public static extern int CANL2_reinitialize(uint handle);
        [DllImport(Driver)] public static extern int CANL2_enable_error_frame_detection(uint handle);
        /// <summary>
        /// hEvent is a 32-bit int, which is why CANThread.get_CANEventHandle cuts the event handle
        /// to 32 bits before it is passed here.
        /// </summary>
        [DllImport(Driver)] public static extern int CANL2_set_interrupt_event(uint handle, int hEvent);

        /// <summary>
        /// pUserCfg must point at an L2CONFIG laid out in unmanaged memory.
        /// </summary>
        [DllImport(Driver)] public static extern int CANL2_initialize_fifo_mode(uint handle, IntPtr pUserCfg);
        /// <summary>
        /// The array is passed as a pointer to its first byte; DataLength says how many of those
        /// bytes the frame carries, so the array must hold at least that many.
        /// </summary>
        [DllImport(Driver)] public static extern int CANL2_send_data(uint handle, uint Ident, int Xtd, int DataLength, byte[] pData);
        [DllImport(Driver)] public static extern int CANL2_send_remote(uint handle, uint Ident, int Xtd, int DataLength);
        /// <summary>
        /// pParam must point at memory laid out as PARAM_CLASS_INTERNAL; the return value is the
        /// kind of entry read, with 0 when the FIFO is empty.
        /// </summary>
        [DllImport(Driver)] public static extern int CANL2_read_ac(uint handle, IntPtr pParam);
        [DllImport(Driver)] public static extern int CANL2_enable_fifo_transmit_ack(uint handle);
        /// <summary>
        /// Returns the number of entries waiting rather than a status.
        /// </summary>
        [DllImport(Driver)] public static extern int CANL2_read_rcv_fifo_level(uint handle);
        [DllImport(Driver)] public static extern int CANL2_read_xmt_fifo_level(uint handle);
        [DllImport(Driver)] public static extern int CANL2_set_rcv_fifo_size(uint handle, int FifoSize);
        [DllImport(Driver)] public static extern int CANL2_reset_rcv_fifo(uint handle);
        [DllImport(Driver)] public static extern int CANL2_reset_xmt_fifo(uint handle);
        [DllImport(Driver)] public static extern int CANL2_reset_lost_msg_counter(uint handle);
        [DllImport(Driver)] public static extern int CANL2_enable_fifo(uint handle);

        [DllImport(Driver)] public static extern int CANL2_initialize_interface(uint handle, int ReceiveFifoEnable, int ReceivePollAll, int ReceiveEnableAll, int ReceiveIntEnableAll, int AutoRemoteEnable, int TransmitReqFifoEnable, int TransmitPollAll, int TransmitAckEnableAll, int TransmitAckFifoEnable, int TransmitRmtFifoEnable);
        /// <summary>
        /// The driver writes the number of the new object through pObjectNumber.
        /// </summary>
        [DllImport(Driver)] public static extern int CANL2_define_object(uint handle, uint Ident, IntPtr pObjectNumber, int Type, int ReceiveIntEnable, int AutoRemoteEnable, int TransmitAckEnable);
        [DllImport(Driver)] public static extern int CANL2_write_object(uint handle, int ObjectNumber, int DataLength, byte[] pData);
        [DllImport(Driver)] public static extern int CANL2_supply_object_data(uint handle, int ObjectNumber, int DataLength, byte[] pData);
        [DllImport(Driver)] public static extern int CANL2_send_object(uint handle, int ObjectNumber, int DataLength);
        /// <summary>
        /// [Out] makes the marshaler copy the driver's writes back into the managed array; Time
        /// also comes back by reference.
        /// </summary>
        [DllImport(Driver)] public static extern int CANL2_read_rcv_data(uint handle, int ObjectNumber, [Out] byte[] pRCV_Data, ref uint Time);
        /// <summary>
        /// Passing the first element of a byte array by ref hands the driver that element's
        /// address, so the data lands in the array; the length comes back through pDataLength.
        /// </summary>
        [DllImport(Driver)] public static extern int CANL2_read_xmt_data(uint handle, int ObjectNumber, ref int pDataLength, ref byte pXMT_Data);
        [DllImport(Driver)] public static extern int CANL2_send_remote_object(uint handle, int ObjectNumber, int DataLength);
        [DllImport(Driver)] public static extern int CANL2_supply_rcv_object_data(uint handle, int ObjectNumber, int DataLength, byte[] pData);
        [DllImport(Driver)] public static extern int CANL2_define_cyclic(uint handle, int ObjectNumber, uint Rate, uint Cycles);
        [DllImport(Driver)] public static extern int CANL2_enable_dyn_obj_buf(uint handle);

        /// <summary>
        /// Each IntPtr is an int slot the caller allocates, as with UM_INT, and reads back after
        /// the call.
        /// </summary>
        [DllImport(Driver)] public static extern int CANL2_get_version(uint handle, IntPtr sw_version, IntPtr fw_version, IntPtr hw_version, IntPtr license, IntPtr can_chip_type);
        [DllImport(Driver)] public static extern int CANL2_get_serial_number(uint handle, IntPtr ser_number);
        [DllImport(Driver)] public static extern int CANL2_get_time(uint handle, ref uint time);
        [DllImport(Driver)] public static extern int CANL2_get_bus_state(uint handle);

        /// <summary>
        /// pFeature must point at a LED_FEATURE laid out with Pack = 1 and its eight pattern steps.
        /// </summary>
        [DllImport(Driver)] public static extern int CANL2_set_red_led_feature(uint handle, IntPtr pFeature);
        [DllImport(Driver)] public static extern int CANL2_set_green_led_feature(uint handle, IntPtr pFeature);

        /// <summary>
        /// The first mask chooses the direction of each signal bit and the second gives the
        /// starting output levels.
        /// </summary>
        [DllImport(Driver)] public static extern int CANL2_init_signals(uint handle, uint ulChannelDirectionMask, uint ulChannelOutputDefaults);
        /// <summary>
        /// Only bits set in ulCareMask take their value from ulChannelWrite.
        /// </summary>
        [DllImport(Driver)] public static extern int CANL2_write_signals(uint handle, uint ulChannelWrite, uint ulCareMask);
        [DllImport(Driver)] public static extern int CANL2_read_signals(uint handle, ref uint pulChannelRead);
    }

    /// <summary>An int in unmanaged memory, for the driver to write through pInt.</summary>
    internal class UM_INT
    {
        /// <summary>
        /// Holds the allocation until M_INT frees it and sets it to IntPtr.Zero.
        /// </summary>
        public IntPtr pInt;

        public UM_INT(int value)
        {
            // The initial value is written so the driver can read it as well as overwrite it.
            pInt = Marshal.AllocCoTaskMem(sizeof(int));
            Marshal.WriteInt32(pInt, value);
        }

        /// <summary>Returns the value the native side left and frees the memory.</summary>
        public int M_INT()
        {
            // The value must be read before the free, since the memory is gone afterwards.
            int value = Marshal.ReadInt32(pInt);
            Marshal.FreeCoTaskMem(pInt);
            pInt = IntPtr.Zero;
            return value;
        }
    }

    /// <summary>An unmanaged ANSI copy of a string.</summary>
    internal class UM_STRING
    {
        public IntPtr pString;

        public UM_STRING(string value)
        {
            // The copy is ANSI and null-terminated, as the driver's string parameters take it.
            pString = Marshal.StringToCoTaskMemAnsi(value);
        }

        /// <summary>Returns the string and frees the copy.</summary>
        public string M_STRING()
        {
            // Reads up to the first null byte.
            string value = Marshal.PtrToStringAnsi(pString);
            Marshal.FreeCoTaskMem(pString);
            pString = IntPtr.Zero;
            return value;
        }
    }
}
