using System;
using System.Windows;
using System.Windows.Input;
using System.Runtime.InteropServices;
using System.Windows.Interop;
using Utils;

namespace TaskLauncher
{
    public partial class MainWindow : Window
    {
        private DocInfoNET.IDocInfo diHelper = null;    // Целевое приложение

        public void LoadSettings()
        {
            this.Left = Properties.Settings.Default.WindowLeft;
            this.Top = Properties.Settings.Default.WindowTop;
            this.Width = Properties.Settings.Default.WindowWidth;
            this.Height = Properties.Settings.Default.WindowHeight;
        }
        public void SaveSettings()
        {
            Properties.Settings.Default.WindowLeft = this.Left;
            Properties.Settings.Default.WindowTop = this.Top;
            Properties.Settings.Default.WindowWidth = this.Width;
            Properties.Settings.Default.WindowHeight = this.Height;
            Properties.Settings.Default.Save();
        }

        private enum InteractMsg
        {
            WM_NOTIFY_OWNER_IAMREADY            = 0x0400 + 100,
            WM_NOTIFY_OWNER_IAMCLOSING          = 0x0400 + 101,
            WM_HOW_ARE_YOU                      = 0x0400 + 102,
            WM_RELEASE_ALL                      = 0x0400 + 103,
        }
        private IntPtr thisHWND = IntPtr.Zero;
        private IntPtr ownerHWND = IntPtr.Zero;
        public MainWindow()
        {
            InitializeComponent();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // get handle of our window
            thisHWND = new WindowInteropHelper(this).Handle;
            // setup hook for receiving session messages
            HwndSource source = HwndSource.FromHwnd(thisHWND);
            source.AddHook(new HwndSourceHook(WndProc));

            // Get cmdline
            string[] cmdLineArgs = System.Environment.GetCommandLineArgs();
            // Element 0 is the executable path, so 3 elements means an owner HWND and a mode flag
            // were passed.
            if (cmdLineArgs.Length >= 3)
            {
                // A non-numeric handle leaves the parsed value at zero, so ownerHWND becomes zero.
                int.TryParse(cmdLineArgs[1], out int _ownerHWND);
                ownerHWND = new IntPtr(_ownerHWND);
                if (cmdLineArgs[2] == "1")
                {   // debug mode
                    this.Opacity = 1;
                }
                else
                {
                    Win32.ShowWindow(thisHWND, (int)Win32.WindowShowStyle.SW_HIDE);
                }

                // Notify owner that we are ready
                Win32.SendMessage(ownerHWND, (int)InteractMsg.WM_NOTIFY_OWNER_IAMREADY, IntPtr.Zero, thisHWND);
                PrintInfo($"{DateTime.Now.ToShortTimeString()} Waiting for work\n");
            }
            else
            {
                this.Opacity = 1;
                PrintInfo("Usage: TaskLauncher.exe HWND 0/1\n");
            }

            this.LoadSettings();
        }

        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            switch (msg)
            {
                case (int)Win32.WindowMessage.WM_COPYDATA:    // job received
                    handled = true;
                    Win32.COPYDATASTRUCT cds = (Win32.COPYDATASTRUCT)Marshal.PtrToStructure(lParam, typeof(Win32.COPYDATASTRUCT)); // по сути, это и есть (PCOPYDATASTRUCT)lParam
                    string job = Marshal.PtrToStringUni(cds.lpData);
                    // The string is copied out before returning because lpData is only valid while
                    // this message is being handled. The job itself is queued at ContextIdle so
                    // the owner's SendMessage returns at once instead of blocking for the whole
                    // document query.
                    this.Dispatcher.BeginInvoke(new Action(() => { RunJob(job); }), System.Windows.Threading.DispatcherPriority.ContextIdle, null);
                    break;

                case (int)InteractMsg.WM_HOW_ARE_YOU:
                    handled = true;
                    // Unhandled messages fall through to return zero, so this fixed nonzero value
                    // is what marks a reply to this query.
                    return (IntPtr)2018;

                case (int)InteractMsg.WM_RELEASE_ALL:
                    handled = true;
                    // Posted rather than calling Close here, so closing runs after WndProc returns
                    // and still goes through Window_Closing.
                    Win32.PostMessage(thisHWND, (int)Win32.WindowMessage.WM_CLOSE, IntPtr.Zero, IntPtr.Zero);
                    break;
            }
            return IntPtr.Zero;
        }

        private Const.ERetcode RunJob(string job)
        {
            Const.ERetcode resultRc = Const.ERetcode.rc_PluginTerminatedUnexpectedly;
            string result = "";
            try
            {
                resultRc = CallDocInfo(job, ref result);
            }
            catch
            {
                resultRc = Const.ERetcode.rc_PluginTerminatedUnexpectedly;
            }
            finally
            {
                // An empty result means the query failed or never reached DocInfo, so a reply
                // holding only Retcode is built instead.
                if (string.IsNullOrEmpty(result))
                {   // rc only
                    var ini = new IniFile();
                    ini.SetInt("Result", "Retcode", (int)resultRc);
                    result = ini.ToString();
                }

                // Runs in finally so the owner gets exactly one reply per job, even when the call
                // throws or returns early.
                SendResultToOwner(result, resultRc);
            }

            return resultRc;
        }

        private void SendResultToOwner(string result, Const.ERetcode resultRc)
        {
            IntPtr strPtr = IntPtr.Zero;
            IntPtr cdsPtr = IntPtr.Zero;
            try
            {
                // Encoding.Unicode adds no terminator, so cbData is the exact byte count with no
                // trailing null. For example, "OK" gives 4 bytes.
                byte[] sarr = System.Text.Encoding.Unicode.GetBytes(result);
                strPtr = Marshal.AllocCoTaskMem(sarr.Length);
                Marshal.Copy(sarr, 0, strPtr, sarr.Length);

                // dwData carries the return code so the owner can read the status without parsing
                // the text.
                Win32.COPYDATASTRUCT cds = new Win32.COPYDATASTRUCT
                {
                    dwData = (IntPtr)(int)resultRc,  // my custom data
                    lpData = strPtr,
                    cbData = sarr.Length
                };
                cdsPtr = Marshal.AllocCoTaskMem(Marshal.SizeOf(cds));
                Marshal.StructureToPtr(cds, cdsPtr, true);

                // SendMessage is synchronous, so both buffers stay allocated until the owner has
                // read them. They are freed only afterwards.
                Win32.SendMessage(ownerHWND, (int)Win32.WindowMessage.WM_COPYDATA, thisHWND, cdsPtr);
            }
            catch
            {

            }
            finally
            {
                if (strPtr != IntPtr.Zero)
                    Marshal.FreeCoTaskMem(strPtr);
                if (cdsPtr != IntPtr.Zero)
                    Marshal.FreeCoTaskMem(cdsPtr);
            }
        }

        private Const.ERetcode CallDocInfo(string job, ref string result)
        {
            var jobIni = new IniFile();

            if (!jobIni.LoadFromString(job))
                return Const.ERetcode.rc_InternalError;

            var d = new DocInfoNET.IDocInfo.GetInfo_DataExchange(null);

            // Make query
            Const.ERetcode rc_if;
            string pVerb = jobIni.GetString("Query", "Verb", "");
            switch (pVerb)
            {
                case "PagesCount":              d.nMode = DocInfoNET.IDocInfo.EGetInfoMode.DI_GET_PAGES;                    break;
                case "ColorBWPagesCount":       d.nMode = DocInfoNET.IDocInfo.EGetInfoMode.DI_GET_COLORBW_PAGES;            break;
                case "AttachmentsCount":        d.nMode = DocInfoNET.IDocInfo.EGetInfoMode.DI_GET_ATTACHMENTS;              break;
                // An unknown verb returns before DocInfo is ever initialised.
                default: return Const.ERetcode.rc_UnsupportedFeature;
            }

            // Initialize DocInfo target app
            if (diHelper == null)
            {
                // Created lazily on the first supported query and kept, once initialised, for
                // later jobs. It is released in Window_Closing.
                var helper = new DocInfoNET.CDocInfo();
                helper.InitDocInfo();
                diHelper = helper;
            }

            d.sFile = jobIni.GetString("Query", "Filepath", "");
            if (string.IsNullOrEmpty(d.sFile))
                return Const.ERetcode.rc_InternalError;

            // The default is 270000 ms, which is 4.5 minutes.
            d.nTimeoutInMilliseconds = jobIni.GetInt("Query", "Timeout", 4 * 60 * 1000 + 30 * 1000);
            d.sLogFilePath = jobIni.GetString("Query", "LogFilepath", "");
            d.sPassword = jobIni.GetString("Query", "Password", "");
            d.sPagesRange = jobIni.GetString("Query", "PageRange", "all");
            d.sExcelWorksheetName = jobIni.GetString("Query", "ExcelWorksheetName", "*all*");
            d.bDrawAnnotations = true;
            PrintInfo($"Processing: {d.sFile}\n");
            try
            {
               rc_if = diHelper.GetDocInfo(ref d);
            }
            catch
            {
                // The helper is kept as it is. Later jobs reuse it.
                return Const.ERetcode.rc_PluginMayBeDamaged;
            }

            if (rc_if == Const.ERetcode.rc_Ok)
            {
                PrintInfo($"OK\n");
                rc_if = Const.ERetcode.rc_Ok;
                // Build result
                jobIni.Clear();
                // The query INI is cleared first so its keys are not echoed back in the result.
                jobIni.SetInt("Result", "Retcode", (int)rc_if);
                // All four counts are written whatever the verb was.
                jobIni.SetInt("Result", "PagesCount", d.nPages);
                jobIni.SetInt("Result", "ColorPagesCount", d.nColorPages);
                jobIni.SetInt("Result", "GrayPagesCount", d.nGrayPages);
                jobIni.SetInt("Result", "AttachmentsCount", d.nAttachmentsQty);
                result = jobIni.ToString();
            }
            else
            {
                PrintInfo($"Error: {Func.GetErrorCodeString(rc_if)}\n");
            }
            Func.DoEvents();

            return rc_if;   // retcode
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            diHelper?.ReleaseDocInfo();
            // Posted so that closing never waits on the owner.
            Win32.PostMessage(ownerHWND, (int)InteractMsg.WM_NOTIFY_OWNER_IAMCLOSING, IntPtr.Zero, IntPtr.Zero);
            this.SaveSettings();
        }

        private void Border_MouseDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ClickCount == 2)
                Close();
            else
                DragMove();
        }

        private void Close_btn_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        // Печать информации
        private int lines = 0;
        private void PrintInfo(string text)
        {
            // Counts calls rather than text lines. The log is wiped on the 333rd call.
            if (++lines >= 333) { Text_txt.Text = ""; lines = 0; }
            Text_txt.Text += text;
            Text_txt.ScrollToEnd();
            Func.DoEvents();
        }
    }
}
