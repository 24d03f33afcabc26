/*
 * Tests CANL2Channel against a driver that offers two channels, CAN-1 and CAN-2, on one shared
 * bus, so a frame sent on one arrives in the other's receive queue. Most tests open both channels
 * through OpenFifo, act on one and check results on the other, asserting on the wrappers' return
 * codes and out values. Each channel is disposed at the end of its using block, which frees its
 * name so later tests can open it again. Together they cover opening and listing channels, chip
 * control, FIFO mode and lost-message counting, the event thread, message objects, device
 * information, LEDs and signal lines.
 */
using System.Collections.Generic;
using System.Threading;
using CANL2dotNET;
using Xunit;

// The stand-in driver in stubs/ is one virtual bus per process: these tests run one at a time.
public class CANL2ChannelTests
{
    /// <summary>
    /// Entry kinds returned by CANL2_read_ac and handed to CANEvent as its second argument.
    /// </summary>
    const int DataFrame = 1, RemoteFrame = 2, TransmitAck = 3;
    /// <summary>
    /// Error codes from opening and using a channel: a name held by another object, a name the
    /// driver does not list, and a call before a channel is open.
    /// </summary>
    const int AlreadyOpen = -2, UnknownName = -3, NotOpen = -4;

    /// <summary>
    /// Opens a channel in the order the other tests rely on: open by name, switch to FIFO mode with
    /// a default L2CONFIG, then start the chip, and asserts that each step returns 0.
    /// </summary>
    static CANL2Channel OpenFifo(string name)
    {
        var channel = new CANL2Channel();
        Assert.Equal(0, channel.INIL2_intitialize_channel(name));
        Assert.Equal(0, channel.CANL2_initialize_fifo_mode(new L2CONFIG()));
        Assert.Equal(0, channel.CANL2_start_chip());
        return channel;
    }

    [Fact]
    public void OpenCloseAndDispose()
    {
        using (var first = new CANL2Channel())
        using (var second = new CANL2Channel())
        {
            Assert.Equal(NotOpen, first.CANL2_start_chip());
            Assert.Equal(UnknownName, first.INIL2_intitialize_channel("CAN-9"));
            Assert.Equal(0, first.INIL2_intitialize_channel("CAN-1"));
            // An object that already has a channel open gets -1 for a second open and keeps CAN-1,
            // as the next line's AlreadyOpen shows.
            Assert.Equal(-1, first.INIL2_intitialize_channel("CAN-2"));
            Assert.Equal(AlreadyOpen, second.INIL2_intitialize_channel("CAN-1"));
            // After the close, first can no longer use the chip, and the name CAN-1 becomes free
            // for second.
            Assert.Equal(0, first.INIL2_close_channel());
            Assert.Equal(NotOpen, first.CANL2_start_chip());
            Assert.Equal(0, second.INIL2_intitialize_channel("CAN-1"));
            // Dispose releases the channel just as close does, so first can reopen CAN-1.
            second.Dispose();
            Assert.Equal(0, first.INIL2_intitialize_channel("CAN-1"));
            Assert.Equal(0, first.CANL2_start_chip());
        }
    }

    [Fact]
    public void ListsTheChannelsByName()
    {
        uint count = 8;
        var snapshot = new CHDSNAPSHOT[8];
        // The listing fills snapshot in place; the channel object does not need to be open.
        Assert.Equal(0, new CANL2Channel().CANL2_get_all_CAN_channels(ref count, ref snapshot));
        Assert.Equal(2u, count);
        Assert.Equal(new[] { "CAN-1", "CAN-2" }, new[] { snapshot[0].ChannelName, snapshot[1].ChannelName });
        // A listed name can be used directly to open the channel.
        using (var channel = new CANL2Channel())
            Assert.Equal(0, channel.INIL2_intitialize_channel(snapshot[1].ChannelName));
    }

    [Fact]
    public void ResetChipStopsReceptionUntilStarted()
    {
        using (var sender = OpenFifo("CAN-1"))
        using (var receiver = OpenFifo("CAN-2"))
        {
            // These configuration calls only need to succeed; the check that matters starts at
            // reset_chip.
            Assert.Equal(0, receiver.CANL2_initialize_chip(1, 1, 4, 3, 0));
            Assert.Equal(0, receiver.CANL2_set_acceptance(0, 0, 0, 0));
            Assert.Equal(0, receiver.CANL2_set_output_control(0x1A));
            Assert.Equal(0, receiver.CANL2_enable_error_frame_detection());
            Assert.Equal(0, receiver.CANL2_reinitialize());
            // After the reset the receiver drops frames: its level stays 0 after the first send
            // and becomes 1 only for the frame sent after start_chip.
            Assert.Equal(0, receiver.CANL2_reset_chip());
            Assert.Equal(0, sender.CANL2_send_data(0x10, 0, 1, new byte[] { 1 }));
            Assert.Equal(0, receiver.CANL2_read_rcv_fifo_level());
            Assert.Equal(0, receiver.CANL2_start_chip());
            Assert.Equal(0, sender.CANL2_send_data(0x10, 0, 1, new byte[] { 1 }));
            Assert.Equal(1, receiver.CANL2_read_rcv_fifo_level());
        }
    }

    [Fact]
    public void FifoModeExchangesFramesAndAcks()
    {
        using (var sender = OpenFifo("CAN-1"))
        using (var receiver = OpenFifo("CAN-2"))
        {
            // With acks enabled, the sender's own FIFO later holds a TransmitAck carrying the
            // ident of the data frame it sent.
            Assert.Equal(0, sender.CANL2_enable_fifo_transmit_ack());
            Assert.Equal(0, sender.CANL2_send_data(0x123, 0, 3, new byte[] { 0xA, 0xB, 0xC }));
            Assert.Equal(0, sender.CANL2_send_remote(0x7FF, 0, 2));
            // Both frames wait in the receiver's FIFO, while its transmit FIFO stays at 0 because
            // it sent nothing.
            Assert.Equal(2, receiver.CANL2_read_rcv_fifo_level());
            Assert.Equal(0, receiver.CANL2_read_xmt_fifo_level());

            var param = new PARAM_CLASS();
            Assert.Equal(DataFrame, receiver.CANL2_read_ac(param));
            Assert.Equal((0x123u, 3), (param.Ident, param.DataLength));
            // RCV_data always has eight bytes, and those past DataLength read as 0.
            Assert.Equal(new byte[] { 0xA, 0xB, 0xC, 0, 0, 0, 0, 0 }, param.RCV_data);
            Assert.Equal(RemoteFrame, receiver.CANL2_read_ac(param));
            Assert.Equal(0x7FFu, param.Ident);
            // A read from an empty FIFO returns 0.
            Assert.Equal(0, receiver.CANL2_read_ac(param));
            Assert.Equal(TransmitAck, sender.CANL2_read_ac(param));
            Assert.Equal(0x123u, param.Ident);
        }
    }

    [Fact]
    public void FifoSizeCountsLostFramesUntilReset()
    {
        using (var sender = OpenFifo("CAN-1"))
        using (var receiver = OpenFifo("CAN-2"))
        {
            // With room for 2, the third of three frames is lost: the level stays 2 and the first
            // entry read, ident 1, reports RCV_fifo_lost_msg 1.
            Assert.Equal(0, receiver.CANL2_set_rcv_fifo_size(2));
            for (uint id = 1; id <= 3; id++)
                Assert.Equal(0, sender.CANL2_send_data(id, 0, 0, new byte[8]));
            Assert.Equal(2, receiver.CANL2_read_rcv_fifo_level());
            var param = new PARAM_CLASS();
            Assert.Equal(DataFrame, receiver.CANL2_read_ac(param));
            Assert.Equal((1u, 1), (param.Ident, param.RCV_fifo_lost_msg));
            // Clearing the counter and emptying the FIFO means the next frame, ident 4, reports 0
            // lost messages.
            Assert.Equal(0, receiver.CANL2_reset_lost_msg_counter());
            Assert.Equal(0, receiver.CANL2_reset_rcv_fifo());
            Assert.Equal(0, receiver.CANL2_read_rcv_fifo_level());
            Assert.Equal(0, sender.CANL2_send_data(4, 0, 0, new byte[8]));
            Assert.Equal(DataFrame, receiver.CANL2_read_ac(param));
            Assert.Equal((4u, 0), (param.Ident, param.RCV_fifo_lost_msg));
            Assert.Equal(0, sender.CANL2_reset_xmt_fifo());
            Assert.Equal(0, receiver.CANL2_enable_fifo());
        }
    }

    [Fact]
    public void CANEventRaisesEachFrameOnTheEventThread()
    {
        var seen = new List<(uint, int)>();
        var done = new ManualResetEventSlim();
        using (var sender = OpenFifo("CAN-1"))
        using (var receiver = OpenFifo("CAN-2"))
        {
            int testThread = Thread.CurrentThread.ManagedThreadId;
            // The handler asserts that it runs on a thread other than the test's own and signals
            // done after the second entry.
            receiver.CANEvent += (param, type) =>
            {
                Assert.NotEqual(testThread, Thread.CurrentThread.ManagedThreadId);
                seen.Add((param.Ident, type));
                if (seen.Count == 2) done.Set();
            };
            // From here on frames reach the handler without any read_ac call from the test.
            Assert.Equal(0, receiver.CANL2_set_interrupt_event(0));
            Assert.Equal(0, sender.CANL2_send_data(0x1, 0, 1, new byte[] { 5 }));
            Assert.Equal(0, sender.CANL2_send_remote(0x2, 0, 0));
            // The five-second limit turns a missing event into a failure instead of a hang.
            Assert.True(done.Wait(5000));
        }
        // Checked after the channels are closed: the data frame comes first, then the remote
        // frame, in send order.
        Assert.Equal(new[] { (1u, DataFrame), (2u, RemoteFrame) }, seen);
    }

    [Fact]
    public void MessageObjectsCarryDataByIdentifier()
    {
        using (var sender = OpenFifo("CAN-1"))
        using (var receiver = OpenFifo("CAN-2"))
        {
            foreach (var channel in new[] { sender, receiver })
                Assert.Equal(0, channel.CANL2_initialize_interface(0, 0, 1, 0, 0, 0, 0, 0, 0, 0));
            int xmt = 0, rcv = 0, other = 0;
            // Object numbers count from 1 per channel: the sender's only object gets 1, and the
            // receiver's get 1 and 2 in definition order.
            Assert.Equal(0, sender.CANL2_define_object(0x200, ref xmt, 1, 0, 0, 0));
            Assert.Equal(0, receiver.CANL2_define_object(0x100, ref other, 0, 0, 0, 0));
            Assert.Equal(0, receiver.CANL2_define_object(0x200, ref rcv, 0, 0, 0, 0));
            Assert.Equal((1, 1, 2), (xmt, other, rcv));
            Assert.Equal(0, sender.CANL2_define_cyclic(xmt, 100, 0));
            Assert.Equal(0, sender.CANL2_enable_dyn_obj_buf());

            // Supplying data only stores it in the object: the receiver's read returns 0, while
            // read_xmt_data shows length 2 and bytes 7 and 8.
            Assert.Equal(0, sender.CANL2_supply_object_data(xmt, 2, new byte[] { 7, 8 }));
            var data = new byte[8];
            uint time = 0;
            Assert.Equal(0, receiver.CANL2_read_rcv_data(rcv, data, ref time));
            int length = 0;
            Assert.Equal(0, sender.CANL2_read_xmt_data(xmt, ref length, data));
            Assert.Equal((2, 7, 8), (length, data[0], data[1]));

            // Sending the object delivers it to the receiver object defined for ident 0x200, which
            // returns 1 with the data, and not to the one for 0x100.
            Assert.Equal(0, sender.CANL2_send_object(xmt, 2));
            Assert.Equal(1, receiver.CANL2_read_rcv_data(rcv, data, ref time));
            Assert.Equal(new byte[] { 7, 8, 0, 0, 0, 0, 0, 0 }, data);
            Assert.Equal(0, receiver.CANL2_read_rcv_data(other, data, ref time));
            // write_object sends at once, so the receiver's next read returns 1 with the new byte
            // 9.
            Assert.Equal(0, sender.CANL2_write_object(xmt, 1, new byte[] { 9 }));
            Assert.Equal(1, receiver.CANL2_read_rcv_data(rcv, data, ref time));
            Assert.Equal(9, data[0]);
            Assert.Equal(0, sender.CANL2_send_remote_object(xmt, 0));
            Assert.Equal(0, receiver.CANL2_supply_rcv_object_data(rcv, 1, new byte[] { 3 }));
            // Sending an object number the sender never defined returns -5.
            Assert.Equal(-5, sender.CANL2_send_object(3, 0));
        }
    }

    [Fact]
    public void ReadsTheDeviceFacts()
    {
        using (var first = OpenFifo("CAN-1"))
        using (var second = OpenFifo("CAN-2"))
        {
            int sw = 0, fw = 0, hw = 0, license = 0, chip = 0;
            Assert.Equal(0, first.CANL2_get_version(ref sw, ref fw, ref hw, ref license, ref chip));
            Assert.NotEqual(0, sw);
            uint serial1 = 0, serial2 = 0, before = 0, after = 0;
            Assert.Equal(0, first.CANL2_get_serial_number(ref serial1));
            Assert.Equal(0, second.CANL2_get_serial_number(ref serial2));
            // Each channel reports its own serial number.
            Assert.NotEqual(serial1, serial2);
            Assert.Equal(0, first.CANL2_get_time(ref before));
            Thread.Sleep(20);
            Assert.Equal(0, first.CANL2_get_time(ref after));
            // A 20 ms sleep has to advance the timer by 20000 to 2000000, which fits a counter in
            // microseconds with room for scheduling delays; unsigned subtraction still gives the
            // right difference if the counter wraps between reads.
            Assert.InRange(after - before, 20000u, 2000000u);
            Assert.Equal(0, first.CANL2_get_bus_state());
        }
    }

    [Fact]
    public void SetsTheLedPatterns()
    {
        // Only the first of the eight steps is set; the rest keep their default values.
        var feature = new LED_FEATURE();
        feature.pattern[0] = new LED_SUBSTATE { live_time = 10, is_led_on = 1 };
        using (var channel = OpenFifo("CAN-1"))
        {
            Assert.Equal(0, channel.CANL2_set_red_led_feature(feature));
            Assert.Equal(0, channel.CANL2_set_green_led_feature(feature));
        }
    }

    [Fact]
    public void WritesOnlyTheCaredForSignals()
    {
        using (var channel = OpenFifo("CAN-1"))
        {
            uint level = 0;
            // With outputs defaulting to 0x0F, the first read returns 0x0F.
            Assert.Equal(0, channel.CANL2_init_signals(0xF0, 0x0F));
            Assert.Equal(0, channel.CANL2_read_signals(ref level));
            Assert.Equal(0x0Fu, level);
            // Only bits 4 and 5 are cared for, so 0x0F | 0x30 gives 0x3F, and bits 6 and 7 of the
            // write are ignored.
            Assert.Equal(0, channel.CANL2_write_signals(0xFF, 0x30));
            Assert.Equal(0, channel.CANL2_read_signals(ref level));
            Assert.Equal(0x3Fu, level);
        }
    }
}
