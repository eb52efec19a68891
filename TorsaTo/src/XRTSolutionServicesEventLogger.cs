/*
 * Writes information and error entries to a custom Windows event log, one source per service area.
 * Four shared static instances are created on first use of the class, each registering its source
 * if needed; a failed write is reported instead to the Application log with the exception message.
 */
using System;
using System.Diagnostics;
using System.ServiceModel;

namespace TorsaTo
{
    public class XRTSolutionServicesEventLogger
    {
        /// <summary>
        /// Owned by this instance and released only in the finalizer.
        /// </summary>
        private System.Diagnostics.EventLog m_eventLog = new System.Diagnostics.EventLog();

        /// <summary>
        /// These static initializers run on first use of the class; if any constructor throws, the
        /// class fails with a TypeInitializationException.
        /// </summary>
        public static XRTSolutionServicesEventLogger AfLog = new XRTSolutionServicesEventLogger("Contoso_Antifraude");
        public static XRTSolutionServicesEventLogger PayLog = new XRTSolutionServicesEventLogger("Contoso_Payment");
        public static XRTSolutionServicesEventLogger BkStmtLog = new XRTSolutionServicesEventLogger("Contoso_BankStatement");
        public static XRTSolutionServicesEventLogger TrsprtLog = new XRTSolutionServicesEventLogger("Contoso_Transport");

        public XRTSolutionServicesEventLogger(string logSource)
        {
            // Registering a new source usually needs administrative rights; an existing source is
            // left as it is.
            if (!System.Diagnostics.EventLog.SourceExists(logSource))
            {
                System.Diagnostics.EventLog.CreateEventSource(logSource, "XRTSolutionServices"); 
            }

            m_eventLog.Source = logSource;
            m_eventLog.Log = "XRTSolutionServices";
        }

        ~XRTSolutionServicesEventLogger()
        {
            m_eventLog.Dispose();
        }

        public void WriteLogInfo(string message)
        {
            try
            {
                m_eventLog.WriteEntry(message, EventLogEntryType.Information);
            }
            catch(Exception e )
            {
                // If this fallback write also fails, its exception escapes the catch to the
                // caller.
                using (EventLog eventLog = new EventLog("Application"))
                {
                    eventLog.Source = "Application";
                    eventLog.WriteEntry("XRTSolutionServicesEventLogger Error 1 [" + e.Message + "]",
                        EventLogEntryType.Error);
                }
            }
        }

        public void WriteLogError(string message)
        {
            try
            {
                m_eventLog.WriteEntry(message, EventLogEntryType.Error);
            }
            catch (Exception e)
            {
                using (EventLog eventLog = new EventLog("Application"))
                {
                    eventLog.Source = "Application";
                    eventLog.WriteEntry("XRTSolutionServicesEventLogger Error 2 [" + e.Message + "]",
                        EventLogEntryType.Error);
                }
            }
        }

    }
}
