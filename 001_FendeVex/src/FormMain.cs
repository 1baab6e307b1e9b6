/*
 * Runs the demo's main window. On load it opens a send/receive log file, starts the message DLL,
 * then starts the HSMS driver, port and device, and creates the polling thread. Only if all of
 * that succeeds does it start a 100 ms timer that watches whether the connection is selected. Any
 * code can log through the static OutLog, which sends custom window message 3001 to this form's
 * handle so that WndProc shows the text on screen and writes it to the file with a timestamp. The
 * static fields fm, fm_h and comm_side let static code reach the form, its handle and the
 * equipment/host choice. Each message button forwards to the send_req of its message class, and
 * closing shuts down the timer, the polling thread, the file and the driver in that order.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.Windows.Forms;

namespace FendeVex
{
    public partial class formMain : Form
    {
        /// <summary>
        /// These are the two values stored in comm_side, and EQ_MODE is also the mode that
        /// formMain_Load checks in the menu at startup.
        /// </summary>
        public const int EQ_MODE = 0;                   //装置モード
        public const int HOST_MODE = 1;                 //ホストモード
        private const int STATE_READY = 0;

        /// <summary>
        /// Once LogList holds more than this many entries, display_log drops the oldest LOG_MARGINE
        /// of them and redraws the text box.
        /// </summary>
        private const int MAX_LOG_LINE = 3000; //max show log line
        private const int LOG_MARGINE = 500;   //clear line at once (max-margine)
        /// <summary>
        /// Set in formMain_Load before setup_dshdr2 runs, because OutLog sends every log line to
        /// this handle, so logging depends on the form having loaded.
        /// </summary>
        static private IntPtr fm_h = IntPtr.Zero;       //自ﾝｸﾞﾗｽのﾊﾝﾄﾞﾙ
        /// <summary>
        /// Static so that static message code can read it through get_side, and only the two mode
        /// menu handlers change it; it starts at EQ_MODE.
        /// </summary>
        public static int      comm_side = 0;           //装置、ﾎｽﾄﾓｰﾄﾞ
        private poll_thread    p_thread;                //通信ﾎﾟｰﾘﾝｸﾞ用のｽﾚｯﾄﾞ
        public static formMain fm;

        /// <summary>
        /// Holds one entry per logged string, in step with txtLog's text, so that display_log can
        /// rebuild the text box from the newest entries after a trim.
        /// </summary>
        public static ListBox LogList = new ListBox();  //ﾛｸﾞ表示ﾘｽﾄ
        static int log_count; //once clear せずに表示してるLINE数

        /// <summary>
        /// Last D_CheckReady result seen by timer1_Tick. It starts at 1 rather than 0 so that the
        /// first ready result of 0 counts as a change and is reported as selected.
        /// </summary>
        private int HSMS_STATE = 1;                     //ﾃﾞｨｾﾚｰﾄ条件成立でselect REQ送信用

        /// <summary>
        /// Opened in formMain_Load, written by WndProc for every log message and closed in
        /// formMain_FormClosed.
        /// </summary>
        private System.IO.StreamWriter strm;        //log snd/rcv log file

        private string comm_def = "comm.def";
        private int DVNO = 1;
        private int PTNO = 1;
        private string log_file = "cs_demo.log";    //log file name

        public formMain()
        {
            InitializeComponent();
        }

        //初期化
        private void formMain_Load(object sender, EventArgs e)
        {
            int err;

            //画面ｻｲｽﾞ設定
            this.Top = 0;
            this.Left = 0;

            //EQ-mode
            menuEQ.Checked = true;
            menuHost.Checked = false;

            
            err = 0;
            // fm and fm_h must be set before setup_dshdr2 below, since its OutLog calls send to
            // this handle.
            fm = this;                                  //自ﾝｸﾞﾗｽｵﾌﾞｼﾞｪｸﾄ
            fm_h = this.Handle;                         //自ﾝｸﾞﾗｽのﾊﾝﾄﾞﾙ

            // The file is opened before anything logs, because WndProc writes every OutLog message
            // to it; the path is relative to the working directory and an existing file is
            // overwritten.
            strm = new System.IO.StreamWriter(log_file);

            // If either the DLL or the driver fails to start, only a message box appears, the
            // timer stays off and the status menu keeps its designer text.
            err = API.DSH_StartGemMsgPro(1);		
            if (err != 0)
            {
                MessageBox.Show(" FendeVex DLLの起動に失敗しました。");
            }
            else
            {
                err = setup_dshdr2();

                if (err != 0)
                {
                    MessageBox.Show(" DSHDR2 HSMS通信ドライバーの起動に失敗しました。");
                }
                else
                {
                    menuHSMSState.ForeColor = Color.Black;
                    menuHSMSState.Text = "● (not selected)";
                    // Status polling starts only after setup succeeded, because each tick queries
                    // the device that setup_dshdr2 started.
                    this.timer1.Interval = 100;   // 0.1[s]
                    this.timer1.Enabled = true;
                }
            }
        }

        //後始末
        private void formMain_FormClosed(object sender, FormClosedEventArgs e)
        {
            // Stopping the timer first keeps a tick from querying the driver after D_StopDriver
            // below has run.
            timer1.Enabled = false;    //kill timer event

            // p_thread stays null when startup failed before setup_dshdr2 created it.
            if (p_thread != null) p_thread.stop_poll();  //poll-thread終了  
         
            strm.Close();

            HSMS.D_StopDriver();
        }

        // timer event, Disableの判定をする　/*緑*　黒●変化する 
        private void timer1_Tick(object sender, EventArgs e)
        {
            // Polls the driver for device comm_lib.dvno on every tick, and only a change of state
            // updates the status menu and writes a log line. Example: with state 1, a ret of 0
            // reports selected and stores 0; a later nonzero ret reports deselected and stores
            // that value, so the next 0 reports selected again.
            int ret = HSMS.D_CheckReady(comm_lib.dvno);

            if (ret == 0 && HSMS_STATE != ret)
            {
                HSMS_STATE = ret;

                menuHSMSState.ForeColor = Color.Green;
                menuHSMSState.Text = "● (selected)";
                OutLog("!! ○ HSMS selected" );
                
            }
            else if (HSMS_STATE == 0 && ret != 0)
            {
                HSMS_STATE = ret;

                menuHSMSState.ForeColor = Color.Black;
                menuHSMSState.Text = "● (not selected)";
                OutLog("!! ● HSMS deselected");

            }
        }

        //装置モード
        private void menuEQ_Click(object sender, EventArgs e)
        {
            menuEQ.Checked = true;
            menuHost.Checked = false;
            comm_side = EQ_MODE;
        }

        //ﾎｽﾄﾓｰﾄﾞ
        private void menuHost_Click(object sender, EventArgs e)
        {
            menuEQ.Checked = false;
            menuHost.Checked = true;
            comm_side = HOST_MODE;
        }

        //static メソッドでフォームのメンバを操作する用
        public static int get_side()
        {
            return comm_side;
        }

        /// <summary>
        /// Starts the driver with the settings file comm_def, then port PTNO, then device DVNO,
        /// strictly in that order. A failure at any step logs the driver's return code and returns
        /// -1, and a failure at the port or device step stops the driver again first. Returns 0
        /// once the polling thread for DVNO has been created.
        /// </summary>
        private int setup_dshdr2()
        {

            //通信ﾗｲﾌﾞﾗﾘであるDSHDR2のDLL読込み、初期化
            comm_lib.dvno = DVNO;
            // comm_lib.dvno is assigned just above, before anything starts, so that timer1_Tick
            // polls the same device number that D_StartDevice starts.
            int ret = HSMS.D_StartDriver(comm_def);    //初期化　通信ﾄ゛ﾗｲﾊﾞのﾒﾓﾘ獲得
            if (ret != 0)
            {
                OutLog(" dshdr2 D_StartDriver() error, " + ret);
                return -1;
            }

            ret = HSMS.D_StartPort(PTNO);
            if (ret != 0)
            {
                OutLog(" dshdr2 D_StartPort() error, " + ret);
                HSMS.D_StopDriver();  //通信ﾄﾞﾗｲﾊﾞ
                return -1;
            }

            ret = HSMS.D_StartDevice(DVNO);
            if (ret != 0)
            {
                OutLog(" dshdr2 D_StartDevice() error, " + ret);
                HSMS.D_StopDriver();  //通信ﾄﾞﾗｲﾊﾞ
                return -1;
            }

            //別ｽﾚｯﾄﾞ起動
            p_thread = new poll_thread(DVNO);

            OutLog(" setup_dshdr2() completed");
            //ｽﾃｰﾀｽ、ﾛｸﾞ表示
            return 0;
        }

        public static void OutLog(string str)
        {
            // Copies the text plus a newline into an unmanaged ANSI buffer and passes its address
            // as the wParam of window message 3001. SendMessage returns only after the window
            // procedure has handled the message, so the buffer can be freed straight afterwards.
            IntPtr lpParam = Marshal.StringToCoTaskMemAnsi(str + "\n");
            WinAPI.SendMessage(fm_h, 3001, lpParam, 0);
            Marshal.FreeCoTaskMem(lpParam);
        }

        [System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name = "FullTrust")]
        protected override void WndProc(ref Message m)
        {
            IntPtr ptr;
            string msg;

            switch (m.Msg)
            {
                // Log message sent by OutLog: wParam points to the ANSI text, which is copied into
                // a managed string here, before the sender frees the buffer.
                case 3001: //log 表示
                    ptr = m.WParam;
                    msg = Marshal.PtrToStringAnsi(ptr);

                    if (m.Msg == 3001) { display_log(msg); }

                    //FileにもｾｯﾄなLogerを準備しておく
                    //過去のLOGは見れる感じ、filterなどかけてﾊﾟｿｺﾝで見る用
                    {
                        string datestr;
                        datestr = "";
                        // A message that is only a line break is written without a timestamp, and
                        // any other text is prefixed with the local time to the millisecond.
                        if (msg == "\n" || msg == "\r\n")
                        {
                            //none
                        }
                        else
                        {
                            DateTime dt;
                            dt = DateTime.Now;
                            datestr = dt.ToString("yyyy/MM/dd HH:mm:ss.fff") + " ";
                        }

                        strm.Write(datestr + msg);
                        // Flushing after every message keeps the file on disk current while the
                        // program runs.
                        strm.Flush();
                    }
                    break;
            }

            // Every message, including 3001, still goes on to the base window procedure.
            base.WndProc(ref m);
        }

        //ﾛｸﾞ表示
        void display_log(string str)
        {
            // Each string goes both to the text box and to LogList, so the two hold the same lines
            // until a trim.
            txtLog.AppendText(str);
            log_count++;

            LogList.Items.Add(str);

                       //max=3000
                       //500行消化する。（一気に消えると気づくので、500ずつ再描画）
            if (LogList.Items.Count > MAX_LOG_LINE) 
            {
                // Example: the 3001st entry makes the count 3001, which is above 3000, so the
                // oldest 500 are removed, leaving 2501. The text box is then cleared and refilled
                // from those 2501 entries.
                for (int i = 0; i < LOG_MARGINE; i++) 
                {
                    LogList.Items.RemoveAt(0);
                }

                txtLog.Clear();

                //gamen saishin
                txtLog.Visible = false;

                // The text box stays hidden while it is refilled line by line and is shown again
                // once all entries are back.
                for (int i = 0; i < LogList.Items.Count; i++)
                {
                    txtLog.AppendText(LogList.Items[i].ToString());
                }

                txtLog.Visible = true;
            }

        }


        //ログ消去
        private void menuErase_Click(object sender, EventArgs e)
        {
            // Clears the on-screen log and its backing list, while the log file keeps everything
            // written so far.
            txtLog.Clear();            //ﾛｸﾞ消きす

            LogList.Items.Clear();
        }

        //***********************
        //S1
        //***********************
        private void btnS1F1_Click(object sender, EventArgs e)
        {
            // Each button handler from here on only calls the static send_req of the matching
            // message class; building and sending the message happen there.
            s1f1_class.send_req(); //S1F1送信
        }

        private void btnS1F3_Click(object sender, EventArgs e)
        {
            s1f3_class.send_req(); //S1F3送信
        }

        
        private void btnS1F11_Click(object sender, EventArgs e)
        {
            s1f11_class.send_req(); //S1F11送信
        }

        private void btnS1F13_Click(object sender, EventArgs e)
        {
            s1f13_class.send_req(); //S1F13送信
        }
        private void btnS1F15_Click(object sender, EventArgs e)
        {
            s1f15_class.send_req(); //S1F15送信
        }
        private void btnS1F17_Click(object sender, EventArgs e)
        {
            s1f17_class.send_req(); //S1F17送信
        }

        //***********************
        //S2
        //***********************
        private void btnS2F13_Click(object sender, EventArgs e)
        {
            s2f13_class.send_req();  //S2F13送信
        }
        private void btnS2F15_Click(object sender, EventArgs e)
        {
            s2f15_class.send_req();  //S2F15送信
        }


        private void btnS2F23_Click(object sender, EventArgs e)
        {
            s2f23_class.send_req();   //S2F23送信
        }

        private void btnS2F29_Click(object sender, EventArgs e)
        {
            s2f29_class.send_req();   //S2F29送信
        }
        private void btnS2F31_Click(object sender, EventArgs e)
        {
            s2f31_class.send_req();   //S2F31送信
        }
        private void btnS2F33_Click(object sender, EventArgs e)
        {
            s2f33_class.send_req();   //S2F33送信
        }
        private void btnS2F35_Click(object sender, EventArgs e)
        {
            s2f35_class.send_req();   //S2F35送信
        }
        private void btnS2F37_Click(object sender, EventArgs e)
        {
            s2f37_class.send_req();   //S2F37送信
        }
        private void btnS2F41_Click(object sender, EventArgs e)
        {
            s2f41_class.send_req();   //S2F41送信
        }
        private void btnS2F43_Click(object sender, EventArgs e)
        {
            s2f43_class.send_req();   //S2F43送信
        }
        private void btnS2F45_Click(object sender, EventArgs e)
        {
            s2f45_class.send_req();   //S2F45送信
        }
        private void btnS2F47_Click(object sender, EventArgs e)
        {
            s2f47_class.send_req();   //S2F47送信
        }
        private void btnS2F49_Click(object sender, EventArgs e)
        {
            s2f49_class.send_req();   //S2F49送信
        }

        //***********************
        //S3
        //***********************

        private void btnS3F17_Click(object sender, EventArgs e)
        {
            s3f17_class.send_req();  //S3F17送信
        }
        private void btnS3F23_Click(object sender, EventArgs e)
        {
            s3f23_class.send_req();  //S3F23送信
        }
        private void btnS3F25_Click(object sender, EventArgs e)
        {
            s3f25_class.send_req();  //S3F25送信
        }
        private void btnS3F27_Click(object sender, EventArgs e)
        {
            s3f27_class.send_req();  //S3F27送信
        }

        //***********************
        //S5
        //***********************
        private void btnS5F1_Click(object sender, EventArgs e)
        {
            s5f1_class.send_req();  //S5F1送信
        }
        private void btnS5F3_Click(object sender, EventArgs e)
        {
            s5f3_class.send_req();  //S5F3送信
        }
        private void btnS5F5_Click(object sender, EventArgs e)
        {
            s5f5_class.send_req();  //S5F5送信
        }

        //***********************
        //S6
        //***********************
        private void btnS6F1_Click(object sender, EventArgs e)
        {
            s6f1_class.send_req();  //S6F1送信
        }
        private void btnS6F11_Click(object sender, EventArgs e)
        {
            s6f11_class.send_req();  //S6F11送信
        }

        private void btnS6F15_Click(object sender, EventArgs e)
        {
            s6f15_class.send_req();  //S6F15送信
        }

        private void btnS6F19_Click(object sender, EventArgs e)
        {
            s6f19_class.send_req();  //S6F19送信
        }

        private void btnS6F23_Click(object sender, EventArgs e)
        {
            s6f23_class.send_req();  //S6F23送信
        }

        //***********************
        //S7
        //***********************
        private void btnS7F1_Click(object sender, EventArgs e)
        {
            s7f1_class.send_req();  //S7F1送信
        }
        private void btnS7F3_Click(object sender, EventArgs e)
        {
            s7f3_class.send_req();  //S7F3送信
        }
        private void btnS7F5_Click(object sender, EventArgs e)
        {
            s7f5_class.send_req();  //S7F5送信
        }
        private void btnS7F17_Click(object sender, EventArgs e)
        {
            s7f17_class.send_req();  //S7F17送信
        }
        private void btnS7F19_Click(object sender, EventArgs e)
        {
            s7f19_class.send_req();  //S7F19送信
        }
        private void btnS7F23_Click(object sender, EventArgs e)
        {
            s7f23_class.send_req();  //S7F23送信
        }
        private void btnS7F25_Click(object sender, EventArgs e)
        {
            s7f25_class.send_req();  //S7F25送信
        }
        private void btnS7F27_Click(object sender, EventArgs e)
        {
            s7f27_class.send_req();  //S7F27送信
        }

        private void btnS7F29_Click(object sender, EventArgs e)
        {
            s7f29_class.send_req();  //S7F29送信
        }

        //***********************
        //S10
        //***********************
        private void btnS10F1_Click(object sender, EventArgs e)
        {
            s10f1_class.send_req();   //S10F1送信
        }
        private void btnS10F3_Click(object sender, EventArgs e)
        {
            s10f3_class.send_req();   //S10F3送信
        }
        private void btnS10F5_Click(object sender, EventArgs e)
        {
            s10f5_class.send_req();     //S10F5送信
        }

        //***********************
        //S14
        //***********************
        private void btnS14F9_Click(object sender, EventArgs e)
        {
            s14f9_class.send_req();  //S14F9送信
        }

        private void btnS14F11_Click(object sender, EventArgs e)
        {
            s14f11_class.send_req();  //S14F11送信
        }

        //***********************
        //S15
        //***********************
        private void btnS15F3_Click(object sender, EventArgs e)
        {
            s15f3_class.send_req();  //S15F3送信
        }
        private void btnS15F5_Click(object sender, EventArgs e)
        {
            s15f5_class.send_req();  //S15F5送信
        }
        private void btnS15F7_Click(object sender, EventArgs e)
        {
            s15f7_class.send_req();  //S15F7送信
        }

        private void btnS15F9_Click(object sender, EventArgs e)
        {
            s15f9_class.send_req();  //S15F9送信
        }
        private void btnS15F13_Click(object sender, EventArgs e)
        {
            s15f13_class.send_req();  //S15F13送信
        }
        private void btnS15F17_Click(object sender, EventArgs e)
        {
            s15f17_class.send_req();  //S15F17送信
        }

        //***********************
        //S16
        //***********************
        private void btnS16F5_Click(object sender, EventArgs e)
        {
            // Each btnSxFy button's Click event is wired in InitializeComponent to the handler of
            // the same name, so adding a button needs both a designer entry and a handler here.
            s16f5_class.send_req();  //S16F5送信
        }
        private void btnS16F11_Click(object sender, EventArgs e)
        {
            s16f11_class.send_req();  //S16F11送信
        }
        private void btnS16F15_Click(object sender, EventArgs e)
        {
            s16f15_class.send_req();  //S16F15送信
        }
        private void btnS16F17_Click(object sender, EventArgs e)
        {
            s16f17_class.send_req();  //S16F17送信
        }
        private void btnS16F19_Click(object sender, EventArgs e)
        {
            s16f19_class.send_req();  //S16F19送信
        }
        private void btnS16F21_Click(object sender, EventArgs e)
        {
            s16f21_class.send_req();  //S16F21送信
        }

        private void btnS16F27_Click(object sender, EventArgs e)
        {
            s16f27_class.send_req();  //S16F27送信
        }

    }
}
