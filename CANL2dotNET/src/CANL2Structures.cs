using System.Runtime.InteropServices;

namespace CANL2dotNET
{
    /// <summary>One message or event read from the driver by CANL2_read_ac.</summary>
    public class PARAM_CLASS
    {
        public uint Ident;
        public int DataLength;
        public int RecOverrun_flag;
        public int RCV_fifo_lost_msg;
        public byte[] RCV_data = new byte[8];
        public int AckOverrun_flag;
        public int XMT_ack_fifo_lost_acks;
        public int XMT_rmt_fifo_lost_remotes;
        public int Bus_state;
        public int Error_state;
        public int Can;
        public uint Time;
    }

    #region Structures dependent to C

    /// <summary>
    /// The driver's layout of PARAM_CLASS, with the data bytes as separate fields.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    internal class PARAM_CLASS_INTERNAL
    {
        public uint Ident;
        public int DataLength;
        public int RecOverrun_flag;
        public int RCV_fifo_lost_msg;
        public byte RCV_data1;
        public byte RCV_data2;
        public byte RCV_data3;
        public byte RCV_data4;
        public byte RCV_data5;
        public byte RCV_data6;
        public byte RCV_data7;
        public byte RCV_data8;
        public int AckOverrun_flag;
        public int XMT_ack_fifo_lost_acks;
        public int XMT_rmt_fifo_lost_remotes;
        public int Bus_state;
        public int Error_state;
        public int Can;
        public uint Time;
    }

    /// <summary>The configuration of FIFO mode; hEvent is the event the driver signals.</summary>
    [StructLayout(LayoutKind.Sequential)]
    public class L2CONFIG
    {
        public int hEvent;
    }

    /// <summary>One CAN channel of the machine, as CANL2_get_all_CAN_channels lists it.</summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
    public class CHDSNAPSHOT
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
        public string ChannelName;
    }

    /// <summary>A LED's pattern: the steps it goes through, in order.</summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class LED_FEATURE
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public LED_SUBSTATE[] pattern = new LED_SUBSTATE[8];
    }

    #endregion
}
