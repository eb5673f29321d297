/*
 * Declares the COM contract of a license component: one dispatch-only event interface that callers
 * sink to learn how many clients are connected, and one interface of methods that load a license
 * file and answer questions about it. Each member carries a fixed DispId, so late-bound COM
 * callers find it by number rather than by name.
 */
using System;
using System.Net.Http;
using System.Net.NetworkInformation;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Windows.Forms;
using Microsoft.Win32;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ManageLicense
{
    /// <summary>
    /// Dispatch-only so that scripting and late-bound hosts can receive the event, and the fixed
    /// Guid identifies it to COM.
    /// </summary>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [Guid("738A2B53-405C-4D20-A896-A6B1FA430DE7")]
    public interface iManageLicenseEvents
    {
        [DispId(2010)]
        void OnClientConnected(short TotalClientsConnected);
    }

    /// <summary>
    /// No InterfaceType is given, so COM exposes this interface as dual by default.
    /// </summary>
    [ComVisible(true)]
    [Guid("45ACFBA9-62DE-4956-833E-5DD3719C886C")]
    public interface iManageLicenseMethods
    {
        [DispId(1010)]
        void LoadLicenseFile(string licensepath);

        [DispId(1020)]
        string LicensedTo();

        [DispId(1030)]
        string LicenseType();

        [DispId(1040)]
        string LicenseStatus();

        [DispId(1050)]
        bool IsDemo();

        [DispId(1060)]
        bool IsActive();

        [DispId(1070)]
        bool IsExpired();

        [DispId(1080)]
        bool IsPastCutOffDate();

        [DispId(1090)]
        bool eJudgeIsAvailable();

        [DispId(1100)]
        bool InChampRunPeriod();

        [DispId(1110)]
        string AvailableRules();

        [DispId(1120)]
        string LicenseKey();

        [DispId(1130)]
        string LicenseState();

        [DispId(1140)]
        void ShowLicenseDialog();

        [DispId(1150)]
        bool HasInternetAccess();

        [DispId(1160)]
        string ContactName();

        [DispId(1170)]
        string ContactEmail();

        [DispId(1180)]
        string MaintenanceEndDate();

        [DispId(1190)]
        void LaunchWebPage(String webpage);

    }
}
