/*
 * Helpers that turn a return code into display text, and that pump the WPF dispatcher queue from
 * inside a running handler, so pending work at Background priority and above, such as render and
 * input work, gets processed before the handler continues.
 */
using System.Windows.Threading;

namespace Utils
{
    public static class Func
    {
        /// <summary>
        /// A readable text for a return code; a value the enum doesn't name gives
        /// "Unknown return code N".
        /// </summary>
        public static string GetErrorCodeString(Const.ERetcode rc)
        {
            switch (rc)
            {
                case Const.ERetcode.rc_Ok:                              return "OK";
                case Const.ERetcode.rc_UndefinedError:                  return "Undefined error";
                case Const.ERetcode.rc_InternalError:                   return "Internal error";
                case Const.ERetcode.rc_NotInitialized:                  return "Not initialized";
                case Const.ERetcode.rc_InvalidDataExchangePtr:          return "Invalid data exchange object";
                case Const.ERetcode.rc_FileNotFound:                    return "File not found";
                case Const.ERetcode.rc_BadFilename:                     return "Bad file name";
                case Const.ERetcode.rc_FileHasZeroLength:               return "File has zero length";
                case Const.ERetcode.rc_FileLoadingFailed:               return "File loading failed";
                case Const.ERetcode.rc_FileConvertingFailed:            return "File converting failed";
                case Const.ERetcode.rc_IncorrectPassword:               return "Incorrect password";
                case Const.ERetcode.rc_NoPagesInRange:                  return "No pages in range";
                case Const.ERetcode.rc_UnsupportedFileType:             return "Unsupported file type";
                case Const.ERetcode.rc_UnsupportedFeature:              return "Unsupported feature";
                case Const.ERetcode.rc_UnsupportedEncoding:             return "Unsupported encoding";
                case Const.ERetcode.rc_COMServerCreationFailed:         return "COM server creation failed";
                case Const.ERetcode.rc_COMServerConfigurationFailed:    return "COM server configuration failed";
                case Const.ERetcode.rc_COMServerLost:                   return "COM server lost";
                case Const.ERetcode.rc_NoPrintersFound:                 return "No printers found";
                case Const.ERetcode.rc_PluginTimeout:                   return "Plugin timeout";
                case Const.ERetcode.rc_PluginMayBeDamaged:              return "Plugin may be damaged";
                case Const.ERetcode.rc_PluginTerminatedUnexpectedly:    return "Plugin terminated unexpectedly";
                // Any value without a case, such as (ERetcode)(-1), lands here and gives "Unknown
                // return code -1". A new enum member needs its own case, or it shows this text.
                default:                                                return "Unknown return code " + (int)rc;
            }
        }

        /// <summary>
        /// Lets the WPF dispatcher of the calling thread process all pending work at Background
        /// priority and above, then returns.
        /// </summary>
        public static void DoEvents()
        {
            // The frame keeps the nested loop started by PushFrame running until the frame's
            // Continue is set to false.
            var frame = new DispatcherFrame();
            // The callback is queued at Background priority, so the dispatcher first runs
            // everything queued at higher priority and any earlier Background items. When the
            // callback finally runs, it ends the frame.
            Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background,
                new DispatcherOperationCallback(f => { ((DispatcherFrame)f).Continue = false; return null; }), frame);
            // PushFrame blocks in a nested message loop on this thread and returns once the
            // callback has set Continue to false. On a thread without a dispatcher,
            // CurrentDispatcher just creates one with nothing else to process.
            Dispatcher.PushFrame(frame);
        }
    }
}
