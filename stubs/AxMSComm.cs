// Stand-in for the MSComm ActiveX control (AxMSCommLib.AxMSComm and its MSCommLib enums), which
// needs COM and is not to be had here. It holds only the members Form1 uses and does the real
// work on the device file that the environment variable COMn names for CommPort n (COM1=/tmp/com1,
// one end of a socat pseudo-terminal pair), through libc's non-blocking open, read, write and
// close. A Windows Forms Timer reads the port, so OnComm is raised on the UI thread.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace MSCommLib
{
    public enum HandshakeConstants { comNone, comXOnXoff, comRTS, comRTSXOnXOff }

    public enum InputModeConstants { comInputModeText, comInputModeBinary }
}

namespace AxMSCommLib
{
    public class AxMSComm : Control, ISupportInitialize
    {
        const int O_RDWR = 2, O_NOCTTY = 0x100, O_NONBLOCK = 0x800;

        [DllImport("libc", SetLastError = true)]
        static extern int open(string path, int flags);
        [DllImport("libc", SetLastError = true)]
        static extern IntPtr read(int fd, byte[] buffer, IntPtr count);
        [DllImport("libc", SetLastError = true)]
        static extern IntPtr write(int fd, byte[] buffer, IntPtr count);
        [DllImport("libc")]
        static extern int close(int fd);

        int fd = -1;
        readonly List<byte> unwritten = new List<byte>();
        readonly List<byte> received = new List<byte>();
        readonly byte[] readBuffer = new byte[4096];
        readonly Timer poll = new Timer();

        public AxMSComm()
        {
            poll.Interval = 10;
            poll.Tick += delegate
            {
                ReadPort();
                if (RThreshold > 0 && received.Count >= RThreshold && OnComm != null)
                    OnComm(this, EventArgs.Empty);
            };
        }

        public event EventHandler OnComm;

        public AxHost.State OcxState { get; set; }
        public short CommPort { get; set; }
        public string Settings { get; set; }
        public MSCommLib.HandshakeConstants Handshaking { get; set; }
        public MSCommLib.InputModeConstants InputMode { get; set; }
        public short InputLen { get; set; }
        public bool NullDiscard { get; set; }
        public short RThreshold { get; set; }

        public bool PortOpen
        {
            get { return fd >= 0; }
            set
            {
                if (value && fd < 0)
                {
                    string path = Environment.GetEnvironmentVariable("COM" + CommPort);
                    if (string.IsNullOrEmpty(path))
                        throw new IOException("COM" + CommPort + " names no device: the environment variable COM" + CommPort + " is not set.");
                    int opened = open(path, O_RDWR | O_NOCTTY | O_NONBLOCK);
                    if (opened < 0)
                        throw new IOException("Cannot open " + path + " (errno " + Marshal.GetLastWin32Error() + ").");
                    fd = opened;
                    poll.Start();
                }
                else if (!value && fd >= 0)
                {
                    poll.Stop();
                    close(fd);
                    fd = -1;
                    unwritten.Clear();
                }
            }
        }

        /// <summary>Queues the bytes of a byte[] and writes as many as the port takes.</summary>
        public object Output
        {
            set
            {
                unwritten.AddRange((byte[])value);
                WritePort();
            }
        }

        /// <summary>The bytes still unwritten, after one more try at writing them.</summary>
        public short OutBufferCount
        {
            get
            {
                WritePort();
                return (short)unwritten.Count;
            }
        }

        /// <summary>Every received byte not yet taken, as a byte[]; empty when there are none.</summary>
        public object Input
        {
            get
            {
                ReadPort();
                byte[] data = received.ToArray();
                received.Clear();
                return data;
            }
        }

        void WritePort()
        {
            if (fd < 0 || unwritten.Count == 0)
                return;
            int count = (int)write(fd, unwritten.ToArray(), (IntPtr)unwritten.Count);
            if (count > 0)
                unwritten.RemoveRange(0, count);
        }

        void ReadPort()
        {
            int count;
            while (fd >= 0 && (count = (int)read(fd, readBuffer, (IntPtr)readBuffer.Length)) > 0)
            {
                for (int i = 0; i < count; i++)
                    received.Add(readBuffer[i]);
            }
        }

        public void BeginInit() { }

        public void EndInit() { }

        protected override void Dispose(bool disposing)
        {
            PortOpen = false;
            base.Dispose(disposing);
        }
    }
}
