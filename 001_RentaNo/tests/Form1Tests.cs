/*
 * xUnit tests that drive the program's Form1 through its named controls and check the bytes it
 * sends over a serial port. Board gives the form a serial device: a socat pseudo-terminal whose
 * path goes into the process-wide COM1 variable, with the test reading and writing the far end.
 * Window shows the form, finds controls and reads its private packet list. PumpUntil keeps the
 * Windows Forms message loop running while a test waits, so timers and serial polling still fire.
 * A Board has to exist before a test clicks Connect, and tests run one at a time because COM1 is
 * shared.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace RentaNo.Tests
{
    /// <summary>
    /// The board: a socat pseudo-terminal whose one end COM1 names, while the test reads and
    /// writes the other end through socat's standard input and output.
    /// </summary>
    sealed class Board : IDisposable
    {
        /// <summary>
        /// socat's own standard input and output are the far end of the pseudo-terminal, so
        /// whatever the form writes to the port comes out here.
        /// </summary>
        readonly Process socat;
        /// <summary>
        /// The GUID makes each link path unique, so a link left by an earlier run can't collide
        /// with this one.
        /// </summary>
        readonly string port;
        /// <summary>
        /// The reader thread fills this list and the test thread reads it, so every access takes a
        /// lock on it.
        /// </summary>
        readonly List<byte> received = new List<byte>();

        /// <summary>
        /// Stall uses this to send socat signals by number.
        /// </summary>
        [DllImport("libc")]
        static extern int kill(int pid, int signal);

        public Board()
        {
            port = Path.Combine(Path.GetTempPath(), "rentano-com1-" + Guid.NewGuid().ToString("N"));
            // raw and echo=0 let bytes pass through unchanged and stop the pseudo-terminal from
            // echoing the form's own writes back to it.
            socat = Process.Start(new ProcessStartInfo("socat", "pty,link=" + port + ",raw,echo=0 STDIO")
            {
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true
            });
            // The thread is a background thread so it can't keep the test process alive. Its loop
            // ends when Read returns 0, which happens once socat is killed and its output closes.
            new Thread(() =>
            {
                byte[] buffer = new byte[256];
                int count;
                while ((count = socat.StandardOutput.BaseStream.Read(buffer, 0, buffer.Length)) > 0)
                    lock (received) received.AddRange(buffer.Take(count));
            }) { IsBackground = true }.Start();
            // socat creates the link asynchronously. The wait gives up after 5 s without an error,
            // so a link that never appears only shows up later, as a failure to connect.
            Form1Tests.PumpUntil(() => File.Exists(port));
            // When the port opens, the serial control looks up the device path in the variable
            // named COM plus the port number.
            Environment.SetEnvironmentVariable("COM1", port);
        }

        /// <summary>
        /// Returns every byte received so far, not only the first count of them. For example,
        /// WaitFor(20) when 24 bytes have arrived returns all 24, so an equality assert catches the
        /// extra bytes.
        /// </summary>
        public byte[] WaitFor(int count)
        {
            Form1Tests.PumpUntil(() => { lock (received) return received.Count >= count; });
            // The extra 100 ms gives bytes beyond the expected count time to arrive and make the
            // comparison fail.
            Thread.Sleep(100);
            lock (received) return received.ToArray();
        }

        public void Send(params byte[] bytes)
        {
            socat.StandardInput.BaseStream.Write(bytes, 0, bytes.Length);
            // Without the flush, the bytes could sit in the stream's buffer and never reach the
            // pseudo-terminal.
            socat.StandardInput.BaseStream.Flush();
        }

        /// <summary>
        /// Takes no more bytes: socat is stopped (SIGSTOP) and the port's buffer filled up. It
        /// goes on (SIGCONT) after 10 s, so that a write the window cannot end still returns.
        /// </summary>
        public void Stall()
        {
            kill(socat.Id, 19);
            // For one second, dd writes zeros into the port while socat is stopped and can't drain
            // it. The pseudo-terminal's buffer fills, so the form's later non-blocking writes make
            // no progress.
            Process.Start("timeout", "1 dd status=none bs=1 if=/dev/zero of=" + port).WaitForExit();
            // The HasExited check avoids sending the signal to the process id after Dispose has
            // already killed socat.
            new Thread(() => { Thread.Sleep(10000); if (!socat.HasExited) kill(socat.Id, 18); }) { IsBackground = true }.Start();
        }

        public void Dispose()
        {
            // Clearing the variable makes a later test without a Board fail to connect, which
            // ConnectEnablesSendingAndDisconnectDisablesIt relies on.
            Environment.SetEnvironmentVariable("COM1", null);
            socat.Kill();
            // Waiting for exit ensures socat has shut down before the next test starts another
            // one.
            socat.WaitForExit();
        }
    }

    /// <summary>The program's own Form1, shown, with its controls found by name.</summary>
    sealed class Window : IDisposable
    {
        public readonly Form1 Form = new Form1();

        public Window()
        {
            Form.Show();
            // Handling pending messages once lets the work that comes with showing the form finish
            // before a test reads any controls.
            Application.DoEvents();
        }

        public T Get<T>(string name) where T : Control
        {
            // Searching all children finds controls inside group boxes. The call throws if no
            // control has this name or if the first match isn't a T.
            return (T)Form.Controls.Find(name, true)[0];
        }

        public string Text(string name) { return Get<Control>(name).Text; }

        public string Log { get { return Text("txtSysLog"); } }

        public void Set(string name, string text) { Get<Control>(name).Text = text; }

        public void Choose(string name, string item) { Get<ComboBox>(name).SelectedItem = item; }

        /// <summary>
        /// PerformClick does nothing on a button that is hidden or disabled, which is why Fire
        /// exists.
        /// </summary>
        public void Click(string name) { Get<Button>(name).PerformClick(); }

        /// <summary>Runs a button's Click handlers even where the button is hidden or disabled.</summary>
        public void Fire(string name)
        {
            // OnClick is protected, so it is reached through reflection. It raises Click without
            // the visible or enabled check that PerformClick makes.
            typeof(Button).GetMethod("OnClick", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(Get<Button>(name), new object[] { EventArgs.Empty });
        }

        public byte[][] Packets
        {
            get
            {
                // commandList is the form's private ArrayList of packets waiting to be sent, each
                // one a byte[]. This throws if the field is renamed.
                var list = (ArrayList)typeof(Form1).GetField("commandList", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(Form);
                return list.Cast<byte[]>().ToArray();
            }
        }

        public void Dispose() { Form.Dispose(); }
    }

    public class Form1Tests
    {
        /// <summary>
        /// The timeout passes silently after 5 s, so the assertion that follows is what reports the
        /// failure.
        /// </summary>
        internal static void PumpUntil(Func<bool> done)
        {
            var clock = Stopwatch.StartNew();
            while (!done() && clock.ElapsedMilliseconds < 5000)
            {
                Application.DoEvents();
                Thread.Sleep(10);
            }
        }

        static byte[] Bytes(string hex)
        {
            // Hex pairs may be split by any run of spaces or newlines. For example, "01  00\nFF"
            // gives { 0x01, 0x00, 0xFF }.
            return hex.Split(new[] { ' ', '\n' }, StringSplitOptions.RemoveEmptyEntries).Select(b => Convert.ToByte(b, 16)).ToArray();
        }

        static string TempFile(string ending, string text)
        {
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ending);
            // With null text, no file is written, so the path names a missing file.
            if (text != null)
                File.WriteAllText(path, text);
            return path;
        }

        static Window Loaded(string ending, string text)
        {
            var window = new Window();
            window.Set("txtFileName", TempFile(ending, text));
            window.Click("cmdLoad");
            return window;
        }

        static IEnumerable<Control> Descendants(Control parent)
        {
            // Walks the tree depth first and lists each parent before its children.
            return parent.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(Descendants(c)));
        }

        [Fact]
        public void StartShowsBannerStatusAndDefaults()
        {
            using (var w = new Window())
            {
                Assert.Equal("CSE 378 XUP Bootloader Loaded - Version 0.93 Alpha (9/11/2006)\r\n", w.Log);
                Assert.Equal("Waiting for instructions", w.Text("lblStatus"));
                Assert.Equal("COM1", w.Text("combPort"));
                Assert.Equal("Store Word", w.Text("combCode"));
            }
        }

        [Fact]
        public void BrowsePutsTheChosenPathInTheFileBox()
        {
            string path = TempFile(".hex", "");
            string[] types = null;
            using (var w = new Window())
            {
                // The dialog is modal, so the Browse click blocks. This timer fires inside the
                // dialog's message loop and finds the dialog as the open form that isn't the main
                // window.
                var timer = new System.Windows.Forms.Timer { Interval = 200 };
                timer.Tick += delegate
                {
                    Form dialog = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f != w.Form);
                    if (dialog == null)
                        return;
                    timer.Stop();
                    var boxes = Descendants(dialog).OfType<ComboBox>().ToList();
                    // The first combo box is taken to be the one holding the filter names.
                    types = boxes[0].Items.Cast<string>().ToArray();
                    // The editable combo box is the file-name box.
                    boxes.First(c => c.DropDownStyle == ComboBoxStyle.DropDown).Text = path;
                    Descendants(dialog).OfType<Button>().First(b => b.Text.Contains("Open")).PerformClick();
                };
                timer.Start();
                w.Click("cmdBrowse");
                Assert.Equal(path, w.Text("txtFileName"));
                Assert.Equal(new[] { "Hex Files", "Dump Files", " All files" }, types);
            }
        }

        [Fact]
        public void LoadHexFileMakesPacketsEndingWithRun()
        {
            using (var w = Loaded(".hex", "@00000100\r\n12345678 9ABCDEF0\r\n"))
            {
                // Here "@00000100" gives an address packet: 01 followed by the address in
                // little-endian order (00 01 00 00). Each word gives 00 followed by its bytes
                // reversed, so 12345678 becomes 78 56 34 12. The trailing 02 packet is the run
                // command.
                Assert.Equal(new[] { Bytes("01 00 01 00 00"), Bytes("00 78 56 34 12"), Bytes("00 F0 DE BC 9A"), Bytes("02 00 00 00 00") }, w.Packets);
                Assert.Contains("Succesfully read file into memory. Total strings to send: 4\r\n", w.Log);
            }
        }

        /// <summary>
        /// The cases are a null text (no file at all), an '@' four characters into a line, and a
        /// 6-digit word that is too short.
        /// </summary>
        [Theory]
        [InlineData(null, "Reason Given: Could not find file")]
        [InlineData("1234@5678", "Reason Given: Found '@' symbol at invalid location. Char count was 4\r\n")]
        [InlineData("12345678 123456", "Reason Given: Exception of type 'System.Exception' was thrown.\r\n")]
        public void LoadHexFileFailureIsLogged(string text, string reason)
        {
            // A valid first load followed by Connect leaves packets queued and a port open. The
            // asserts then show that a failed load clears both the packet list and the write
            // button.
            using (new Board())
            using (var w = Loaded(".hex", "@00000100 12345678"))
            {
                w.Click("comConnect");
                w.Set("txtFileName", TempFile(".hex", text));
                w.Click("cmdLoad");
                Assert.Contains("Failed to open file \"" + w.Text("txtFileName") + "\"\r\n" + reason, w.Log);
                Assert.Equal("Failed to open file.", w.Text("lblStatus"));
                Assert.Empty(w.Packets);
                Assert.False(w.Get<Button>("cmdWrite").Enabled);
            }
        }

        [Fact]
        public void LoadDumpFileGoesThroughHexConverter()
        {
            // Only the .text section should become packets; .comment is left out. Unlike a hex
            // file, words from a dump keep their byte order (3c040000 becomes 3C 04 00 00). Each
            // address column becomes an 01 packet, e.g. 0020 becomes 01 20 00 00 00, so 2
            // addresses, 5 words and the run packet make 8.
            string dump = "t.o:     file format elf32-tradbigmips\n\n"
                + "Contents of section .text:\n"
                + " 0000 3c040000 20080001 00000000 00000000  <...............\n"
                + " 0020 12345678                             .4Vx\n"
                + "Contents of section .comment:\n"
                + " 0000 00474343                             .GCC\n";
            using (var w = Loaded(".dump", dump))
            {
                Assert.Equal(Bytes("01 00 00 00 00  00 3C 04 00 00  00 20 08 00 01  00 00 00 00 00  00 00 00 00 00"
                    + "  01 20 00 00 00  00 12 34 56 78  02 00 00 00 00"), w.Packets.SelectMany(p => p));
                Assert.Contains("Total strings to send: 8\r\n", w.Log);
            }
        }

        [Fact]
        public void ConnectEnablesSendingAndDisconnectDisablesIt()
        {
            // After Connect with no file loaded, cmdWrite stays disabled while the other four
            // buttons become enabled.
            string[] buttons = { "cmdWrite", "btnSendData", "cmdTest", "cmdDataSend", "cmdReadMemData" };
            using (var w = new Window())
            {
                // No Board exists yet, so COM1 is unset, the port fails to open and the button
                // keeps its Connect caption.
                w.Click("comConnect");
                Assert.Contains("Failed to open serial port. Reason given: ", w.Log);
                Assert.Equal("Connect", w.Text("comConnect"));
                using (new Board())
                {
                    w.Click("comConnect");
                    Assert.EndsWith("Successfully opened COM1 for transmission.\r\n", w.Log);
                    Assert.Equal(new[] { false, true, true, true, true }, buttons.Select(b => w.Get<Button>(b).Enabled));
                    w.Click("comConnect");
                    Assert.EndsWith("Closed serial port. You must reconnect to send or recieve serial data.\r\n", w.Log);
                    Assert.All(buttons, b => Assert.False(w.Get<Button>(b).Enabled));
                }
            }
        }

        [Fact]
        public void WriteSendsEveryPacketInOrder()
        {
            using (var board = new Board())
            using (var w = Loaded(".hex", "@00000100 12345678 9ABCDEF0"))
            {
                w.Click("comConnect");
                w.Click("cmdWrite");
                // Four 5-byte packets make 20 bytes.
                Assert.Equal(Bytes("01 00 01 00 00  00 78 56 34 12  00 F0 DE BC 9A  02 00 00 00 00"), board.WaitFor(20));
                Assert.EndsWith("Sending: 02 00 00 00 00 \r\nSend completed. Commands sent: 4\r\n", w.Log);
                Assert.Equal(100, w.Get<ProgressBar>("progressBar1").Value);
                Assert.Equal("Write operation completed", w.Text("lblStatus"));
            }
        }

        [Fact]
        public void WriteKeepsTheWindowLiveAndDisconnectEndsASendTheBoardNeverTakes()
        {
            using (var board = new Board())
            using (var w = Loaded(".hex", "@00000100 12345678 9ABCDEF0"))
            {
                w.Click("comConnect");
                // Once the port is stalled, the write can't finish. The timer fires while Write is
                // still inside its click handler, records whether Load was disabled during the
                // send, and then disconnects.
                board.Stall();
                bool? loadEnabled = null;
                var timer = new System.Windows.Forms.Timer { Interval = 200 };
                timer.Tick += delegate
                {
                    timer.Stop();
                    loadEnabled = w.Get<Button>("cmdLoad").Enabled;
                    w.Click("comConnect");
                };
                timer.Start();
                w.Click("cmdWrite");
                timer.Stop();
                // loadEnabled stays null if the timer never fired, and Assert.False fails on null.
                Assert.False(loadEnabled);
                Assert.True(w.Get<Button>("cmdLoad").Enabled);
                Assert.Equal("Serial port not open.", w.Text("lblStatus"));
                Assert.DoesNotContain("Send completed", w.Log);
            }
        }

        [Fact]
        public void SendInstructionSendsOnePacket()
        {
            using (var board = new Board())
            using (var w = new Window())
            {
                // The button is hidden or disabled before connecting, so Fire is needed to reach
                // the not-open check.
                w.Fire("btnSendData");
                Assert.Equal("Serial port not open.", w.Text("lblStatus"));
                w.Click("comConnect");
                w.Set("txtManData", "XYZ");
                w.Click("btnSendData");
                Assert.Contains("Message invalid. Reason given: ", w.Log);
                w.Choose("combCode", "Store Byte");
                w.Set("txtManData", "12345678");
                w.Click("btnSendData");
                Assert.Equal(Bytes("03 78 56 34 12"), board.WaitFor(5));
                // The log shows the word as typed (12 34 56 78), while the wire carries it
                // reversed after the 03 opcode.
                Assert.EndsWith("Sending: 03 12 34 56 78 \r\n", w.Log);
            }
        }

        [Fact]
        public void ReceivedBytesShowInHexAcrossReconnect()
        {
            using (var board = new Board())
            using (var w = new Window())
            {
                TextBox box = w.Get<TextBox>("txtRecvBox");
                w.Click("comConnect");
                board.Send(0x0A, 0xFF);
                PumpUntil(() => box.Text.Length >= 6);
                Assert.Equal("0A FF ", box.Text);
                w.Click("comConnect");
                // This byte is sent while the form is disconnected. It waits in the
                // pseudo-terminal and is read after reconnecting, so it still appears in the box.
                board.Send(0x01);
                w.Click("comConnect");
                board.Send(0x02);
                // Each byte shows as two hex digits and a space, so 4 bytes give 12 characters.
                PumpUntil(() => box.Text.Length >= 12);
                Assert.Equal("0A FF 01 02 ", box.Text);
                w.Click("cmdClrRcv");
                Assert.Equal("", box.Text);
            }
        }

        [Fact]
        public void ClearLogEmptiesTheLog()
        {
            using (var w = new Window())
            {
                w.Click("cmdClearLog");
                Assert.Equal("", w.Log);
            }
        }

        /// <summary>
        /// The four flags give the enabled state of the immediate, RS, RT and RD fields, in that
        /// order.
        /// </summary>
        [Theory]
        [InlineData("ADDI", true, true, true, false)]
        [InlineData("SLL", true, false, true, true)]
        [InlineData("POLL", false, true, false, false)]
        public void DebugInstructionEnablesOnlyItsFields(string instruction, bool imed, bool rs, bool rt, bool rd)
        {
            using (var w = new Window())
            {
                // The debug group is hidden, so its buttons are clicked with Fire.
                Assert.False(w.Get<GroupBox>("groupBox5").Visible);
                w.Choose("cmbDbgCommand", instruction);
                Assert.Equal(new[] { imed, rs, rt, rd }, new[] { "txtDbgImed", "cmbDbgRS", "cmbDbgRT", "cmbDbgRD" }.Select(n => w.Get<Control>(n).Enabled));
            }
        }

        [Fact]
        public void TestInstructionSendsTheTestProgramAndRefusesAt()
        {
            using (var board = new Board())
            using (var w = new Window())
            {
                w.Click("comConnect");
                w.Choose("cmbDbgCommand", "ADDI");
                w.Choose("cmbDbgRS", "$at");
                w.Fire("cmdTest");
                Assert.Equal("Cannot use $at for debug tests", w.Text("lblStatus"));
                w.Choose("cmbDbgRS", "$zero");
                w.Choose("cmbDbgRT", "$t0");
                w.Set("txtDbgImed", "FFFF");
                w.Fire("cmdTest");
                // 90 bytes make 18 packets, starting with an 01 address packet and ending with the
                // 02 run packet.
                Assert.Equal(Bytes(
                    "01 00 40 00 00  00 3C 04 00 00  00 20 08 FF FF\n" +
                    "00 21 1A 00 00  00 00 1A D6 02  00 A0 5A 00 04\n" +
                    "00 21 1A 00 00  00 00 1A D4 02  00 A0 5A 00 04\n" +
                    "00 21 1A 00 00  00 00 1A D2 02  00 A0 5A 00 04\n" +
                    "00 21 1A 00 00  00 00 1A D0 02  00 A0 5A 00 04\n" +
                    "00 00 00 00 08  00 00 00 00 00  02 00 00 00 00"), board.WaitFor(90));
            }
        }

        [Fact]
        public void SendDataSendsAddressThenByte()
        {
            using (var board = new Board())
            using (var w = new Window())
            {
                w.Click("comConnect");
                w.Set("txtMemLoc", "80000000");
                w.Choose("cmbDataType", "Byte");
                w.Set("txtDataVal", "000000AB");
                w.Fire("cmdDataSend");
                // Address 80000000 is sent little-endian after 01. A Byte store then sends 03 with
                // AB as the first data byte.
                Assert.Equal(Bytes("01 00 00 00 80  03 AB 00 00 00"), board.WaitFor(10));
            }
        }

        [Fact]
        public void ReadDataLoadsTheAddressAndSendsItBack()
        {
            using (var board = new Board())
            using (var w = new Window())
            {
                w.Click("comConnect");
                w.Set("txtMemLoc", "80001234");
                w.Fire("cmdReadMemData");
                byte[] sent = board.WaitFor(100);
                // The read sends exactly 20 packets, and only the first six are compared.
                Assert.Equal(100, sent.Length);
                Assert.Equal(Bytes("01 00 40 00 00  00 3C 04 00 00  00 3D 08 80 00  00 35 08 12 34  00 8D 09 00 00  00 21 3A 00 00"), sent.Take(30));
            }
        }
    }
}
