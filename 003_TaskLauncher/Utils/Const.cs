/*
 * Holds the return-code enum that results and their error texts are keyed on.
 */
namespace Utils
{
    public static class Const
    {
        /// <summary>
        /// The one return-code enum of the whole project: TaskLauncher's replies and DocInfoNET's
        /// IDocInfo results.
        /// </summary>
        public enum ERetcode
        {
            rc_Ok = 0,
            /// <summary>
            /// Members after rc_Ok take implicit values one higher than the previous one, so
            /// rc_UndefinedError is 1 and rc_PluginTerminatedUnexpectedly is 21. Inserting a member
            /// shifts every later number.
            /// </summary>
            rc_UndefinedError,
            rc_InternalError,
            rc_NotInitialized,
            rc_InvalidDataExchangePtr,
            rc_FileNotFound,
            rc_BadFilename,
            rc_FileHasZeroLength,
            rc_FileLoadingFailed,
            rc_FileConvertingFailed,
            rc_IncorrectPassword,
            rc_NoPagesInRange,
            rc_UnsupportedFileType,
            rc_UnsupportedFeature,
            rc_UnsupportedEncoding,
            rc_COMServerCreationFailed,
            rc_COMServerConfigurationFailed,
            rc_COMServerLost,
            rc_NoPrintersFound,
            rc_PluginTimeout,
            rc_PluginMayBeDamaged,
            rc_PluginTerminatedUnexpectedly,
        }
    }
}
