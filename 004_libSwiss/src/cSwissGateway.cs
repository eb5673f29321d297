/*
 * Exposes cMonitor to COM clients. cSwissGateway owns one monitor, forwards the iCommMethods calls
 * to it, and re-raises its three events as the COM source events described by iCommEvents. The
 * client sets the event file, then enables the monitor, and afterwards receives data, status and
 * errors as callbacks. A folder picker helps the client choose the event folder.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace libSwiss
{
    //=====================================================
    // the interface declaration for the events
    //=====================================================

    [ComVisible(true)]
    [Guid("DE7EECC9-F695-42EB-827A-EECD37B221B3")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface iCommEvents
    {
        //-------------------------------------------------
        // methods
        //-------------------------------------------------


        [DispId(2010)]
        void MonitorStatusMessage(string StatusMessage);

        [DispId(2020)]
        void MonitorError(string sError);

        [DispId(2030)]
        void MonitorData(string DiverData);
    }

    //=====================================================
    // the interface declaration for the control methods
    //=====================================================

    [ComVisible(true)]
    [Guid("F97CA276-E93E-4D2C-9E67-7E914F34DDB8")]
    public interface iCommMethods
    {
        /// <summary>
        /// Only stores the two values; nothing is checked until EnableMonitor runs.
        /// </summary>
        [DispId(1005)]
        void SetEventFile(string sFilePath, string sFileName);

        [DispId(1010)]
        string GetEventFilePath();

        [DispId(1020)]
        string GetEventFileName();

        /// <summary>
        /// Failure comes back through the MonitorError callback, not as a return value or
        /// exception.
        /// </summary>
        [DispId(1030)]
        void EnableMonitor();

        [DispId(1040)]
        void DisableMonitor();

        [DispId(1050)]
        bool IsMonitorOn();

        [DispId(1060)]
        string GetEventAndCurrentDiverData();

        /// <summary>
        /// Returns an empty string when the user cancels.
        /// </summary>
        [DispId(1070)]
        string BrowseForFolder(string DefaultFolder);

        [DispId(1080)]
        string GetEventName();

        [DispId(1090)]
        void SetEventName(string sEventname);
    }

    //=====================================================
    // the outer class
    //=====================================================

    [ComVisible(true)]
    [Guid("7372F321-DA1F-4C29-B1BC-C057B8720131")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComSourceInterfaces(typeof(iCommEvents))]
    [ProgId("libSwiss.cSwissGateway")]
    public class cSwissGateway : iCommMethods
    {
        #region "Delegate declarations"
        public delegate void MonitorStatusMessage_EventDelegate(string StatusMessage);
        /// <summary>
        /// These event names must stay equal to the method names in iCommEvents, because
        /// ComSourceInterfaces connects COM sinks to .NET events by name. A renamed event would no
        /// longer reach COM clients.
        /// </summary>
        public event MonitorStatusMessage_EventDelegate MonitorStatusMessage;
        public delegate void MonitorError_EventDelegate(string sError);
        public event MonitorError_EventDelegate MonitorError;
        public delegate void MonitorDataDelegate(string DiverData);
        public event MonitorDataDelegate MonitorData;
        #endregion

        #region "Private declarations"
        /// <summary>
        /// Created once in the constructor and never replaced, so every call acts on the same
        /// settings and watcher.
        /// </summary>
        private cMonitor Monitor;
        #endregion

        public cSwissGateway()
        {
            Monitor = new cMonitor();

            Monitor.MonitorStatusMessage += Monitor_MonitorStatusMessage;
            Monitor.MonitorError += Monitor_MonitorError;
            // MonitorDataReceived is re-raised under the name MonitorData to match iCommEvents.
            // Because the monitor's events come from watcher threads, these COM callbacks may
            // arrive off the client's thread.
            Monitor.MonitorDataReceived += Monitor_MonitorDataReceived;
        }

        private void Monitor_MonitorDataReceived(string DiverData)
        {
            OnMonitorData(DiverData);
        }

        /// <summary>
        /// The null-conditional invoke makes a raise with no subscribers do nothing.
        /// </summary>
        private void OnMonitorData(string DiverData)
        {
            MonitorData?.Invoke(DiverData);
        }

        private void Monitor_MonitorError(string sMessage)
        {
            OnMonitorError(sMessage);
        }

        private void OnMonitorError(string sError)
        {
            MonitorError?.Invoke(sError);
        }

        private void Monitor_MonitorStatusMessage(string sStatusMessage)
        {
            OnMonitorStatusMessage(sStatusMessage);
        }
        private void OnMonitorStatusMessage(string sMessage)
        {
            MonitorStatusMessage?.Invoke(sMessage);
        }

        public void SetEventFile(string sFilePath, string sFileName) { Monitor.EventFilePath = sFilePath; Monitor.EventFileName = sFileName; }

        public string GetEventFilePath() { return Monitor.EventFilePath; }

        public string GetEventFileName() { return Monitor.EventFileName; }

        public string GetEventName() { return Monitor.EventName; }

        public void SetEventName(string sEventname) { Monitor.EventName = sEventname; }

        public void EnableMonitor() { Monitor.TurnOn(); }

        public void DisableMonitor() { Monitor.TurnOff(); }

        /// <summary>
        /// Reflects only the monitor's flag, so after a watcher error it can still report true.
        /// </summary>
        public bool IsMonitorOn() { return Monitor.IsTurnedOn; }

        public string GetEventAndCurrentDiverData() { return Monitor.GetEventAndCurrentDiverData(); }

        /// <summary>
        /// Shows a modal dialog on the calling thread, which FolderBrowserDialog requires to be
        /// STA. DefaultFolder is preselected only when it is non-empty.
        /// </summary>
        public string BrowseForFolder(String DefaultFolder)
        {
            String sFolder = String.Empty;
            FolderBrowserDialog fbl = new FolderBrowserDialog();
            fbl.Description = "Select SWISS Timing Event folder";
            fbl.ShowNewFolderButton = false;
            if (!String.IsNullOrEmpty(DefaultFolder)) fbl.SelectedPath = DefaultFolder;
            if (fbl.ShowDialog() == DialogResult.OK)
            {
                sFolder = fbl.SelectedPath;
            }
            fbl.Dispose();
            return sFolder;
        }
    }
}
