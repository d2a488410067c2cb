/*
 * Drives a board's serial loader from a Windows Forms window: it turns a text file of hex words
 * into five-byte packets and writes them through the MSComm ActiveX control held in comCtl.
 * loadFileIntoMemory fills commandList and ends it with a start packet. Write passes that list to
 * sendCommands, which sends the packets one by one while logging them and moving the progress bar.
 * Each packet is a command byte followed by a 32-bit word, and the manual send and data fields
 * build single packets of that shape directly. A debug panel, which InitializeComponent leaves
 * invisible, assembles short MIPS instruction sequences and sends them through sendCommands as
 * well. The Connect button's caption is the open/closed flag the send paths check, and OnComm
 * shows received bytes in hex.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Data;
using System.IO;
using System.Windows.Forms;
using System.Globalization;
using HexConverter;

namespace RentaNo
{
	/// <summary>
	/// Summary description for Form1.
	/// </summary>
	public class Form1 : System.Windows.Forms.Form
	{
        /// <summary>
        /// Packets for the loaded file, each a byte[5] holding a command code and then a word.
        /// loadFileIntoMemory clears and refills it, and cmdWrite_Click passes this same object to
        /// sendCommands. So Load, which clears it, is switched off while sendCommands walks it.
        /// </summary>
        private ArrayList commandList = new ArrayList();
		private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Button cmdBrowse;
        private System.Windows.Forms.Button cmdLoad;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label lblStatus;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.ComboBox combPort;
        private System.Windows.Forms.GroupBox groupBox2;
        private System.Windows.Forms.ProgressBar progressBar1;
        private System.Windows.Forms.GroupBox groupBox3;
        private System.Windows.Forms.TextBox txtFileName;
        private System.Windows.Forms.Button cmdWrite;
        private System.Windows.Forms.OpenFileDialog ofdHex;
        /// <summary>
        /// Its caption doubles as the connection flag. comConnect_Click switches it between
        /// "Connect" and "Disconnect". loadFileIntoMemory, sendCommands, btnSendData_Click and
        /// cmdDataSend_Click test the caption for "Disconnect" rather than asking comCtl whether
        /// the port is open.
        /// </summary>
        private System.Windows.Forms.Button comConnect;
        private System.Windows.Forms.GroupBox groupBox4;
        private System.Windows.Forms.Button btnSendData;        
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.TextBox txtManData;
        /// <summary>
        /// True only after a whole file has parsed without error. comConnect_Click enables Write on
        /// connect only when it is set, and a failed load clears it along with commandList.
        /// </summary>
        private bool fileLoaded;
        private System.Windows.Forms.GroupBox groupBox5;
        private System.Windows.Forms.ComboBox cmbDbgCommand;
        private System.Windows.Forms.Button cmdTest;
        private System.Windows.Forms.ComboBox cmbDbgRD;
        private System.Windows.Forms.ComboBox cmbDbgRS;
        private System.Windows.Forms.ComboBox cmbDbgRT;
        private System.Windows.Forms.TextBox txtDbgImed;        
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.Label label10;
        private System.Windows.Forms.Button cmdClearLog;        
        private System.Windows.Forms.TextBox txtSysLog;
        private System.Windows.Forms.Button cmdRun;
        /// <summary>
        /// The MSComm serial control. comConnect_Click sets its port, line settings and input mode
        /// before opening it, and each send path writes a byte array to its Output property.
        /// </summary>
        private AxMSCommLib.AxMSComm comCtl;
        private System.Windows.Forms.TextBox txtRecvBox;
        private System.Windows.Forms.Button cmdClrRcv;
        private System.Windows.Forms.Label label11;
        private System.Windows.Forms.Label label12;
        private System.Windows.Forms.Label label13;
        private System.Windows.Forms.ComboBox cmbDataType;
        private System.Windows.Forms.TextBox txtMemLoc;
        private System.Windows.Forms.TextBox txtDataVal;
        private System.Windows.Forms.Button cmdDataSend;
        private System.Windows.Forms.Button cmdReadMemData;
        private System.Windows.Forms.ComboBox combCode;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;
		
		public Form1()
		{
			InitializeComponent();
            fileLoaded = false;
            txtSysLog.Text = txtSysLog.Text + "CSE 378 XUP Bootloader Loaded - Version 0.93 Alpha (9/11/2006)\r\n";
            // The port list holds COM1 to COM4 in that order and comConnect_Click opens index plus
            // one, so index 0 starts on COM1. These assignments need the items InitializeComponent
            // adds, so they must follow that call.
            combPort.SelectedIndex = 0;

            cmbDbgCommand.SelectedIndex = 0;
            cmbDbgRT.SelectedIndex = 0;
            cmbDbgRS.SelectedIndex = 0;
            cmbDbgRD.SelectedIndex = 0;

            cmbDataType.SelectedIndex = 0;
            combCode.SelectedIndex = 0;
        }
        public void loadFileIntoMemory(string fileName)
        {
            int digitCount = 0;

            byte byteFour = 0;
            byte byteTwo = 0;
            byte byteThree = 0;
            byte byteOne = 0;
            byte cmdType = 0;

            int addrBegin = 0;
            char databyte = (char)0;
            char temp1 = (char)0;
            char temp2 = (char)0;
            
            // Each load starts from an empty list, so packets from an earlier file do not mix with
            // this one.
            commandList.Clear();
            GC.Collect();

            StreamReader fileIn = null;
            try
            {
                fileIn = new StreamReader(fileName);
                string fileText = fileIn.ReadToEnd();

                // Only names ending in ".dump", with that exact case, go through
                // HexConverter.GenerateHexOutput. Its result is then parsed by the same digit
                // rules as a hex file.
                if (fileName.EndsWith(".dump"))
                {
                    fileText = HexConverter.HexConverter.GenerateHexOutput(fileText);
                }               

                for (int i = 0; i < fileText.Length; i++)
                {
                    databyte = fileText[i];
                    // 0x40 is '@'. It is accepted only between words, while digitCount is 0;
                    // inside a word, the thrown message reports how many digits had already been
                    // read. An '@' with no digits after it before the text ends adds no packet.
                    if (databyte == 0x40)
                    {
                        if (digitCount != 0)
                        {
                            fileIn.Close();
                            throw (new Exception("Found '@' symbol at invalid location. Char count was "+digitCount));
                        }
                        addrBegin = 1;
                        digitCount = 0;
                    }
                    else if((databyte >= 0x30 && databyte <= 0x39) || 
                        (databyte >= 0x41 && databyte <= 0x46) || 
                        (databyte >= 0x61 && databyte <= 0x66))
                    {
                        // The range tests admit 0-9, A-F and a-f. The count carries across skipped
                        // characters, so a word may be split by separators.
                        digitCount++;
                        // An odd count holds the first digit of a pair and an even count completes
                        // it, so a byte is parsed only once both of its digits are known.
                        if (digitCount % 2 == 1)
                        {
                            temp1 = databyte;
                        }
                        else
                        {
                            temp2 = databyte;
                            // The first pair read lands in byteFour and the fourth in byteOne. For
                            // "12345678", byteFour is 0x12, byteThree 0x34, byteTwo 0x56 and
                            // byteOne 0x78.
                            switch(digitCount)
                            {
                                case 2:
                                    byteFour = byte.Parse(""+temp1+temp2, NumberStyles.HexNumber);
                                    break;
                                case 4:
                                    byteThree = byte.Parse(""+temp1+temp2, NumberStyles.HexNumber);
                                    break;
                                case 6:
                                    byteTwo = byte.Parse(""+temp1+temp2, NumberStyles.HexNumber);
                                    break;
                                case 8:
                                    byteOne = byte.Parse(""+temp1+temp2, NumberStyles.HexNumber);
                                    break;
                            }
                            // The eighth digit completes a word. The count and the '@' flag reset
                            // here so that only the word directly after an '@' gets command 1.
                            if(digitCount == 8)
                            {
                                if (addrBegin == 0)
                                {
                                    cmdType = 0;
                                }
                                else if (addrBegin == 1)
                                {
                                    cmdType = 1;
                                }
                                // Slot 0 is the command and slots 1 to 4 carry the word lowest
                                // byte first. So "12345678" becomes 00 78 56 34 12, and the bytes
                                // leave the port in that order.
                                byte[] newCmd = new byte[5];
                                newCmd[0] = cmdType;
                                newCmd[1] = byteOne;
                                newCmd[2] = byteTwo;
                                newCmd[3] = byteThree;
                                newCmd[4] = byteFour;

                                commandList.Add(newCmd);
                                digitCount = 0;
                                addrBegin = 0;
                            }
                        }
                    }
                }
                // A leftover count of 1 to 7 means the last word was cut short. The exception
                // thrown here has no message of its own, so the log shows the framework's default
                // text.
                if (digitCount != 0)
                {
                    fileIn.Close();
                    throw (new Exception());
                }
                // Exactly one start packet, command 2 with a zero word, ends every successful
                // load, and the count logged below includes it.
                cmdType = 2; //Run code command

                byte[] runCmd = new byte[5];
                runCmd[0] = cmdType;
                runCmd[1] = 0;
                runCmd[2] = 0;
                runCmd[3] = 0;
                runCmd[4] = 0;

                commandList.Add(runCmd);

                fileIn.Close();
                lblStatus.Text = "File loaded successfully. Ready to write to board.";
                // Write is enabled here only while connected. Otherwise comConnect_Click enables
                // it on connect, because fileLoaded is set just below.
                if (comConnect.Text == "Disconnect")
                    cmdWrite.Enabled = true;
                txtSysLog.Text = txtSysLog.Text + "Succesfully read file into memory. Total strings to send: " + commandList.Count+"\r\n";
                fileLoaded = true;

                // Selecting the last character and scrolling to the caret keeps the newest log
                // line in view; the length test keeps Select from getting a start of -1.
                if (txtSysLog.Text.Length > 0)
                {
                    txtSysLog.Select(txtSysLog.Text.Length - 1, 1);
                    txtSysLog.ScrollToCaret();
                }
            }
            catch (Exception exp)
            {
                // The file is closed where reading or converting threw, and a failed load leaves
                // nothing to write, not the packets read before the fault.
                if (fileIn != null)
                    fileIn.Close();
                commandList.Clear();
                fileLoaded = false;
                cmdWrite.Enabled = false;
                lblStatus.Text = "Failed to open file.";

                txtSysLog.Text = txtSysLog.Text + "Failed to open file \""+fileName+"\"\r\n";
                txtSysLog.Text = txtSysLog.Text + "Reason Given: " + exp.Message + "\r\n";
            }
        }
		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Only a managed dispose touches components; base.Dispose runs either way and releases
			// the form's controls.
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Form1));
            this.label1 = new System.Windows.Forms.Label();
            this.txtFileName = new System.Windows.Forms.TextBox();
            this.cmdBrowse = new System.Windows.Forms.Button();
            this.cmdLoad = new System.Windows.Forms.Button();
            this.label2 = new System.Windows.Forms.Label();
            this.lblStatus = new System.Windows.Forms.Label();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.comConnect = new System.Windows.Forms.Button();
            this.combPort = new System.Windows.Forms.ComboBox();
            this.label3 = new System.Windows.Forms.Label();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.cmdRun = new System.Windows.Forms.Button();
            this.progressBar1 = new System.Windows.Forms.ProgressBar();
            this.cmdWrite = new System.Windows.Forms.Button();
            this.groupBox3 = new System.Windows.Forms.GroupBox();
            this.cmdClrRcv = new System.Windows.Forms.Button();
            this.txtRecvBox = new System.Windows.Forms.TextBox();
            this.txtSysLog = new System.Windows.Forms.TextBox();
            this.cmdClearLog = new System.Windows.Forms.Button();
            this.ofdHex = new System.Windows.Forms.OpenFileDialog();
            this.groupBox4 = new System.Windows.Forms.GroupBox();
            this.combCode = new System.Windows.Forms.ComboBox();
            this.txtManData = new System.Windows.Forms.TextBox();
            this.label5 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.btnSendData = new System.Windows.Forms.Button();
            this.comCtl = new AxMSCommLib.AxMSComm();
            this.groupBox5 = new System.Windows.Forms.GroupBox();
            this.cmdReadMemData = new System.Windows.Forms.Button();
            this.cmdDataSend = new System.Windows.Forms.Button();
            this.cmbDataType = new System.Windows.Forms.ComboBox();
            this.label13 = new System.Windows.Forms.Label();
            this.txtDataVal = new System.Windows.Forms.TextBox();
            this.label12 = new System.Windows.Forms.Label();
            this.label11 = new System.Windows.Forms.Label();
            this.txtMemLoc = new System.Windows.Forms.TextBox();
            this.label10 = new System.Windows.Forms.Label();
            this.label9 = new System.Windows.Forms.Label();
            this.label8 = new System.Windows.Forms.Label();
            this.label7 = new System.Windows.Forms.Label();
            this.label6 = new System.Windows.Forms.Label();
            this.cmdTest = new System.Windows.Forms.Button();
            this.txtDbgImed = new System.Windows.Forms.TextBox();
            this.cmbDbgRT = new System.Windows.Forms.ComboBox();
            this.cmbDbgRS = new System.Windows.Forms.ComboBox();
            this.cmbDbgRD = new System.Windows.Forms.ComboBox();
            this.cmbDbgCommand = new System.Windows.Forms.ComboBox();
            this.groupBox1.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.groupBox3.SuspendLayout();
            this.groupBox4.SuspendLayout();
            this.groupBox5.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.comCtl)).BeginInit();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(8, 8);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(152, 16);
            this.label1.TabIndex = 0;
            this.label1.Text = "Select file to load:";
            // 
            // txtFileName
            // 
            this.txtFileName.Location = new System.Drawing.Point(8, 24);
            this.txtFileName.Name = "txtFileName";
            this.txtFileName.Size = new System.Drawing.Size(376, 20);
            this.txtFileName.TabIndex = 1;
            // 
            // cmdBrowse
            // 
            this.cmdBrowse.Location = new System.Drawing.Point(392, 24);
            this.cmdBrowse.Name = "cmdBrowse";
            this.cmdBrowse.Size = new System.Drawing.Size(72, 24);
            this.cmdBrowse.TabIndex = 2;
            this.cmdBrowse.Text = "Browse...";
            this.cmdBrowse.Click += new System.EventHandler(this.cmdBrowse_Click);
            // 
            // cmdLoad
            // 
            this.cmdLoad.Location = new System.Drawing.Point(472, 24);
            this.cmdLoad.Name = "cmdLoad";
            this.cmdLoad.Size = new System.Drawing.Size(80, 24);
            this.cmdLoad.TabIndex = 3;
            this.cmdLoad.Text = "Load";
            this.cmdLoad.Click += new System.EventHandler(this.cmdLoad_Click);
            // 
            // label2
            // 
            this.label2.Location = new System.Drawing.Point(16, 245);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(40, 16);
            this.label2.TabIndex = 4;
            this.label2.Text = "Status:";
            // 
            // lblStatus
            // 
            this.lblStatus.Location = new System.Drawing.Point(56, 245);
            this.lblStatus.Name = "lblStatus";
            this.lblStatus.Size = new System.Drawing.Size(368, 16);
            this.lblStatus.TabIndex = 5;
            this.lblStatus.Text = "Waiting for instructions";
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.comConnect);
            this.groupBox1.Controls.Add(this.combPort);
            this.groupBox1.Controls.Add(this.label3);
            this.groupBox1.Location = new System.Drawing.Point(8, 56);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(288, 88);
            this.groupBox1.TabIndex = 6;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Communications Settings";
            // 
            // comConnect
            // 
            this.comConnect.Location = new System.Drawing.Point(192, 40);
            this.comConnect.Name = "comConnect";
            this.comConnect.Size = new System.Drawing.Size(88, 24);
            this.comConnect.TabIndex = 3;
            this.comConnect.Text = "Connect";
            this.comConnect.Click += new System.EventHandler(this.comConnect_Click);
            // 
            // combPort
            // 
            this.combPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.combPort.Items.AddRange(new object[] {
            "COM1",
            "COM2",
            "COM3",
            "COM4"});
            this.combPort.Location = new System.Drawing.Point(8, 40);
            this.combPort.Name = "combPort";
            this.combPort.Size = new System.Drawing.Size(176, 21);
            this.combPort.TabIndex = 1;
            // 
            // label3
            // 
            this.label3.Location = new System.Drawing.Point(8, 24);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(200, 16);
            this.label3.TabIndex = 0;
            this.label3.Text = "Serial port:";
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.cmdRun);
            this.groupBox2.Controls.Add(this.progressBar1);
            this.groupBox2.Controls.Add(this.cmdWrite);
            this.groupBox2.Location = new System.Drawing.Point(304, 56);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(248, 88);
            this.groupBox2.TabIndex = 7;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = "Programming";
            // 
            // cmdRun
            // 
            this.cmdRun.Enabled = false;
            this.cmdRun.Location = new System.Drawing.Point(120, 24);
            this.cmdRun.Name = "cmdRun";
            this.cmdRun.Size = new System.Drawing.Size(120, 24);
            this.cmdRun.TabIndex = 3;
            this.cmdRun.Text = "Run";
            // 
            // progressBar1
            // 
            this.progressBar1.Location = new System.Drawing.Point(8, 64);
            this.progressBar1.Name = "progressBar1";
            this.progressBar1.Size = new System.Drawing.Size(232, 16);
            this.progressBar1.TabIndex = 2;
            this.progressBar1.Click += new System.EventHandler(this.progressBar1_Click);
            // 
            // cmdWrite
            // 
            this.cmdWrite.Enabled = false;
            this.cmdWrite.Location = new System.Drawing.Point(8, 24);
            this.cmdWrite.Name = "cmdWrite";
            this.cmdWrite.Size = new System.Drawing.Size(104, 24);
            this.cmdWrite.TabIndex = 0;
            this.cmdWrite.Text = "Write";
            this.cmdWrite.Click += new System.EventHandler(this.cmdWrite_Click);
            // 
            // groupBox3
            // 
            this.groupBox3.Controls.Add(this.cmdClrRcv);
            this.groupBox3.Controls.Add(this.txtRecvBox);
            this.groupBox3.Controls.Add(this.txtSysLog);
            this.groupBox3.Controls.Add(this.cmdClearLog);
            this.groupBox3.Controls.Add(this.lblStatus);
            this.groupBox3.Controls.Add(this.label2);
            this.groupBox3.Location = new System.Drawing.Point(8, 214);
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.Size = new System.Drawing.Size(544, 271);
            this.groupBox3.TabIndex = 8;
            this.groupBox3.TabStop = false;
            this.groupBox3.Text = "System Log/Debugging";
            // 
            // cmdClrRcv
            // 
            this.cmdClrRcv.Location = new System.Drawing.Point(378, 213);
            this.cmdClrRcv.Name = "cmdClrRcv";
            this.cmdClrRcv.Size = new System.Drawing.Size(120, 24);
            this.cmdClrRcv.TabIndex = 7;
            this.cmdClrRcv.Text = "Clear Received Data";
            this.cmdClrRcv.Click += new System.EventHandler(this.cmdClrRcv_Click);
            // 
            // txtRecvBox
            // 
            this.txtRecvBox.Location = new System.Drawing.Point(376, 16);
            this.txtRecvBox.Multiline = true;
            this.txtRecvBox.Name = "txtRecvBox";
            this.txtRecvBox.ReadOnly = true;
            this.txtRecvBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtRecvBox.Size = new System.Drawing.Size(160, 191);
            this.txtRecvBox.TabIndex = 6;
            // 
            // txtSysLog
            // 
            this.txtSysLog.Location = new System.Drawing.Point(8, 16);
            this.txtSysLog.MaxLength = 5000;
            this.txtSysLog.Multiline = true;
            this.txtSysLog.Name = "txtSysLog";
            this.txtSysLog.ReadOnly = true;
            this.txtSysLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtSysLog.Size = new System.Drawing.Size(360, 191);
            this.txtSysLog.TabIndex = 2;
            this.txtSysLog.TextChanged += new System.EventHandler(this.txtSysLog_TextChanged_2);
            // 
            // cmdClearLog
            // 
            this.cmdClearLog.Location = new System.Drawing.Point(8, 213);
            this.cmdClearLog.Name = "cmdClearLog";
            this.cmdClearLog.Size = new System.Drawing.Size(104, 24);
            this.cmdClearLog.TabIndex = 1;
            this.cmdClearLog.Text = "Clear Log";
            this.cmdClearLog.Click += new System.EventHandler(this.cmdClearLog_Click);
            // 
            // ofdHex
            // 
            this.ofdHex.Filter = "Hex Files|*.hex|Dump Files|*.dump| All files|*.*";
            // 
            // groupBox4
            // 
            this.groupBox4.Controls.Add(this.combCode);
            this.groupBox4.Controls.Add(this.txtManData);
            this.groupBox4.Controls.Add(this.label5);
            this.groupBox4.Controls.Add(this.label4);
            this.groupBox4.Controls.Add(this.btnSendData);
            this.groupBox4.Controls.Add(this.comCtl);
            this.groupBox4.Location = new System.Drawing.Point(8, 152);
            this.groupBox4.Name = "groupBox4";
            this.groupBox4.Size = new System.Drawing.Size(544, 56);
            this.groupBox4.TabIndex = 9;
            this.groupBox4.TabStop = false;
            this.groupBox4.Text = "Manual Instruction Send (Values in hex)";
            // 
            // combCode
            // 
            this.combCode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.combCode.FormattingEnabled = true;
            this.combCode.Items.AddRange(new object[] {
            "Store Word",
            "Set Pointer",
            "Store Byte",
            "Start Program"});
            this.combCode.Location = new System.Drawing.Point(11, 29);
            this.combCode.Name = "combCode";
            this.combCode.Size = new System.Drawing.Size(141, 21);
            this.combCode.TabIndex = 16;
            // 
            // txtManData
            // 
            this.txtManData.Location = new System.Drawing.Point(161, 30);
            this.txtManData.MaxLength = 8;
            this.txtManData.Name = "txtManData";
            this.txtManData.Size = new System.Drawing.Size(56, 20);
            this.txtManData.TabIndex = 2;
            this.txtManData.Text = "00000000";
            // 
            // label5
            // 
            this.label5.Location = new System.Drawing.Point(158, 17);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(72, 16);
            this.label5.TabIndex = 4;
            this.label5.Text = "Data";
            // 
            // label4
            // 
            this.label4.Location = new System.Drawing.Point(8, 16);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(88, 16);
            this.label4.TabIndex = 3;
            this.label4.Text = "Command Code";
            // 
            // btnSendData
            // 
            this.btnSendData.Enabled = false;
            this.btnSendData.Location = new System.Drawing.Point(230, 26);
            this.btnSendData.Name = "btnSendData";
            this.btnSendData.Size = new System.Drawing.Size(96, 24);
            this.btnSendData.TabIndex = 0;
            this.btnSendData.Text = "Send Instruction";
            this.btnSendData.Click += new System.EventHandler(this.btnSendData_Click);
            // 
            // comCtl
            // 
            this.comCtl.Enabled = true;
            this.comCtl.Location = new System.Drawing.Point(488, 8);
            this.comCtl.Name = "comCtl";
            this.comCtl.OcxState = ((System.Windows.Forms.AxHost.State)(resources.GetObject("comCtl.OcxState")));
            this.comCtl.Size = new System.Drawing.Size(38, 38);
            this.comCtl.TabIndex = 15;
            // 
            // groupBox5
            // 
            this.groupBox5.Controls.Add(this.cmdReadMemData);
            this.groupBox5.Controls.Add(this.cmdDataSend);
            this.groupBox5.Controls.Add(this.cmbDataType);
            this.groupBox5.Controls.Add(this.label13);
            this.groupBox5.Controls.Add(this.txtDataVal);
            this.groupBox5.Controls.Add(this.label12);
            this.groupBox5.Controls.Add(this.label11);
            this.groupBox5.Controls.Add(this.txtMemLoc);
            this.groupBox5.Controls.Add(this.label10);
            this.groupBox5.Controls.Add(this.label9);
            this.groupBox5.Controls.Add(this.label8);
            this.groupBox5.Controls.Add(this.label7);
            this.groupBox5.Controls.Add(this.label6);
            this.groupBox5.Controls.Add(this.cmdTest);
            this.groupBox5.Controls.Add(this.txtDbgImed);
            this.groupBox5.Controls.Add(this.cmbDbgRT);
            this.groupBox5.Controls.Add(this.cmbDbgRS);
            this.groupBox5.Controls.Add(this.cmbDbgRD);
            this.groupBox5.Controls.Add(this.cmbDbgCommand);
            this.groupBox5.Location = new System.Drawing.Point(8, 216);
            this.groupBox5.Name = "groupBox5";
            this.groupBox5.Size = new System.Drawing.Size(544, 120);
            this.groupBox5.TabIndex = 10;
            this.groupBox5.TabStop = false;
            this.groupBox5.Text = "Debug Functionality (Must be in Lab 4 BIOS to use)";
            this.groupBox5.Visible = false;
            // 
            // cmdReadMemData
            // 
            this.cmdReadMemData.Enabled = false;
            this.cmdReadMemData.Location = new System.Drawing.Point(317, 89);
            this.cmdReadMemData.Name = "cmdReadMemData";
            this.cmdReadMemData.Size = new System.Drawing.Size(104, 24);
            this.cmdReadMemData.TabIndex = 18;
            this.cmdReadMemData.Text = "Read Data";
            this.cmdReadMemData.Click += new System.EventHandler(this.cmdReadMemData_Click);
            // 
            // cmdDataSend
            // 
            this.cmdDataSend.Enabled = false;
            this.cmdDataSend.Location = new System.Drawing.Point(429, 89);
            this.cmdDataSend.Name = "cmdDataSend";
            this.cmdDataSend.Size = new System.Drawing.Size(104, 24);
            this.cmdDataSend.TabIndex = 17;
            this.cmdDataSend.Text = "Send Data";
            this.cmdDataSend.Click += new System.EventHandler(this.cmdDataSend_Click);
            // 
            // cmbDataType
            // 
            this.cmbDataType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbDataType.Items.AddRange(new object[] {
            "Word",
            "Byte"});
            this.cmbDataType.Location = new System.Drawing.Point(213, 89);
            this.cmbDataType.Name = "cmbDataType";
            this.cmbDataType.Size = new System.Drawing.Size(96, 21);
            this.cmbDataType.TabIndex = 16;
            // 
            // label13
            // 
            this.label13.Location = new System.Drawing.Point(213, 73);
            this.label13.Name = "label13";
            this.label13.Size = new System.Drawing.Size(88, 16);
            this.label13.TabIndex = 15;
            this.label13.Text = "Data Type";
            // 
            // txtDataVal
            // 
            this.txtDataVal.Location = new System.Drawing.Point(133, 89);
            this.txtDataVal.MaxLength = 8;
            this.txtDataVal.Name = "txtDataVal";
            this.txtDataVal.Size = new System.Drawing.Size(56, 20);
            this.txtDataVal.TabIndex = 14;
            this.txtDataVal.Text = "00000000";
            // 
            // label12
            // 
            this.label12.Location = new System.Drawing.Point(133, 73);
            this.label12.Name = "label12";
            this.label12.Size = new System.Drawing.Size(64, 16);
            this.label12.TabIndex = 13;
            this.label12.Text = "Value (Hex)";
            // 
            // label11
            // 
            this.label11.Location = new System.Drawing.Point(5, 73);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(128, 16);
            this.label11.TabIndex = 12;
            this.label11.Text = "Memory Location (Hex)";
            // 
            // txtMemLoc
            // 
            this.txtMemLoc.Location = new System.Drawing.Point(5, 89);
            this.txtMemLoc.MaxLength = 8;
            this.txtMemLoc.Name = "txtMemLoc";
            this.txtMemLoc.Size = new System.Drawing.Size(56, 20);
            this.txtMemLoc.TabIndex = 11;
            this.txtMemLoc.Text = "80000000";
            // 
            // label10
            // 
            this.label10.Location = new System.Drawing.Point(318, 33);
            this.label10.Name = "label10";
            this.label10.Size = new System.Drawing.Size(88, 16);
            this.label10.TabIndex = 10;
            this.label10.Text = "Imed";
            this.label10.Visible = false;
            // 
            // label9
            // 
            this.label9.Location = new System.Drawing.Point(174, 33);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(64, 16);
            this.label9.TabIndex = 9;
            this.label9.Text = "RT";
            this.label9.Visible = false;
            // 
            // label8
            // 
            this.label8.Location = new System.Drawing.Point(246, 33);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(56, 16);
            this.label8.TabIndex = 8;
            this.label8.Text = "RS";
            this.label8.Visible = false;
            // 
            // label7
            // 
            this.label7.Location = new System.Drawing.Point(102, 33);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(64, 16);
            this.label7.TabIndex = 7;
            this.label7.Text = "RD";
            this.label7.Visible = false;
            // 
            // label6
            // 
            this.label6.Location = new System.Drawing.Point(6, 33);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(88, 16);
            this.label6.TabIndex = 6;
            this.label6.Text = "Function";
            this.label6.Visible = false;
            // 
            // cmdTest
            // 
            this.cmdTest.Enabled = false;
            this.cmdTest.Location = new System.Drawing.Point(414, 49);
            this.cmdTest.Name = "cmdTest";
            this.cmdTest.Size = new System.Drawing.Size(120, 24);
            this.cmdTest.TabIndex = 5;
            this.cmdTest.Text = "Test Instruction";
            this.cmdTest.Visible = false;
            this.cmdTest.Click += new System.EventHandler(this.cmdTest_Click);
            // 
            // txtDbgImed
            // 
            this.txtDbgImed.Location = new System.Drawing.Point(318, 49);
            this.txtDbgImed.Name = "txtDbgImed";
            this.txtDbgImed.Size = new System.Drawing.Size(88, 20);
            this.txtDbgImed.TabIndex = 4;
            this.txtDbgImed.Text = "0000";
            this.txtDbgImed.Visible = false;
            // 
            // cmbDbgRT
            // 
            this.cmbDbgRT.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbDbgRT.Items.AddRange(new object[] {
            "$zero",
            "$at",
            "$v0",
            "$v1",
            "$a0",
            "$a1",
            "$a2",
            "$a3",
            "$t0",
            "$t1",
            "$t2",
            "$t3",
            "$t4",
            "$t5",
            "$t6",
            "$t7",
            "$s0",
            "$s1",
            "$s2",
            "$s3",
            "$s4",
            "$s5",
            "$s6",
            "$s7",
            "$t8",
            "$t9",
            "$k0",
            "$k1",
            "$gp",
            "$sp",
            "$fp",
            "$ra"});
            this.cmbDbgRT.Location = new System.Drawing.Point(174, 49);
            this.cmbDbgRT.Name = "cmbDbgRT";
            this.cmbDbgRT.Size = new System.Drawing.Size(64, 21);
            this.cmbDbgRT.TabIndex = 3;
            this.cmbDbgRT.Visible = false;
            // 
            // cmbDbgRS
            // 
            this.cmbDbgRS.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbDbgRS.Items.AddRange(new object[] {
            "$zero",
            "$at",
            "$v0",
            "$v1",
            "$a0",
            "$a1",
            "$a2",
            "$a3",
            "$t0",
            "$t1",
            "$t2",
            "$t3",
            "$t4",
            "$t5",
            "$t6",
            "$t7",
            "$s0",
            "$s1",
            "$s2",
            "$s3",
            "$s4",
            "$s5",
            "$s6",
            "$s7",
            "$t8",
            "$t9",
            "$k0",
            "$k1",
            "$gp",
            "$sp",
            "$fp",
            "$ra"});
            this.cmbDbgRS.Location = new System.Drawing.Point(246, 49);
            this.cmbDbgRS.Name = "cmbDbgRS";
            this.cmbDbgRS.Size = new System.Drawing.Size(64, 21);
            this.cmbDbgRS.TabIndex = 2;
            this.cmbDbgRS.Visible = false;
            // 
            // cmbDbgRD
            // 
            this.cmbDbgRD.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbDbgRD.Items.AddRange(new object[] {
            "$zero",
            "$at",
            "$v0",
            "$v1",
            "$a0",
            "$a1",
            "$a2",
            "$a3",
            "$t0",
            "$t1",
            "$t2",
            "$t3",
            "$t4",
            "$t5",
            "$t6",
            "$t7",
            "$s0",
            "$s1",
            "$s2",
            "$s3",
            "$s4",
            "$s5",
            "$s6",
            "$s7",
            "$t8",
            "$t9",
            "$k0",
            "$k1",
            "$gp",
            "$sp",
            "$fp",
            "$ra"});
            this.cmbDbgRD.Location = new System.Drawing.Point(102, 49);
            this.cmbDbgRD.Name = "cmbDbgRD";
            this.cmbDbgRD.Size = new System.Drawing.Size(64, 21);
            this.cmbDbgRD.TabIndex = 1;
            this.cmbDbgRD.Visible = false;
            // 
            // cmbDbgCommand
            // 
            this.cmbDbgCommand.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbDbgCommand.Items.AddRange(new object[] {
            "ADD",
            "ADDI",
            "ADDU",
            "ADDIU",
            "SUB",
            "SUBU",
            "MUL",
            "DIV",
            "SLT",
            "SLL",
            "SRL",
            "SRA",
            "OR",
            "ORI",
            "LUI",
            "AND",
            "ANDI",
            "POLL",
            "LW",
            "SW"});
            this.cmbDbgCommand.Location = new System.Drawing.Point(6, 49);
            this.cmbDbgCommand.Name = "cmbDbgCommand";
            this.cmbDbgCommand.Size = new System.Drawing.Size(88, 21);
            this.cmbDbgCommand.TabIndex = 0;
            this.cmbDbgCommand.Visible = false;
            this.cmbDbgCommand.SelectedIndexChanged += new System.EventHandler(this.cmbDbgCommand_SelectedIndexChanged);
            // 
            // Form1
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.ClientSize = new System.Drawing.Size(560, 492);
            this.Controls.Add(this.groupBox4);
            this.Controls.Add(this.groupBox3);
            this.Controls.Add(this.groupBox2);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.cmdLoad);
            this.Controls.Add(this.cmdBrowse);
            this.Controls.Add(this.txtFileName);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.groupBox5);
            this.MaximizeBox = false;
            this.Name = "Form1";
            this.Text = "CSE 378 XUP Serial Bootloader v0.94.2 - Next feature: Endianness as an option.";
            this.Load += new System.EventHandler(this.Form1_Load);
            this.groupBox1.ResumeLayout(false);
            this.groupBox2.ResumeLayout(false);
            this.groupBox3.ResumeLayout(false);
            this.groupBox3.PerformLayout();
            this.groupBox4.ResumeLayout(false);
            this.groupBox4.PerformLayout();
            this.groupBox5.ResumeLayout(false);
            this.groupBox5.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.comCtl)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
		#endregion

		/// <summary>
		/// The main entry point for the application.
		/// </summary>
		[STAThread]
		static void Main() 
		{
			// Windows Forms and the MSComm ActiveX control both need the single-threaded apartment
			// that STAThread gives this thread.
			Application.Run(new Form1());
		}

        private void cmdLoad_Click(object sender, System.EventArgs e)
        {       
            // The path is taken as typed. Browse only fills this box, so a file is read only when
            // Load is pressed.
            loadFileIntoMemory(txtFileName.Text);
        }

        private void Form1_Load(object sender, System.EventArgs e)
        {
        }

        private void cmdWrite_Click(object sender, System.EventArgs e)
        {
            // Passes the field itself, so what goes out is whatever the last successful load left.
            // After a failed load the list is empty and Write is disabled.
            sendCommands(commandList);
        }

        /// <summary>
        /// Handles comCtl's OnComm event, which comConnect_Click attaches. With binary input mode
        /// and InputLen 0, Input yields a byte array of everything buffered. Each byte is appended
        /// as two hex digits and a space, so bytes 0x0A and 0xFF show as "0A FF ". Errors while
        /// reading or casting go to the system log instead of leaving the handler.
        /// </summary>
        void OnComm(object source, EventArgs arguments)
        {
            try
            {
                Byte[] RxData = (Byte[])comCtl.Input;
                for (int i = 0; i < RxData.Length; i++)
                {
                    txtRecvBox.Text = txtRecvBox.Text + "" + RxData[i].ToString("X2") + " ";
                }
                if (txtRecvBox.Text.Length > 0)
                {
                    // Putting the caret at the end before ScrollToCaret keeps the newest bytes
                    // visible as the box grows.
                    txtRecvBox.SelectionStart = txtRecvBox.Text.Length-1;
                    txtRecvBox.ScrollToCaret();
                }
            }
            catch (Exception exp)
            {
                txtSysLog.Text = txtSysLog.Text + "Error occured on recieve: " + exp.Message + "\r\n";
            }
        }

        /// <summary>
        /// Sends each 5-byte packet in list order. It clears the system log first, so only this
        /// send's lines remain. With the port closed it only sets the status; the Connect button
        /// caption is the open/closed flag it starts from. Once a send has begun, a closed port,
        /// as after Disconnect, ends it with the same status.
        /// </summary>
        void sendCommands(ArrayList commandList)
        {
            UInt32 word;
            UInt32 wordSum = 0;


            txtSysLog.Text = "";
            if (comConnect.Text == "Disconnect")
            {
                // Load, Write and Send Instruction are off until the list is sent, as the window
                // handles its messages meanwhile.
                cmdLoad.Enabled = groupBox2.Enabled = groupBox4.Enabled = false;
                for (int i = 0; i < commandList.Count; i++)
                {
                    if (((byte[])commandList[i])[0] == 0)
                    {   
                        // Rebuilds the word of a type 0 packet with slot 1 as the lowest byte:
                        // packet 00 78 56 34 12 gives 0x12345678. The sum in wordSum wraps modulo
                        // 2^32 in the default unchecked context.
                        word = (UInt32)((byte[])commandList[i])[1];
                        word += ((UInt32)((byte[])commandList[i])[2] << 8);
                        word += ((UInt32)((byte[])commandList[i])[3] << 16);
                        word += ((UInt32)((byte[])commandList[i])[4] << 24);
                        wordSum += word;

                    }

                    // Output takes the whole five-byte array at once and sends it slot 0 first.
                    comCtl.Output = (byte[])commandList[i];
                    // Waits until MSComm's output buffer is empty, so packets leave strictly one
                    // after another. The window handles its messages meanwhile, so Disconnect, or
                    // closing the window, ends a send that the board never takes.
                    while (comCtl.PortOpen && comCtl.OutBufferCount > 0)
                    {
                        Application.DoEvents();
                        System.Threading.Thread.Sleep(1);
                    }
                    if (!comCtl.PortOpen)
                        break;

                    // Progress counts packets already sent: with 3 packets, the bar reads 33, then
                    // 66, then 100 after the last.
                    double progress = (double)(i + 1) / commandList.Count;
                    if (progress > 1)
                    {
                        progress = 1;
                    }

                    progress = progress * 100;

                    progressBar1.Value = (int)progress;


                    // Logged in slot order, command first, and only after the packet has left the
                    // buffer. A packet cut off by a closed port is not logged and does not move
                    // the bar.
                    txtSysLog.Text = txtSysLog.Text + "Sending: " + ((byte[])commandList[i])[0].ToString("X2") + " "
                        + ((byte[])commandList[i])[1].ToString("X2") + " "
                        + ((byte[])commandList[i])[2].ToString("X2") + " "
                        + ((byte[])commandList[i])[3].ToString("X2") + " "
                        + ((byte[])commandList[i])[4].ToString("X2") + " \r\n";
                }
                // The controls come back before the port check below, so they are usable again
                // whether the loop finished or broke off.
                cmdLoad.Enabled = groupBox2.Enabled = groupBox4.Enabled = true;
                // A port that closed during the send leaves out the completion line and the
                // completed status.
                if (!comCtl.PortOpen)
                {
                    lblStatus.Text = "Serial port not open.";
                    return;
                }
                txtSysLog.Text = txtSysLog.Text + "Send completed. Commands sent: " + commandList.Count + "\r\n";
                lblStatus.Text = "Write operation completed";
                byte[] wordSumBytes = System.BitConverter.GetBytes(wordSum);

                if (txtSysLog.Text.Length > 0)
                {
                    txtSysLog.Select(txtSysLog.Text.Length - 1, 1);
                    txtSysLog.ScrollToCaret();
                }
            }
            else
            {
                lblStatus.Text = "Serial port not open.";
            }
        }
        private void progressBar1_Click(object sender, System.EventArgs e)
        {
        }

        private void cmdBrowse_Click(object sender, System.EventArgs e)
        {
            if (ofdHex.ShowDialog() == DialogResult.OK)
            {
                txtFileName.Text = ofdHex.FileName;
            }
        }

        /// <summary>
        /// Toggles the connection according to the button's caption. Connecting sets 57600 baud, no
        /// parity, 8 data bits and 1 stop bit with RTS handshaking, opens the port and then enables
        /// the send buttons. Disconnecting closes the port and disables them. If setting PortOpen
        /// throws, the caption and buttons keep their old state and the message goes to the log.
        /// </summary>
        private void comConnect_Click(object sender, System.EventArgs e)
        {
            try
            {
                if (comConnect.Text == "Connect")
                {
                    // List index 0 to 3 becomes port number 1 to 4, matching the COM1 to COM4
                    // entries.
                    comCtl.CommPort = (short)(combPort.SelectedIndex + 1);
                    comCtl.Settings = "57600,n,8,1";
                   
                    comCtl.Handshaking = MSCommLib.HandshakeConstants.comRTS;
                    // Binary mode lets OnComm cast Input to a byte array. NullDiscard false keeps
                    // zero bytes in the received data rather than dropping them.
                    comCtl.InputMode = MSCommLib.InputModeConstants.comInputModeBinary;
                    comCtl.InputLen = 0;
                    comCtl.NullDiscard = false;
                    // Taken off first, so a reconnect or a retried open leaves it attached once.
                    comCtl.OnComm -= new System.EventHandler(this.OnComm);
                    comCtl.OnComm += new System.EventHandler(this.OnComm);

                    // Opening is the step that can fail, for example on a port that is absent or
                    // in use. The caption changes only after it succeeds.
                    comCtl.PortOpen = true;
                    comConnect.Text = "Disconnect";
                    // With RThreshold 1, OnComm is raised as soon as a received byte is waiting.
                    comCtl.RThreshold = 1;
                    if (fileLoaded)
                        cmdWrite.Enabled = true;
                    // Send Instruction and the debug buttons need only an open port, not a loaded
                    // file.
                    btnSendData.Enabled = true;
                    cmdTest.Enabled = true;
                    cmdDataSend.Enabled = true;
                    cmdReadMemData.Enabled = true;
                    txtSysLog.Text = txtSysLog.Text + "Successfully opened COM" + (combPort.SelectedIndex + 1) + " for transmission.\r\n";
                }
                else
                {

                    // Closing the port also ends any send waiting in sendCommands, whose loop
                    // checks PortOpen after each DoEvents.
                    comCtl.PortOpen = false;

                    comConnect.Text = "Connect";
                    // Write is disabled on disconnect even with a file loaded; reconnecting
                    // re-enables it through fileLoaded.
                    cmdWrite.Enabled = false;
                    btnSendData.Enabled = false;
                    cmdTest.Enabled = false;
                    cmdDataSend.Enabled = false;
                    cmdReadMemData.Enabled = false;
                    txtSysLog.Text = txtSysLog.Text + "Closed serial port. You must reconnect to send or recieve serial data.\r\n";

                }
            }
            catch (Exception exp)
            {
                // The same text is logged whichever way the toggle failed, including a failed
                // close.
                txtSysLog.Text = txtSysLog.Text + "Failed to open serial port. Reason given: " + exp.Message + "\r\n";
            }
        }

        private void axMSComm1_OnComm(object sender, System.EventArgs e)
        {

        }

        /// <summary>
        /// Sends one packet built from the command list and the hex field, without going through
        /// sendCommands. So the log is appended to rather than cleared, and no progress is shown.
        /// For Store Word and "12345678", it sends 00 78 56 34 12 but logs "Sending: 00 12 34 56
        /// 78", showing the word from its top byte. Bad hex or an empty field throws in int.Parse
        /// and is logged as an invalid message.
        /// </summary>
        private void btnSendData_Click(object sender, System.EventArgs e)
        {
            if (comConnect.Text == "Disconnect")
            {
                try
                {
                    int commandCode = 0;
                    // The codes follow the text, not the list order: Store Word 0, Set Pointer 1,
                    // Start Program 2, Store Byte 3. Set Pointer and Start Program match the 1 and
                    // 2 that loadFileIntoMemory gives an '@' word and the end packet.
                    switch (combCode.Text)
                    {
                        case "Store Word":
                            commandCode = 0;
                            break;
                        case "Set Pointer":
                            commandCode = 1;
                            break;
                        case "Store Byte":
                            commandCode = 3;
                            break;
                        case "Start Program":
                            commandCode = 2;
                            break;
                        default:
                            throw (new Exception("Invalid selection for command code"));
                    }
                    // The box's MaxLength of 8 limits input to eight hex digits. HexNumber reads
                    // values from 80000000 up as negative ints, which keeps their bits intact.
                    int temp = int.Parse(txtManData.Text, System.Globalization.NumberStyles.HexNumber);

                    // BitConverter gives the lowest byte first on little-endian hardware, so slot
                    // 1 gets the lowest byte, as in a loaded file.
                    byte[] data = System.BitConverter.GetBytes(temp);

                    byte[] sendData = new byte[5];
                    sendData[0] = (byte)commandCode;
                    sendData[4] = data[3];
                    sendData[3] = data[2];
                    sendData[2] = data[1];
                    sendData[1] = data[0];

                    comCtl.Output = sendData;
                    // Spins until MSComm's output buffer is empty, so the log line follows the
                    // bytes having left. Unlike sendCommands, it handles no window messages while
                    // waiting.
                    while (comCtl.OutBufferCount > 0)
                    {

                    }

                    txtSysLog.Text = txtSysLog.Text + "Sending: " + sendData[0].ToString("X2") + " "
                        + sendData[4].ToString("X2") + " "
                        + sendData[3].ToString("X2") + " "
                        + sendData[2].ToString("X2") + " "
                        + sendData[1].ToString("X2") + " \r\n";

                }

                catch (Exception exp)
                {
                    // Parse and selection failures land here before anything reaches the port,
                    // since Output is set only after the packet is fully built.
                    txtSysLog.Text = txtSysLog.Text + "Message invalid. Reason given: " + exp.Message + "\r\n";
                }
                if (txtSysLog.Text.Length > 0)
                {
                    txtSysLog.Select(txtSysLog.Text.Length - 1, 1);
                    txtSysLog.ScrollToCaret();
                }
            }
            else
            {
                lblStatus.Text = "Serial port not open.";
            }
        }

        private void txtSysLog_TextChanged(object sender, System.EventArgs e)
        {

        }

        /// <summary>
        /// Enables only the inputs the chosen operation uses. Three-register forms take RD, RS and
        /// RT, immediate forms take RS, RT and the immediate, shifts take RD, RT and the amount,
        /// and POLL takes RS alone. LW, SW and any other entry fall to the default, which disables
        /// all four; cmdTest_Click reports those as not implemented.
        /// </summary>
        private void cmbDbgCommand_SelectedIndexChanged(object sender, System.EventArgs e)
        {

            switch (cmbDbgCommand.Text)
            {
                case "ADD":
                    txtDbgImed.Enabled = false;
                    cmbDbgRS.Enabled = true;
                    cmbDbgRT.Enabled = true;
                    cmbDbgRD.Enabled = true;
                    break;
                case "ADDI":
                    txtDbgImed.Enabled = true;
                    cmbDbgRS.Enabled = true;
                    cmbDbgRT.Enabled = true;
                    cmbDbgRD.Enabled = false;
                    break;
                case "ADDU":
                    txtDbgImed.Enabled = false;
                    cmbDbgRS.Enabled = true;
                    cmbDbgRT.Enabled = true;
                    cmbDbgRD.Enabled = true;
                    break;
                case "ADDIU":
                    txtDbgImed.Enabled = true;
                    cmbDbgRS.Enabled = true;
                    cmbDbgRT.Enabled = true;
                    cmbDbgRD.Enabled = false;
                    break;
                case "SUB":
                    txtDbgImed.Enabled = false;
                    cmbDbgRS.Enabled = true;
                    cmbDbgRT.Enabled = true;
                    cmbDbgRD.Enabled = true;
                    break;
                case "SUBU":
                    txtDbgImed.Enabled = false;
                    cmbDbgRS.Enabled = true;
                    cmbDbgRT.Enabled = true;
                    cmbDbgRD.Enabled = true;
                    break;
                case "MUL":
                    txtDbgImed.Enabled = false;
                    cmbDbgRS.Enabled = true;
                    cmbDbgRT.Enabled = true;
                    cmbDbgRD.Enabled = true;
                    break;
                case "DIV":
                    txtDbgImed.Enabled = false;
                    cmbDbgRS.Enabled = true;
                    cmbDbgRT.Enabled = true;
                    cmbDbgRD.Enabled = true;
                    break;
                case "SLT":
                    txtDbgImed.Enabled = false;
                    cmbDbgRS.Enabled = true;
                    cmbDbgRT.Enabled = true;
                    cmbDbgRD.Enabled = true;
                    break;
                case "SLL":
                    txtDbgImed.Enabled = true;
                    cmbDbgRS.Enabled = false;
                    cmbDbgRT.Enabled = true;
                    cmbDbgRD.Enabled = true;
                    break;
                case "SRL":
                    txtDbgImed.Enabled = true;
                    cmbDbgRS.Enabled = false;
                    cmbDbgRT.Enabled = true;
                    cmbDbgRD.Enabled = true;
                    break;
                case "SRA":
                    txtDbgImed.Enabled = true;
                    cmbDbgRS.Enabled = false;
                    cmbDbgRT.Enabled = true;
                    cmbDbgRD.Enabled = true;
                    break;
                case "OR":
                    txtDbgImed.Enabled = false;
                    cmbDbgRS.Enabled = true;
                    cmbDbgRT.Enabled = true;
                    cmbDbgRD.Enabled = true;
                    break;
                case "ORI":
                    txtDbgImed.Enabled = true;
                    cmbDbgRS.Enabled = true;
                    cmbDbgRT.Enabled = true;
                    cmbDbgRD.Enabled = false;
                    break;
                case "LUI":
                    txtDbgImed.Enabled = true;
                    cmbDbgRS.Enabled = true;
                    cmbDbgRT.Enabled = true;
                    cmbDbgRD.Enabled = false;
                    break;
                case "AND":
                    txtDbgImed.Enabled = false;
                    cmbDbgRS.Enabled = true;
                    cmbDbgRT.Enabled = true;
                    cmbDbgRD.Enabled = true;
                    break;
                case "ANDI":
                    txtDbgImed.Enabled = true;
                    cmbDbgRS.Enabled = true;
                    cmbDbgRT.Enabled = true;
                    cmbDbgRD.Enabled = false;
                    break;
                case "POLL":
                    txtDbgImed.Enabled = false;
                    cmbDbgRS.Enabled = true;
                    cmbDbgRT.Enabled = false;
                    cmbDbgRD.Enabled = false;
                    break;
                default:
                    txtDbgImed.Enabled = false;
                    cmbDbgRS.Enabled = false;
                    cmbDbgRT.Enabled = false;
                    cmbDbgRD.Enabled = false;
                    break;
            }
        }

        /// <summary>
        /// Packs an immediate-format word: opcode in bits 26 to 31, rs at 21, rt at 16, and immed
        /// added into the low bits. An operation not in the switch leaves opcode 0. Example: ADDI
        /// with rt 8, rs 9 and immed 0x10 gives 0x20000000 + 0x01200000 + 0x00080000 + 0x10 =
        /// 0x21280010.
        /// </summary>
        UInt32 generateImmedInstruction(string operation, int rt, int rs, int immed)
        {
            UInt32 instruction = 0;

            switch (operation)
            {
                case "ADDI":
                    instruction += 8; //opcode for ADDI
                    break;
                case "ADDIU":
                    instruction += 9; //opcode for ADDIU
                    break;
                case "ORI":
                    instruction += 13; //opcode for ORI
                    break;
                case "LUI":
                    instruction += 15; //opcode for LUI
                    break;
                case "ANDI":
                    instruction += 12; //opcode for ANDI
                    break;
            }

            instruction = instruction << 26;

            int newrs = rs << 21;
            int newrt = rt << 16;
            // The fields are added, not masked, so each stays in its own bits only while rs and rt
            // are below 32 and immed lies in 0 to 0xFFFF. cmdReadMemData narrows its values to fit
            // these ranges.
            instruction += (UInt32)(newrs + newrt + immed);

            return instruction;
        }

        private void cmdClearLog_Click(object sender, System.EventArgs e)
        {
            txtSysLog.Text = "";
        }

        /// <summary>
        /// Once the log passes 1000 lines, it keeps the lines from index 500 on, copied from the
        /// last line backwards into a 1000-slot array. For 1001 lines that is 501 lines, newest
        /// first, and the remaining slots are null.
        /// </summary>
        private void txtSysLog_TextChanged_1(object sender, System.EventArgs e)
        {
            if (txtSysLog.Lines.Length > 1000)
            {
                int counter = 0;
                string[] newLog = new string[1000];

                for (int i = txtSysLog.Lines.Length - 1; i >= 500; i--)
                {
                    newLog[counter] = txtSysLog.Lines[i];
                    counter++;
                }
                txtSysLog.Lines = newLog;
                GC.Collect();
            }
        }

        /// <summary>
        /// Sends a packet sequence built around one immediate instruction. The sequence is a Set
        /// Pointer packet, a LUI word, the word from generateImmedInstruction, and the twelve words
        /// of generateSendBackInsts for rt. A register jump, a zero word and a Start Program packet
        /// close it. sendCommands makes the port check and clears the log first.
        /// </summary>
        void testImmedInstruction(string command, int rt, int rs, int immed)
        {
            ArrayList tempCmdList = new ArrayList();
            byte[] tempCmd = new byte[5];
            byte[] tempData;
            UInt32 tempInt = 0;

            tempInt += 0x400000; //LUI Top half 0000 0000 0100 0000 0000 0000 0000 0000 = 0x400000

            tempData = System.BitConverter.GetBytes(tempInt); //LUI Top Half 8004 0000
            tempCmd[0] = 1;
            // Here slot 1 takes the word's top byte, the reverse of loadFileIntoMemory and
            // btnSendData_Click, so 0x00400000 goes out as 01 00 40 00 00. The builders below fill
            // every packet the same way.
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];

            tempCmdList.Add(tempCmd);
            tempInt = 0;
            // 0x3C040000 is opcode 15, the LUI code in generateImmedInstruction, with rt 4 and a
            // zero immediate. It goes out as 00 3C 04 00 00.
            tempInt += 0x3C040000; //LUI Opcode + R4

            tempData = System.BitConverter.GetBytes(tempInt); //LUI CMD {Bottom} 3C04 0000
            tempCmd = new byte[5];
            tempCmd[0] = 0;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            tempInt = 0;
            tempInt += generateImmedInstruction(command, rt, rs, immed);

            tempData = System.BitConverter.GetBytes(tempInt); //Adding {Bottom} 2008 FFFF
            tempCmd = new byte[5];
            tempCmd[0] = 0;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            ArrayList sendBacker;
            // The bytes stored come from rt, the register the tested instruction writes, so they
            // show that instruction's result.
            sendBacker = generateSendBackInsts(rt);

            for (int i = 0; i < sendBacker.Count; i++)
            {
                tempCmdList.Add(sendBacker[i]);
            }

            // 0x00000008 has opcode 0, every register field zero, and funct 8, the MIPS
            // jump-register code, so it jumps through $zero. The all-zero word after it is the
            // MIPS no-op encoding.
            tempInt = 0x08;
            tempData = System.BitConverter.GetBytes(tempInt); //r0, 0
            tempCmd = new byte[5];
            tempCmd[0] = 0;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            tempInt = 0x00000000;
            tempData = System.BitConverter.GetBytes(tempInt); //r0, 0
            tempCmd = new byte[5];
            tempCmd[0] = 0;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            // Command 2 is Start Program, the same code that ends a loaded file.
            tempInt = 0x00000000;
            tempData = System.BitConverter.GetBytes(tempInt); //r0, 0
            tempCmd = new byte[5];
            tempCmd[0] = 2;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            sendCommands(tempCmdList);
        }

        /// <summary>
        /// Packs opcode 43, the MIPS word store, with base register 1, the argument as rt, and
        /// offset 4. Register 8 gives 0xAC000000 + 0x00200000 + 0x00080000 + 4 = 0xAC280004.
        /// </summary>
        UInt32 generatePollInstruction(int register)
        {
            UInt32 temp = 43; //LW opcode
            temp = temp << 26;

            UInt32 tmp1 = 1;
            tmp1 = tmp1 << 21; //0 0100 0000 0000 0000 0000 0000 0000

            UInt32 tmp2 = (UInt32)register;
            tmp2 = tmp2 << 16; //0000 0000 0001 0000 0000 0000 0000 0000

            UInt32 tmp3 = 4;
            temp = temp + tmp1 + tmp2 + tmp3;
            return temp;
        }

        /// <summary>
        /// Returns twelve type 0 packets, three per round for four rounds, each word top byte
        /// first. Each round copies reg into register 26 ($k0 in the lists) and shifts that copy
        /// right so that one byte of reg sits lowest. It then stores that low byte at offset 4 from
        /// register 2. For reg 8, the first round's words are 0x211A0000, 0x001AD602 and
        /// 0xA05A0004.
        /// </summary>
        ArrayList generateSendBackInsts(int reg)
        {
            int shiftAmount = 24;
            int round = 0;
            byte[] command = new byte[5];
            byte[] tempBytes;
            ArrayList tempCmdList = new ArrayList();
            for (round = 0; round < 4; round++)
            {
                // Opcode 8 with rs = reg, rt = 26 and a zero immediate adds nothing, so it only
                // copies reg. The copy is made again each round because the shift that follows
                // overwrites register 26.
                UInt32 tempInt = 0x08 << 26;
                int tempInt2 = reg << 21;
                int temp = 26 * 65536;

                tempInt += (UInt32)(tempInt2 + temp);

                tempBytes = System.BitConverter.GetBytes(tempInt);
                command = new byte[5];
                command[0] = 0;
                command[1] = tempBytes[3];
                command[2] = tempBytes[2];
                command[3] = tempBytes[1];
                command[4] = tempBytes[0];
                tempCmdList.Add(command);

                // Funct 2 (SRL in generateShiftInstruction). 0xD000 is 26 << 11 (rd = 26), 26 *
                // 65536 is rt = 26, and shiftAmount << 6 fills the shift field. First round:
                // 0x001A0000 + 0xD000 + 0x600 + 0x02 = 0x001AD602.
                tempInt = 0x00;
                tempInt += 0xD000;
                tempInt += 26 * 65536;
                tempInt += (UInt32)(shiftAmount << 6);
                tempInt += 0x02;

                // shiftAmount runs 24, 16, 8, 0 over the four rounds, so the shifted copies go
                // from the most significant byte of reg down to the least. Changing the start or
                // step changes which bytes come out and their order.
                shiftAmount -= 8;

                tempBytes = System.BitConverter.GetBytes(tempInt);
                command = new byte[5];
                command[0] = 0;
                command[1] = tempBytes[3];
                command[2] = tempBytes[2];
                command[3] = tempBytes[1];
                command[4] = tempBytes[0];
                tempCmdList.Add(command);


                // Opcode 0x28 is the MIPS byte store, here with base register 2, source register
                // 26 and offset 4. Every round uses the same address, so the four byte writes land
                // there one after another.
                tempInt = 0x28u << 26;
                tempInt += 0x02 << 21;
                tempInt += 26 * 65536;
                tempInt += 0x04;

                tempBytes = System.BitConverter.GetBytes(tempInt);
                command = new byte[5];
                command[0] = 0;
                command[1] = tempBytes[3];
                command[2] = tempBytes[2];
                command[3] = tempBytes[1];
                command[4] = tempBytes[0];
                tempCmdList.Add(command);
            }
            return tempCmdList;
        }
        /// <summary>
        /// Sends the same pointer, LUI, jump, no-op and start packets as testImmedInstruction, but
        /// with no tested instruction between them. The bytes stored are the ones reg already
        /// holds.
        /// </summary>
        void pollRegister(int reg)
        {
            ArrayList tempCmdList = new ArrayList();
            byte[] tempCmd = new byte[5];
            byte[] tempData;
            UInt32 tempInt = 0;

            tempInt += 0x400000; //LUI Top half 0000 0000 0100 0000 0000 0000 0000 0000 = 0x400000

            tempData = System.BitConverter.GetBytes(tempInt); //LUI Top Half 8004 0000
            tempCmd[0] = 1;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];

            tempCmdList.Add(tempCmd);
            tempInt = 0x3C040000;

            tempData = System.BitConverter.GetBytes(tempInt); //LUI CMD {Bottom} 3C04 0000
            tempCmd = new byte[5];
            tempCmd[0] = 0;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);


            ArrayList sendBacker;
            sendBacker = generateSendBackInsts(reg); //ASCII 4D (4x8 chars sent, Serial Port value in $r3, $r3 loaded by commands

            for (int i = 0; i < sendBacker.Count; i++)
            {
                tempCmdList.Add(sendBacker[i]);
            }

            tempInt = 0x08;
            tempData = System.BitConverter.GetBytes(tempInt); //r0, 0
            tempCmd = new byte[5];
            tempCmd[0] = 0;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            tempInt = 0x00000000;
            tempData = System.BitConverter.GetBytes(tempInt); //r0, 0
            tempCmd = new byte[5];
            tempCmd[0] = 0;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            tempInt = 0x00000000;
            tempData = System.BitConverter.GetBytes(tempInt); //r0, 0
            tempCmd = new byte[5];
            tempCmd[0] = 2;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            sendCommands(tempCmdList);
        }

        /// <summary>
        /// Works like testImmedInstruction, except that the middle word comes from
        /// generateRtypeInstruction and the bytes stored are those of rd, its destination.
        /// </summary>
        void testRtypeInstruction(string command, int rd, int rt, int rs)
        {
            ArrayList tempCmdList = new ArrayList();
            byte[] tempCmd = new byte[5];
            byte[] tempData;
            UInt32 tempInt = 0;

            tempInt += 0x400000; //LUI Top half 0000 0000 0100 0000 0000 0000 0000 0000 = 0x400000

            tempData = System.BitConverter.GetBytes(tempInt); //LUI Top Half 8004 0000
            tempCmd[0] = 1;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];

            tempCmdList.Add(tempCmd);
            tempInt = 0x3C040000;

            tempData = System.BitConverter.GetBytes(tempInt); //LUI CMD {Bottom} 3C04 0000
            tempCmd = new byte[5];
            tempCmd[0] = 0;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            tempInt = generateRtypeInstruction(command, rd, rt, rs);

            tempData = System.BitConverter.GetBytes(tempInt);
            tempCmd = new byte[5];
            tempCmd[0] = 0;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            ArrayList sendBacker;
            sendBacker = generateSendBackInsts(rd); //ASCII 4D (4x8 chars sent, Serial Port value in $r3, $r3 loaded by commands

            for (int i = 0; i < sendBacker.Count; i++)
            {
                tempCmdList.Add(sendBacker[i]);
            }

            tempInt = 0x08;
            tempData = System.BitConverter.GetBytes(tempInt); //r0, 0
            tempCmd = new byte[5];
            tempCmd[0] = 0;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            tempInt = 0x00000000;
            tempData = System.BitConverter.GetBytes(tempInt); //r0, 0
            tempCmd = new byte[5];
            tempCmd[0] = 0;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            tempInt = 0x00000000;
            tempData = System.BitConverter.GetBytes(tempInt); //r0, 0
            tempCmd = new byte[5];
            tempCmd[0] = 2;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            sendCommands(tempCmdList);
        }

        /// <summary>
        /// Builds a three-register word with opcode 0: rs at bit 21, rt at 16, rd at 11, and the
        /// operation's funct in the low bits. An operation not listed gets funct 0. ADD with rd 8,
        /// rt 9 and rs 10 gives 0x01400000 + 0x00090000 + 0x4000 + 0x20 = 0x01494020.
        /// </summary>
        UInt32 generateRtypeInstruction(string command, int rd, int rt, int rs)
        {
            UInt32 instruction = 0;
            UInt32 funct = 0;
            switch(command)
            {
                case "ADD":
                    funct = 32;
                    break;
                case "ADDU":
                    funct = 33;
                    break;
                case "SUB":
                    funct = 34;
                    break;
                case "SUBU":
                    funct = 35;
                    break;
                case "SLT":
                    funct = 42;
                    break;
                case "MUL":
                    funct = 2;
                    break;
                case "DIV":
                    funct = 26;
                    break;
                case "OR":
                    funct = 37;
                    break;
                case "AND":
                    funct = 36;
                    break;
            }
            instruction += (UInt32)(rd << 11);
            instruction += (UInt32)(rs << 21);
            instruction += (UInt32)(rt << 16);
            instruction += funct;
            return instruction;
        }


        /// <summary>
        /// Works like testRtypeInstruction, with the middle word from generateShiftInstruction. The
        /// stored bytes are those of rd, and the shift amount comes from the immediate box read as
        /// hex.
        /// </summary>
        void testShiftInstruction(string command, int rd, int rt, int shamt)
        {
            ArrayList tempCmdList = new ArrayList();
            byte[] tempCmd = new byte[5];
            byte[] tempData;
            UInt32 tempInt = 0;

            tempInt += 0x400000; //LUI Top half 0000 0000 0100 0000 0000 0000 0000 0000 = 0x400000

            tempData = System.BitConverter.GetBytes(tempInt); //LUI Top Half 8004 0000
            tempCmd[0] = 1;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];

            tempCmdList.Add(tempCmd);
            tempInt = 0x3C040000;

            tempData = System.BitConverter.GetBytes(tempInt); //LUI CMD {Bottom} 3C04 0000
            tempCmd = new byte[5];
            tempCmd[0] = 0;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            tempInt = generateShiftInstruction(command, rd, rt, shamt);

            tempData = System.BitConverter.GetBytes(tempInt);
            tempCmd = new byte[5];
            tempCmd[0] = 0;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            ArrayList sendBacker;
            sendBacker = generateSendBackInsts(rd); //ASCII 4D (4x8 chars sent, Serial Port value in $r3, $r3 loaded by commands

            for (int i = 0; i < sendBacker.Count; i++)
            {
                tempCmdList.Add(sendBacker[i]);
            }

            tempInt = 0x08;
            tempData = System.BitConverter.GetBytes(tempInt); //r0, 0
            tempCmd = new byte[5];
            tempCmd[0] = 0;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            tempInt = 0x00000000;
            tempData = System.BitConverter.GetBytes(tempInt); //r0, 0
            tempCmd = new byte[5];
            tempCmd[0] = 0;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            tempInt = 0x00000000;
            tempData = System.BitConverter.GetBytes(tempInt); //r0, 0
            tempCmd = new byte[5];
            tempCmd[0] = 2;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            sendCommands(tempCmdList);
        }

        /// <summary>
        /// Builds a shift word with opcode 0 and rs 0: rt at bit 16, rd at 11, shamt at 6, and
        /// funct 0, 2 or 3 for SLL, SRL or SRA. SRL with rd 8, rt 9 and shamt 4 gives 0x00090000 +
        /// 0x4000 + 0x100 + 2 = 0x00094102. The amount is added unmasked, so it stays within its
        /// field only from 0 to 31.
        /// </summary>
        UInt32 generateShiftInstruction(string command, int rd, int rt, int shamt)
        {
            UInt32 instruction = 0;
            UInt32 funct = 0;
            switch (command)
            {
                case "SLL":
                    funct = 0;
                    break;
                case "SRL":
                    funct = 2;
                    break;
                case "SRA":
                    funct = 3;
                    break;
            }
            instruction += (UInt32)(rd << 11);
            instruction += (UInt32)(rt << 16);
            instruction += (UInt32)(shamt << 6);
            instruction += funct;
            return instruction;
        }

        /// <summary>
        /// Dispatches the selected debug operation, using each list's index as the register number.
        /// Index 1 ($at) in any of the three lists stops the test, even in a list the operation
        /// leaves disabled. A bad hex immediate throws in int.Parse and is logged instead of sent.
        /// </summary>
        private void cmdTest_Click(object sender, System.EventArgs e)
        {
            if ((cmbDbgRT.SelectedIndex == 1) || (cmbDbgRS.SelectedIndex == 1) || (cmbDbgRD.SelectedIndex == 1))
            {
                lblStatus.Text = "Cannot use $at for debug tests";
            }
            else
            {   
                try
                {
                    switch (cmbDbgCommand.Text)
                    {
                        case "ADDIU":
                        case "ANDI":
                        case "ORI":
                        case "LUI":
                        case "ADDI":
                            testImmedInstruction(cmbDbgCommand.Text, cmbDbgRT.SelectedIndex, cmbDbgRS.SelectedIndex, int.Parse(txtDbgImed.Text, System.Globalization.NumberStyles.HexNumber));
                            break;
                        case "ADDU":
                        case "SUB":
                        case "SUBU":
                        case "SLT":
                        case "MUL":
                        case "DIV":
                        case "OR":
                        case "AND":
                        case "ADD":
                            testRtypeInstruction(cmbDbgCommand.Text, cmbDbgRD.SelectedIndex, cmbDbgRT.SelectedIndex, cmbDbgRS.SelectedIndex);
                            break;
                        case "POLL":
                            // POLL reads only the RS list, the one input its selection leaves
                            // enabled.
                            pollRegister(cmbDbgRS.SelectedIndex);
                            break;
                        case "SRL":
                        case "SRA":
                        case "SLL":
                            testShiftInstruction(cmbDbgCommand.Text, cmbDbgRD.SelectedIndex, cmbDbgRT.SelectedIndex, int.Parse(txtDbgImed.Text, System.Globalization.NumberStyles.HexNumber));
                            break;
                        default:
                            // LW, SW and any operation without a builder end here with a status
                            // message and nothing sent.
                            lblStatus.Text = "This debug function has not been implemented yet";

                            break;
                    }
                }
                catch (Exception exp)
                {
                    txtSysLog.Text = txtSysLog.Text + "Could not execute the debug test. Reason given: " + exp.Message + "\r\n";
                }
            }
        }

        private void txtSysLog_TextChanged_2(object sender, System.EventArgs e)
        {

        }

        private void cmdClrRcv_Click(object sender, System.EventArgs e)
        {
            txtRecvBox.Text = "";
        }

        /// <summary>
        /// Writes one value to memory with two packets: Set Pointer (1) with the address, then
        /// Store Word (0) or Store Byte (3) with the value. Both packets put the lowest byte in
        /// slot 1 and are logged top byte first. With the default fields it sends 01 00 00 00 80
        /// and then 00 00 00 00 00. If the value field fails to parse, the pointer packet has
        /// already gone and only the error is logged.
        /// </summary>
        private void cmdDataSend_Click(object sender, System.EventArgs e)
        {
            if (comConnect.Text == "Disconnect")
            {
                try
                {
                    int locVal = int.Parse(txtMemLoc.Text, System.Globalization.NumberStyles.HexNumber);

                    byte[] memLoc = System.BitConverter.GetBytes(locVal);

                    byte[] memLocBytes = new byte[5];
                    memLocBytes[0] = 1;
                    memLocBytes[4] = memLoc[3];
                    memLocBytes[3] = memLoc[2];
                    memLocBytes[2] = memLoc[1];
                    memLocBytes[1] = memLoc[0];

                    comCtl.Output = memLocBytes;
                    // Waiting for the output buffer to drain makes sure the pointer packet is
                    // fully out before the value packet is queued.
                    while (comCtl.OutBufferCount > 0)
                    {

                    }

                    txtSysLog.Text = txtSysLog.Text + "Sending: " + memLocBytes[0].ToString("X2") + " "
                        + memLocBytes[4].ToString("X2") + " "
                        + memLocBytes[3].ToString("X2") + " "
                        + memLocBytes[2].ToString("X2") + " "
                        + memLocBytes[1].ToString("X2") + " \r\n";




                    int dataVal = int.Parse(txtDataVal.Text, System.Globalization.NumberStyles.HexNumber);

                    memLoc = System.BitConverter.GetBytes(dataVal);

                    memLocBytes = new byte[5];
                    memLocBytes[0] = (cmbDataType.SelectedIndex == 0) ? (byte)0 : (byte)3;
                    memLocBytes[4] = memLoc[3];
                    memLocBytes[3] = memLoc[2];
                    memLocBytes[2] = memLoc[1];
                    memLocBytes[1] = memLoc[0];

                    comCtl.Output = memLocBytes;
                    while (comCtl.OutBufferCount > 0)
                    {

                    }

                    txtSysLog.Text = txtSysLog.Text + "Sending: " + memLocBytes[0].ToString("X2") + " "
                        + memLocBytes[4].ToString("X2") + " "
                        + memLocBytes[3].ToString("X2") + " "
                        + memLocBytes[2].ToString("X2") + " "
                        + memLocBytes[1].ToString("X2") + " \r\n";
                }
                catch (Exception exp)
                {
                    txtSysLog.Text = txtSysLog.Text + "Message invalid. Reason given: " + exp.Message + "\r\n";
                }

                if (txtSysLog.Text.Length > 0)
                {
                    txtSysLog.Select(txtSysLog.Text.Length - 1, 1);
                    txtSysLog.ScrollToCaret();
                }
            }
            else
            {
                lblStatus.Text = "Serial port not open.";
            }
        }

        /// <summary>
        /// Sends a debug sequence that loads the address from the memory field into register 8. It
        /// then loads from that address into register 9, with opcode 35 for Word or 36 for Byte,
        /// and stores register 9's bytes through generateSendBackInsts. It ends with the same jump,
        /// no-op and start packets as testImmedInstruction. The port check happens in sendCommands,
        /// which also clears the log.
        /// </summary>
        private void cmdReadMemData_Click(object sender, System.EventArgs e)
        {
            ArrayList tempCmdList = new ArrayList();
            byte[] tempCmd = new byte[5];
            byte[] tempData;
            UInt32 tempInt = 0;

            tempInt += 0x400000; //LUI Top half 0000 0000 0100 0000 0000 0000 0000 0000 = 0x400000

            tempData = System.BitConverter.GetBytes(tempInt); //LUI Top Half 8004 0000
            tempCmd[0] = 1;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];

            tempCmdList.Add(tempCmd);
            tempInt = 0x3C040000;

            tempData = System.BitConverter.GetBytes(tempInt); //LUI CMD {Bottom} 3C04 0000
            tempCmd = new byte[5];
            tempCmd[0] = 0;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            int address = int.Parse(txtMemLoc.Text, System.Globalization.NumberStyles.HexNumber);
            // The unsigned shift takes the top half without sign extension. 80000000 parses to a
            // negative int, and (UInt32) >> 16 yields 0x8000, where a signed shift would give
            // 0xFFFF8000 and spill into the rs and rt fields.
            int imd = (int)((UInt32)address >> 16);
            // generateImmedInstruction also packs rs 8 here, giving 0x3D088000 for address
            // 80000000.
            tempInt = generateImmedInstruction("LUI", 8, 8, imd);

            tempData = System.BitConverter.GetBytes(tempInt);
            tempCmd = new byte[5];
            tempCmd[0] = 0;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            // The ushort cast keeps only the low 16 bits, so the ORI immediate stays below the
            // register fields. For 80000000 it is 0 and the word is 0x35080000.
            tempInt = generateImmedInstruction("ORI", 8, 8, (ushort)address);
            
            tempData = System.BitConverter.GetBytes(tempInt);
            tempCmd = new byte[5];
            tempCmd[0] = 0;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            // Opcodes 35 and 36 are the MIPS word load and unsigned byte load, chosen by the data
            // type list.
            tempInt = (cmbDataType.SelectedIndex == 0) ? (UInt32)35 : (UInt32)36; //LW instruction
            tempInt = tempInt << 26;
            // 16777216 is 1 << 24, which equals 8 << 21, so rs is register 8. 589824 is 9 << 16,
            // so rt is register 9, and the offset is 0. For Word the whole word is 0x8D090000.
            tempInt += 16777216; //From 9th register (address location)
            tempInt += 589824; //To 9th register (data being read)

            tempData = System.BitConverter.GetBytes(tempInt);
            tempCmd = new byte[5];
            tempCmd[0] = 0;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);



            ArrayList sendBacker;
            // Register 9 holds the value just loaded, so its four bytes are the ones stored back.
            sendBacker = generateSendBackInsts(9);

            for (int i = 0; i < sendBacker.Count; i++)
            {
                tempCmdList.Add(sendBacker[i]);
            }

            tempInt = 0x08;
            tempData = System.BitConverter.GetBytes(tempInt); //r0, 0
            tempCmd = new byte[5];
            tempCmd[0] = 0;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            tempInt = 0x00000000;
            tempData = System.BitConverter.GetBytes(tempInt); //r0, 0
            tempCmd = new byte[5];
            tempCmd[0] = 0;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            tempInt = 0x00000000;
            tempData = System.BitConverter.GetBytes(tempInt); //r0, 0
            tempCmd = new byte[5];
            tempCmd[0] = 2;
            tempCmd[1] = tempData[3];
            tempCmd[2] = tempData[2];
            tempCmd[3] = tempData[1];
            tempCmd[4] = tempData[0];
            tempCmdList.Add(tempCmd);

            sendCommands(tempCmdList);

        }
    }
}
