/*
 * Holds one message as a severity and a description, and turns the severity into a display name.
 * Both values are set through their properties after construction.
 */
namespace ZENNEZO
{
    /// <summary>
    /// One warning, error or debug message collected while reading.
    /// </summary>
    public class CException
    {
        /// <summary>
        /// Severity Enum
        /// </summary>
        public enum enumExceptionSeverity
        {
            /// <summary>
            /// Several names share one value: Critical and exFatal; Error, exError and esError;
            /// Warning, exWarning and esWarning. Code may use any alias, and SeverityName gives the
            /// same text for each name in a group.
            /// </summary>
            esWarning = 2,
            esError = 3,
            esDebug = 4,
            exFatal = 1,
            Critical = exFatal,
            Error = esError,
            exError = esError,
            Warning = esWarning,
            exWarning = esWarning
        }

        private enumExceptionSeverity meSeverity;
        private string msDescription;

        public string SeverityName
        {
            get
            {
                switch (meSeverity)
                {
                    case enumExceptionSeverity.esWarning:
                        return "Warning";
                    case enumExceptionSeverity.esError:
                        return "Error";
                    case enumExceptionSeverity.esDebug:
                        return "Debug";
                    case enumExceptionSeverity.exFatal:
                        return "Fatal";
                    default:
                        // Covers values outside the enum, such as the default of 0.
                        return "(Unknown)";
                }
            }
        }

        public enumExceptionSeverity Severity
        {
            get { return meSeverity; }
            set { meSeverity = value; }
        }

        public string Description
        {
            get { return msDescription; }
            set { msDescription = value; }
        }

        private void Initialize()
        {
            meSeverity = 0;
            msDescription = "";
        }

        /// <summary>
        /// The constructor sets nothing, so Severity stays 0 and Description stays null until they
        /// are assigned.
        /// </summary>
        public CException() { }
    }
}
