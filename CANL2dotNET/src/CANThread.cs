using System;
using System.Threading;

namespace CANL2dotNET
{
    /// <summary>
    /// The event thread of one CANL2Channel. It waits on the event that the driver signals and then
    /// raises CANEvent through CANL2_call_delegate until nothing is left to read. The wait is
    /// bounded, so messages are also read where the driver cannot signal the event.
    /// </summary>
    internal class CANThread : IDisposable
    {
        private const int WaitMilliseconds = 10;
        private readonly CANL2Channel m_Channel;
        private AutoResetEvent m_Event;
        private Thread m_Thread;
        private volatile bool m_Stop;

        public CANThread(CANL2Channel channel)
        {
            m_Channel = channel;
        }

        /// <summary>Makes the event unless it is there already; false when it can't be made.</summary>
        public bool CreateEvent()
        {
            try
            {
                if (m_Event == null)
                    m_Event = new AutoResetEvent(false);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>The event's handle as the driver takes it, cut to 32 bits like a Win32 handle.</summary>
        public int get_CANEventHandle()
        {
            return m_Event == null ? 0 : unchecked((int)m_Event.SafeWaitHandle.DangerousGetHandle().ToInt64());
        }

        public void startThread()
        {
            m_Stop = false;
            m_Thread = new Thread(Run) { IsBackground = true, Name = "CANThread" };
            m_Thread.Start();
        }

        private void Run()
        {
            while (!m_Stop)
            {
                m_Event.WaitOne(WaitMilliseconds);
                while (!m_Stop && m_Channel.CANL2_call_delegate() != 0) { }
            }
        }

        /// <summary>Stops and joins the thread and frees the event; CreateEvent makes a new one.</summary>
        public void Dispose()
        {
            m_Stop = true;
            if (m_Thread != null)
            {
                m_Event.Set();
                m_Thread.Join();
                m_Thread = null;
            }
            if (m_Event != null)
            {
                m_Event.Close();
                m_Event = null;
            }
        }
    }
}
