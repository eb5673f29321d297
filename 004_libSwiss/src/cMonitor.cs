/*
 * Watches one XML event file written by SWISS and turns its content into pipe-separated strings of
 * diver data for listeners. The caller sets EventFilePath and EventFileName, then calls TurnOn,
 * which checks that the file exists and starts a FileSystemWatcher on that folder, filtered to
 * that file name. Each Changed notification rereads the whole file through ParseEventFile, which
 * raises MonitorDataReceived only when the joined string differs from the last one sent. Problems
 * are not thrown to the caller but reported through MonitorError. Deleting the file or calling
 * TurnOff disposes the watcher and clears IsTurnedOn.
 */
using System;
using System.IO;
using System.Xml;
using System.Collections.Generic;

namespace libSwiss
{
    public class cMonitor
    {
        #region "Private declarations"
        private string _filepath = string.Empty;
        private string _filename = string.Empty;
        private string _eventname = string.Empty;
        /// <summary>
        /// Null until a successful TurnOn, and set back to null by DisableMonitor, so a second stop
        /// finds nothing to dispose.
        /// </summary>
        private FileSystemWatcher fsw;
        private bool _enabled = false;
        /// <summary>
        /// Last joined string passed to MonitorDataReceived. It starts empty and is not cleared by
        /// TurnOff, so if the file is unchanged after a restart, the first parse raises no data
        /// event.
        /// </summary>
        private string _lastdatapacket = string.Empty;
        #endregion
        #region "Delegate declarations"
        public delegate void MonitorStatusMessageEventDelegate(string sStatusMessage);
        public event MonitorStatusMessageEventDelegate MonitorStatusMessage;
        public delegate void MonitorErrorEventDelegate(string sMessage);
        public event MonitorErrorEventDelegate MonitorError;
        public delegate void MonitorDataReceivedDelegate(string DiverData);
        public event MonitorDataReceivedDelegate MonitorDataReceived;
        #endregion
        #region "Public Properties"
        public string EventFilePath
        {
            get { return _filepath; }
            set { _filepath = value; }
        }
        public string EventFileName
        {
            get { return _filename; }
            set { _filename = value; }
        }
        public string EventName
        {
            get { return _eventname; }
            set { _eventname = value; }
        }
        /// <summary>
        /// True only after TurnOn got past its checks and started watching; DisableMonitor clears
        /// it, including when the file is deleted.
        /// </summary>
        public bool IsTurnedOn
        {
            get { return _enabled; }
        }
        #endregion
        public cMonitor()
        {
        }
        /// <summary>
        /// A missing setting or missing file is reported through MonitorError and leaves any
        /// watcher from an earlier TurnOn running as it was. The full path is the folder, a
        /// backslash and the name, so "C:\Events" and "event.xml" give "C:\Events\event.xml".
        /// </summary>
        public void TurnOn()
        {
            //Make sure we first check for valid parameters!
            if ((String.IsNullOrEmpty(_filepath)) || (String.IsNullOrEmpty(_filename)))
            {
                OnMonitorError("Event file not specified. SWISS Monitoring not started.");
            }
            else if (!File.Exists($"{_filepath}\\{_filename}"))
            {
                OnMonitorError("Event file not found in the selected folder. SWISS Monitoring not started.");
            }
            else
            {
                //Start monitor, stopping a watcher that an earlier TurnOn left running
                DisableMonitor();
                fsw = new FileSystemWatcher(_filepath);
                fsw.Filter = _filename;
                // Size, LastWrite and LastAccess can each raise Changed, so one save may produce
                // several notifications; the duplicate check in ParseEventFile absorbs the
                // repeats.
                fsw.NotifyFilter = NotifyFilters.Size | NotifyFilters.LastWrite | NotifyFilters.LastAccess;
                fsw.Changed += Fsw_Changed;
                fsw.Error += Fsw_Error;
                fsw.Deleted += Fsw_Deleted;
                // Events flow only from here, after every handler is attached. With no
                // SynchronizingObject set, handlers run on thread-pool threads, so listeners may
                // be called off the UI thread.
                fsw.EnableRaisingEvents = true;
                _enabled = true;
                OnMonitorStatusMessage("Monitor is ON");
            }
        }
        public void TurnOff()
        {
            DisableMonitor();
            OnMonitorStatusMessage("Monitor is OFF");
        }
        /// <summary>
        /// Reads the file directly rather than through the watcher, so it works whether or not the
        /// monitor is on. It returns an empty string when the file is absent. A missing element
        /// makes SelectSingleNode return null and the InnerText access throw, so the result is
        /// empty rather than partial, and MonitorError is raised.
        /// </summary>
        public string GetEventAndCurrentDiverData()
        {
            //returns current diver data (competitor order, competitor name, etc.)
            string s = string.Empty;
            try
            {
                string sFullFileName = $"{_filepath}\\{_filename}";
                if (File.Exists(sFullFileName))
                {
                    XmlDocument doc = new XmlDocument();
                    doc.Load(sFullFileName);
                    List<string> fields = new List<string>() {
                        doc.SelectSingleNode("data/Diving_CompetitionTitle").InnerText,
                        doc.SelectSingleNode("data/Diving_Round").InnerText,
                        doc.SelectSingleNode("data/Diving_NextDiverOrder1").InnerText,
                        doc.SelectSingleNode("data/Diving_NextDiver").InnerText,
                        doc.SelectSingleNode("data/Diving_NextDiverDive").InnerText,
                        doc.SelectSingleNode("data/Diving_NextDiverDD").InnerText
                    };
                    // Six values A to F become "A|B|C|D|E|F", with five separators and the
                    // competition title first.
                    s = String.Join("|", fields);
                }
            }
            catch (Exception ex)
            {
                OnMonitorError($"Unable to retrieve current diver data from the event file >> {ex.Message}");
            }
            return s;
        }
        /// <summary>
        /// Stops raising before detaching the three handlers and disposing the watcher. It clears
        /// _enabled even when no watcher exists, and is shared by TurnOn, TurnOff and the deletion
        /// handler.
        /// </summary>
        private void DisableMonitor()
        {
            if (fsw != null)
            {
                fsw.EnableRaisingEvents = false;
                fsw.Changed -= Fsw_Changed;
                fsw.Error -= Fsw_Error;
                fsw.Deleted -= Fsw_Deleted;
                fsw.Dispose();
                fsw = null;
            }
            _enabled = false;
        }
        /// <summary>
        /// Deletion ends monitoring: TurnOn must be called again, and it refuses to start until the
        /// file exists again.
        /// </summary>
        private void Fsw_Deleted(object sender, FileSystemEventArgs e)
        {
            DisableMonitor();
            OnMonitorError("SWISS event file being monitored was deleted. Monitor turned off.");
        }
        /// <summary>
        /// The error is only reported. The watcher is not restarted and IsTurnedOn stays true. The
        /// inner exception's message is preferred when one is present.
        /// </summary>
        private void Fsw_Error(object sender, ErrorEventArgs e)
        {
            var exception = e.GetException();
            if (exception != null)
            {
                OnMonitorError((exception.InnerException ?? exception).Message);
            }
        }
        private void Fsw_Changed(object sender, FileSystemEventArgs e)
        {
            //All things good, file is changed. We need to check the content.
            ParseEventFile();
        }
        protected virtual void OnMonitorStatusMessage(string sMessage)
        {
            MonitorStatusMessage?.Invoke(sMessage);
        }
        protected virtual void OnMonitorError(string sMessage)
        {
            MonitorError?.Invoke(sMessage);
        }
        protected virtual void OnMonitorDataReceived(string sData)
        {
            MonitorDataReceived?.Invoke(sData);
        }
        /// <summary>
        /// FileShare.ReadWrite lets this open succeed while another process still holds the file
        /// open for reading or writing.
        /// </summary>
        private static string ReadAllText(string file)
        {
            // Not using File.ReadAllText() because it locks the file!
            using (FileStream fs = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            using (StreamReader sr = new StreamReader(fs))
            {
                return sr.ReadToEnd();
            }
        }
        /// <summary>
        /// Two separate try blocks give load failures and field failures their own messages. bxml
        /// stays false for an empty or unreadable file, and then nothing is parsed or raised. If
        /// LoadXml fails on malformed text, bxml is already true, so the second block also runs
        /// against the empty document and reports an xml parsing error as well.
        /// </summary>
        protected virtual void ParseEventFile()
        {
            string sxml;
            bool bxml = false;
            XmlDocument doc = new XmlDocument();

            try
            {
                string inputFile = $"{_filepath}\\{_filename}";
                sxml = ReadAllText(inputFile);
                bxml = sxml.Length > 0;
                if (bxml)
                {
                    doc.LoadXml(sxml);
                }
            }
            catch (Exception ex)
            {
                OnMonitorError($"xml load error >> {ex.Message}");
            }

            try
            {
                if (bxml)
                {
                    // The 21 values are the round; the next diver's order, name, dive and
                    // NextDiverDD; then the previous diver's name, order, dive and
                    // PreviousDiverDD, nine scores, penalty, dive score and total score. Any
                    // absent element throws, so nothing is sent for that change.
                    List<string> fields = new List<string>() {
                        doc.SelectSingleNode("data/Diving_Round").InnerText,
                        doc.SelectSingleNode("data/Diving_NextDiverOrder1").InnerText,
                        doc.SelectSingleNode("data/Diving_NextDiver").InnerText,
                        doc.SelectSingleNode("data/Diving_NextDiverDive").InnerText,
                        doc.SelectSingleNode("data/Diving_NextDiverDD").InnerText,
                        doc.SelectSingleNode("data/Diving_PreviousDiver").InnerText,
                        doc.SelectSingleNode("data/Diving_PreviousDiverOrder").InnerText,
                        doc.SelectSingleNode("data/Diving_PreviousDiverDive").InnerText,
                        doc.SelectSingleNode("data/Diving_PreviousDiverDD").InnerText,
                        doc.SelectSingleNode("data/Diving_PreviousDiverScore1").InnerText,
                        doc.SelectSingleNode("data/Diving_PreviousDiverScore2").InnerText,
                        doc.SelectSingleNode("data/Diving_PreviousDiverScore3").InnerText,
                        doc.SelectSingleNode("data/Diving_PreviousDiverScore4").InnerText,
                        doc.SelectSingleNode("data/Diving_PreviousDiverScore5").InnerText,
                        doc.SelectSingleNode("data/Diving_PreviousDiverScore6").InnerText,
                        doc.SelectSingleNode("data/Diving_PreviousDiverScore7").InnerText,
                        doc.SelectSingleNode("data/Diving_PreviousDiverScore8").InnerText,
                        doc.SelectSingleNode("data/Diving_PreviousDiverScore9").InnerText,
                        doc.SelectSingleNode("data/Diving_PreviousDiverPenalty").InnerText,
                        doc.SelectSingleNode("data/Diving_PreviousDiverDiveScore").InnerText,
                        doc.SelectSingleNode("data/Diving_PreviousDiverTotalScore").InnerText
                    };
                    string s = String.Join("|", fields);

                    //false positive data can come in from SWISS let's make sure we do not react on something we heard before
                    if (_lastdatapacket != s)
                    {
                        _lastdatapacket = s;
                        OnMonitorDataReceived(s);
                    }
                }
            }
            catch (Exception ex)
            {
                OnMonitorError($"xml parsing error >> {ex.Message}");
            }
        }
    }
}
