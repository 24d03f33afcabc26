/*
 * Wraps one native CAN layer-2 channel handle, and most public methods forward to the same-named
 * native function on CANL2, passing the stored handle and returning the native status code
 * unchanged. INIL2_intitialize_channel must run first: it creates the event through CANThread,
 * opens the channel, stores the handle and then starts the thread. INIL2_close_channel or Dispose
 * dispose the thread object and close the handle. CANL2_call_delegate reads one item with
 * CANL2_read_ac and raises CANEvent, and the event handle owned by CANThread is registered with
 * the driver by chip reset and FIFO-mode setup. Structure arguments are copied into CoTaskMem
 * blocks for one call and freed before returning.
 */
using System;
using System.Runtime.InteropServices;

namespace CANL2dotNET
{
    public class CANL2Channel : IDisposable
    {
        /// <summary>
        /// Set to the requested name on each open attempt made while no channel is open.
        /// </summary>
        string chName;
        internal CANL2 channel = new CANL2();
        /// <summary>
        /// Native channel handle; CANL2.MAXUINT marks that no channel is open, and the open, close
        /// and dispose paths check or restore that sentinel.
        /// </summary>
        private uint m_channelHandle;
        /// <summary>
        /// Thread object given this channel; it supplies the event handle passed to the driver and
        /// is disposed on every close and every failed open.
        /// </summary>
        private CANThread m_Thread;

        /// <summary>
        /// Starts with no channel open; the thread object exists but is started only after a
        /// successful open.
        /// </summary>
        public CANL2Channel()
        {
            m_channelHandle = CANL2.MAXUINT;
            m_Thread = new CANThread(this);
        }
        /// <summary>
        /// Runs the same cleanup as Dispose(true), so a channel still open when the object is
        /// finalized is closed here.
        /// </summary>
        ~CANL2Channel()
        {
            Dispose(false);
        }
        //Implement IDisposable.
        protected virtual void Dispose(bool disposing)
        {
            // Both the disposing and finalizer paths do the same work: dispose the thread object,
            // then close the handle once and reset it to the sentinel, so a repeated call leaves
            // the channel alone.
            m_Thread.Dispose();

            if (m_channelHandle != CANL2.MAXUINT)
            {
                CANL2.INIL2_close_channel(m_channelHandle);
                m_channelHandle = CANL2.MAXUINT;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            // Cleanup already ran, so the finalizer is suppressed to keep it from running again.
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// param carries the decoded read; type is the nonzero value CANL2_read_ac returned for it.
        /// </summary>
        public delegate void CANEventDelegate(PARAM_CLASS param, int type);

        public event CANEventDelegate CANEvent;

        /// <summary>
        /// Nothing is read from the driver when no handler is attached, and the handler runs only
        /// when CANL2_read_ac returns nonzero. That value is also returned, so 0 means either no
        /// subscriber or nothing delivered.
        /// </summary>
        public int CANL2_call_delegate()
        {
            PARAM_CLASS param = new PARAM_CLASS();
            int ret = 0;
            // Copying the event to a local keeps an unsubscribe on another thread between the null
            // check and the call from leaving a null handler.
            CANEventDelegate handler = CANEvent;

            if (handler != null)
            {
                ret = CANL2_read_ac(param);
                if (ret != 0)
                    handler(param, ret);
            }
            return ret;
        }

        //----- start interface ---------------------------------

        public int INIL2_intitialize_channel(string ChannelName)
        {
            // temp receives the native handle through temp.pInt and can_chan passes the name
            // through can_chan.pString; M_INT and M_STRING are called on every exit path,
            // including those that discard the value.
            int returnValue;
            UM_INT temp = new UM_INT(0);
            UM_STRING can_chan = new UM_STRING(ChannelName);

            // A second open is refused with -1 while a handle is stored; close first to reopen.
            if (m_channelHandle == CANL2.MAXUINT)
            {
                chName = ChannelName;
                // The event must exist before the native open; if CreateEvent fails, -1 results
                // without calling the driver.
                if (m_Thread.CreateEvent())
                {
                    try
                    {
                        // Any exception from the native call becomes -702 instead of propagating
                        // to the caller.
                        returnValue = CANL2.INIL2_initialize_channel(temp.pInt,
                                                               can_chan.pString);
                    }
                    catch
                    {
                        m_channelHandle = CANL2.MAXUINT;
                        m_Thread.Dispose();
                        returnValue = -702;
                    }

                    // On a failed open the thread object is disposed and the native code is
                    // returned as is, for example -702 from the catch above.
                    if (returnValue != CANL2.INIL2_SUCCESSFUL)
                    {
                        m_Thread.Dispose();
                        temp.M_INT();
                        can_chan.M_STRING();
                        return returnValue;
                    }
                }
                else
                {
                    returnValue = -1;
                }
                
                // The handle is stored before the thread is started, and only on success.
                if (returnValue == CANL2.INIL2_SUCCESSFUL)
                {
                    m_channelHandle = (uint)temp.M_INT();
                    m_Thread.startThread();
                }
                else
                {
                    // Reached only when CreateEvent failed, since a failed native open has already
                    // returned above.
                    m_Thread.Dispose();
                    temp.M_INT();
                }
            }
            else
            {
                temp.M_INT();
                returnValue = -1;
            }

            can_chan.M_STRING();
            return returnValue;

        }

        public int INIL2_close_channel()
        {
            // Closing with no open channel still disposes the thread object and reports
            // INIL2_SUCCESSFUL.
            int returnValue = CANL2.INIL2_SUCCESSFUL;
            m_Thread.Dispose();
            if (m_channelHandle != CANL2.MAXUINT)
            {
                returnValue = CANL2.INIL2_close_channel(m_channelHandle);
                m_channelHandle = CANL2.MAXUINT;
            }
            return returnValue;
        }

        public int CANL2_reset_chip()
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            // After a successful reset the thread's event handle is registered again with the
            // driver; a failed reset returns its code and skips that step.
            ret = CANL2.CANL2_reset_chip(m_channelHandle);
            if (ret != CANL2.INIL2_SUCCESSFUL)
            {
                return ret;
            }

            ret = CANL2_set_interrupt_event( m_Thread.get_CANEventHandle() );
            
            return ret;
        }

        public int CANL2_start_chip()
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            ret = CANL2.CANL2_start_chip(m_channelHandle);
          
            return ret;
        }

        public int CANL2_initialize_chip(int presc, int sjw, int tseg1, int tseg2, int sam)
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            // Timing values pass to the driver unchanged; no range checks are made here.
            ret = CANL2.CANL2_initialize_chip(m_channelHandle, presc, sjw, tseg1, tseg2, sam);

            return ret;
        }

        public int CANL2_set_acceptance(uint AccCodeStd, uint AccMaskStd, uint AccCodeXtd, uint AccMaskXtd )
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            // Standard and extended acceptance code and mask pairs go to the driver in that order.
            ret = CANL2.CANL2_set_acceptance(m_channelHandle, AccCodeStd, AccMaskStd, AccCodeXtd, AccMaskXtd );

            return ret;
        }

        public int CANL2_set_output_control(int OutputControl)
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            ret = CANL2.CANL2_set_output_control(m_channelHandle, OutputControl );

            return ret;
        }

        public int CANL2_initialize_interface(int ReceiveFifoEnable,
                                              int ReceivePollAll,
                                              int ReceiveEnableAll,
                                              int ReceiveIntEnableAll,
                                              int AutoRemoteEnable,
                                              int TransmitReqFifoEnable,
                                              int TransmitPollAll,
                                              int TransmitAckEnableAll,
                                              int TransmitAckFifoEnable,
                                              int TransmitRmtFifoEnable)
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            ret = CANL2.CANL2_initialize_interface(m_channelHandle,
                                              ReceiveFifoEnable,
                                              ReceivePollAll,
                                              ReceiveEnableAll,
                                              ReceiveIntEnableAll,
                                              AutoRemoteEnable,
                                              TransmitReqFifoEnable,
                                              TransmitPollAll,
                                              TransmitAckEnableAll,
                                              TransmitAckFifoEnable,
                                              TransmitRmtFifoEnable);

            return ret;
        }

        public int CANL2_define_object(uint Ident, ref int ObjectNumber, int Type, int ReceiveIntEnable, int AutoRemoteEnable, int TransmitAckEnable)
        {
            int ret = CANL2.INIL2_SUCCESSFUL;
            UM_INT objObjectNumber = new UM_INT(0);

            // The driver writes the assigned object number through objObjectNumber.pInt.
            ret = CANL2.CANL2_define_object(m_channelHandle, Ident, objObjectNumber.pInt, Type, ReceiveIntEnable, AutoRemoteEnable, TransmitAckEnable);

            // Copied whatever ret is, so a failed call still overwrites the caller's ObjectNumber.
            ObjectNumber = objObjectNumber.M_INT();

            return ret;
        }

        public int CANL2_define_cyclic(int ObjectNumber, uint Rate, uint Cycles )
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            ret = CANL2.CANL2_define_cyclic(m_channelHandle, ObjectNumber, Rate, Cycles );

            return ret;
        }

        public int CANL2_set_rcv_fifo_size(int FifoSize )
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            ret = CANL2.CANL2_set_rcv_fifo_size(m_channelHandle, FifoSize );

            return ret;
        }

        public int CANL2_enable_fifo()
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            ret = CANL2.CANL2_enable_fifo(m_channelHandle);

            return ret;
        }

        public int CANL2_enable_dyn_obj_buf()
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            ret = CANL2.CANL2_enable_dyn_obj_buf(m_channelHandle);

            return ret;
        }

        public int CANL2_enable_fifo_transmit_ack()
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            ret = CANL2.CANL2_enable_fifo_transmit_ack(m_channelHandle);

            return ret;
        }
        
        public int CANL2_initialize_fifo_mode( L2CONFIG pUserCfg )
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            // hEvent is overwritten with the thread's event handle, replacing any value the caller
            // set.
            pUserCfg.hEvent = m_Thread.get_CANEventHandle();

            // The config is copied into unmanaged memory for this call only; changes the driver
            // makes to that block are not copied back into pUserCfg.
            IntPtr userCfg = Marshal.AllocCoTaskMem(Marshal.SizeOf(pUserCfg));

            Marshal.StructureToPtr(pUserCfg, userCfg, false);

            ret = CANL2.CANL2_initialize_fifo_mode(m_channelHandle, userCfg );

            Marshal.FreeCoTaskMem(userCfg);

            return ret;
        }


        // ------ start debug / test interface -----

        public int CANL2_get_version(ref int sw_version,
                                        ref int fw_version,
                                        ref int hw_version,
                                        ref int license,
                                        ref int can_chip_type)
        {
            int ret = CANL2.INIL2_SUCCESSFUL;
            UM_INT objsw_version = new UM_INT(0);
            UM_INT objfw_version = new UM_INT(0);
            UM_INT objhw_version = new UM_INT(0);
            UM_INT objlicense = new UM_INT(0);
            UM_INT objcan_chip_type = new UM_INT(0);

            // Each result goes through its own UM_INT buffer.
            ret = CANL2.CANL2_get_version(m_channelHandle,
                                                objsw_version.pInt,
                                                objfw_version.pInt,
                                                objhw_version.pInt,
                                                objlicense.pInt,
                                                objcan_chip_type.pInt);

            // All five ref parameters are assigned after the call, whatever ret is.
            sw_version = objsw_version.M_INT();
            fw_version = objfw_version.M_INT();
            hw_version = objhw_version.M_INT();
            license = objlicense.M_INT();
            can_chip_type = objcan_chip_type.M_INT();

            return ret;
        }

        public int CANL2_get_serial_number(ref uint ser_number)
        {
            int ret = CANL2.INIL2_SUCCESSFUL;
            UM_INT temp= new UM_INT(0);

            ret = CANL2.CANL2_get_serial_number(m_channelHandle, temp.pInt);

            // The int read back is cast to uint for the caller, as the channel handle is on open.
            ser_number = (uint)temp.M_INT();

            return ret;
        }

        public int CANL2_send_remote_object(int ObjectNumber, int DataLength)
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            ret = CANL2.CANL2_send_remote_object(m_channelHandle, ObjectNumber, DataLength);

            return ret;
        }

        public int CANL2_supply_object_data(int ObjectNumber, int DataLength, byte[] pData)
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            // DataLength and pData go to the driver as given; DataLength is not compared with
            // pData.Length here.
            ret = CANL2.CANL2_supply_object_data(m_channelHandle, ObjectNumber, DataLength, pData);

            return ret;
        }
        
        public int CANL2_supply_rcv_object_data(int ObjectNumber, int DataLength, byte[] pData)
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            ret = CANL2.CANL2_supply_rcv_object_data(m_channelHandle, ObjectNumber, DataLength, pData);

            return ret;
        }

        public int CANL2_send_object(int ObjectNumber, int DataLength)
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            ret = CANL2.CANL2_send_object(m_channelHandle, ObjectNumber, DataLength);

            return ret;
        }

        public int CANL2_write_object(int ObjectNumber, int DataLength, byte[] pData)
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            ret = CANL2.CANL2_write_object(m_channelHandle, ObjectNumber, DataLength, pData);

            return ret;
        }

        public int CANL2_read_rcv_data( int ObjectNumber, byte[] pRCV_Data, ref uint Time)
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            // Time is passed by reference so the driver writes it straight into the caller's
            // variable.
            ret = CANL2.CANL2_read_rcv_data(m_channelHandle, ObjectNumber, pRCV_Data, ref Time );

            return ret;
        }

        public int CANL2_read_xmt_data(int ObjectNumber, ref int pDataLength, byte[] pXMT_Data)
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            // Only the first element is passed by reference, so the driver gets the start of the
            // array; an empty array throws IndexOutOfRangeException before any native call.
            ret = CANL2.CANL2_read_xmt_data(m_channelHandle, ObjectNumber, ref pDataLength, ref pXMT_Data[0]);

            return ret;
        }

        public int CANL2_get_all_CAN_channels(ref uint pu32NumOfChannels, ref CHDSNAPSHOT[] snapshot )
        {
            int ret = CANL2.INIL2_SUCCESSFUL;
            uint i;
            // num keeps the caller's count because the native call can rewrite pu32NumOfChannels
            // through ref; the free and copy-back loops use num, so with 4 requested and 2
            // reported all 4 blocks are still released.
            uint num = pu32NumOfChannels;
            // snapshot must already hold at least pu32NumOfChannels elements; each is replaced by
            // a new CHDSNAPSHOT and copied into its own unmanaged block, and the driver receives
            // the array of block pointers.
            IntPtr[] snap = new IntPtr[pu32NumOfChannels]; 

            for( i = 0; i < pu32NumOfChannels; i++)
            {
                snapshot[i] = new CHDSNAPSHOT();
                snap[i] = Marshal.AllocCoTaskMem(Marshal.SizeOf(snapshot[i]));
                Marshal.StructureToPtr(snapshot[i], snap[i], false);
            }

            try
            {
                ret = CANL2.CANL2_get_all_CAN_channels_dot_net(ref pu32NumOfChannels, snap);
            }
            catch
            {
                // An exception from the native call maps to -702, as in the open path.
                ret = -702;
            }

            if (ret != CANL2.INIL2_SUCCESSFUL)
            {
                // On failure the blocks are freed and snapshot keeps the new, unfilled entries.
                for (i = 0; i < num; i++)
                    Marshal.FreeCoTaskMem(snap[i]);
                return ret;
            }

            for (i = 0; i < num; i++)
            {
                // Fills the existing snapshot element in place from its block before that block is
                // freed.
                Marshal.PtrToStructure(snap[i], snapshot[i]);
                Marshal.FreeCoTaskMem(snap[i]);
            }

            return ret;
        }

        public int CANL2_set_red_led_feature(LED_FEATURE pFeature)
        {
            // The feature record is copied to unmanaged memory for this call only and not read
            // back; the green-LED method below follows the same pattern.
            IntPtr feature = Marshal.AllocCoTaskMem(Marshal.SizeOf(pFeature));

            Marshal.StructureToPtr(pFeature, feature, false);

            int ret = CANL2.CANL2_set_red_led_feature(m_channelHandle, feature);

            Marshal.FreeCoTaskMem(feature);

            return ret;
        }
        
        public int CANL2_set_green_led_feature(LED_FEATURE pFeature)
        {
            IntPtr feature = Marshal.AllocCoTaskMem(Marshal.SizeOf(pFeature));

            Marshal.StructureToPtr(pFeature, feature, false);

            int ret = CANL2.CANL2_set_green_led_feature(m_channelHandle, feature);

            Marshal.FreeCoTaskMem(feature);

            return ret;
        }

        public int CANL2_read_ac(PARAM_CLASS param)
        {
            IntPtr pPARAM;
            // Reads into PARAM_CLASS_INTERNAL, whose eight payload bytes are separate fields, and
            // then copies every field into the caller's param.
            PARAM_CLASS_INTERNAL temp_param = new PARAM_CLASS_INTERNAL();

            pPARAM = Marshal.AllocCoTaskMem(Marshal.SizeOf(temp_param));
            Marshal.StructureToPtr(temp_param, pPARAM, false);

            int ret = CANL2.CANL2_read_ac(m_channelHandle, pPARAM);
            // Read back before freeing even when ret reports nothing or an error, so param then
            // holds whatever the block contains, starting from a copy of a new
            // PARAM_CLASS_INTERNAL.
            Marshal.PtrToStructure(pPARAM, temp_param);
            Marshal.FreeCoTaskMem(pPARAM);

            param.AckOverrun_flag = temp_param.AckOverrun_flag;
            param.Bus_state = temp_param.Bus_state;
            param.Can = temp_param.Can;
            param.DataLength = temp_param.DataLength;
            param.Error_state = temp_param.Error_state;
            param.RCV_fifo_lost_msg = temp_param.RCV_fifo_lost_msg;
            param.RecOverrun_flag = temp_param.RecOverrun_flag;
            param.Time = temp_param.Time;
            param.XMT_ack_fifo_lost_acks = temp_param.XMT_ack_fifo_lost_acks;
            param.XMT_rmt_fifo_lost_remotes = temp_param.XMT_rmt_fifo_lost_remotes;
            param.Ident = temp_param.Ident;
            // RCV_data1 through RCV_data8 map to indexes 0 through 7, so param.RCV_data must have
            // at least eight elements or this copy throws IndexOutOfRangeException.
            param.RCV_data[0] = temp_param.RCV_data1;
            param.RCV_data[1] = temp_param.RCV_data2;
            param.RCV_data[2] = temp_param.RCV_data3;
            param.RCV_data[3] = temp_param.RCV_data4;
            param.RCV_data[4] = temp_param.RCV_data5;
            param.RCV_data[5] = temp_param.RCV_data6;
            param.RCV_data[6] = temp_param.RCV_data7;
            param.RCV_data[7] = temp_param.RCV_data8;

            return ret;
        }// end CANL2_read_ac
        //----- end debug / test interface ------------------------------

        //------ start SIFO interface ------------------------------
        public int CANL2_send_data(uint Ident, int Xtd, int DataLength, byte[] pData)
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            // Ident, Xtd, DataLength and pData pass to the driver unchanged; no length check is
            // made against pData here.
            ret = CANL2.CANL2_send_data(m_channelHandle, Ident, Xtd, DataLength, pData );

            return ret;
        }

        public int CANL2_send_remote(uint Ident, int Xtd, int DataLength)
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            ret = CANL2.CANL2_send_remote(m_channelHandle, Ident, Xtd, DataLength);

            return ret;
        }

        public int CANL2_reinitialize()
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            ret = CANL2.CANL2_reinitialize(m_channelHandle);

            return ret;
        }

        public int CANL2_get_time(ref uint time)
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            // time is written by the driver straight into the caller's variable.
            ret = CANL2.CANL2_get_time(m_channelHandle, ref time);

            return ret;
        }

        public int CANL2_get_bus_state()
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            ret = CANL2.CANL2_get_bus_state(m_channelHandle);

            return ret;
        }

        public int CANL2_reset_rcv_fifo()
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            ret = CANL2.CANL2_reset_rcv_fifo(m_channelHandle);

            return ret;
        }

        public int CANL2_reset_xmt_fifo()
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            ret = CANL2.CANL2_reset_xmt_fifo(m_channelHandle);

            return ret;
        }

        public int CANL2_reset_lost_msg_counter()
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            ret = CANL2.CANL2_reset_lost_msg_counter(m_channelHandle);

            return ret;
        }

        public int CANL2_read_rcv_fifo_level()
        {
            // Returns the driver's integer result directly, with no separate status value; the
            // transmit-level method below does the same.
            return CANL2.CANL2_read_rcv_fifo_level(m_channelHandle);
        }

        public int CANL2_read_xmt_fifo_level()
        {
            return CANL2.CANL2_read_xmt_fifo_level(m_channelHandle);
        }

        public int CANL2_enable_error_frame_detection()
        {
            int ret = CANL2.INIL2_SUCCESSFUL;

            ret = CANL2.CANL2_enable_error_frame_detection(m_channelHandle);

            return ret;
        }


        //------ end SIFO interface ------------------------------

        public int CANL2_init_signals(uint ulChannelDirectionMask, uint ulChannelOutputDefaults)
        {
            // Both masks pass to the driver unchanged.
            return CANL2.CANL2_init_signals(m_channelHandle, ulChannelDirectionMask, ulChannelOutputDefaults);
        }

        public int CANL2_read_signals(ref uint pulChannelRead)
        {
            return CANL2.CANL2_read_signals(m_channelHandle, ref pulChannelRead);
        }
        
        public int CANL2_write_signals(uint pulChannelWrite, uint ulCareMask)
        {
            return CANL2.CANL2_write_signals(m_channelHandle, pulChannelWrite, ulCareMask);
        }

        public int CANL2_set_interrupt_event(int hEvent)
        {
            // Registers an event handle with the driver for this channel; CANL2_reset_chip calls
            // this with the thread's handle after each successful reset.
            return CANL2.CANL2_set_interrupt_event(m_channelHandle, hEvent);
        }

    }//end of class CANL2 Channel
}//end Namespace
