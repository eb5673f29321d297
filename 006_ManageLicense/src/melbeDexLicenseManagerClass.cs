/*
 * Reads a JSON licence file from a folder given by the caller and checks each entry's required
 * fields and RSA signature. It downgrades entries by their cutoff and maintenance dates, then
 * keeps at most one entry marked Current = "yes"; if none qualifies, the manager falls back to
 * demo mode. LoadLicenseFile must run first, because the query methods read the _licenseData list
 * and _isdemo flag it sets, and the save and error-log methods reuse the folder it stores. Most
 * query methods take the first "yes" entry and return fixed defaults in demo mode or when that
 * entry is missing. The class is exposed to COM and keeps its latest instance in a static
 * property; it also offers a network reachability probe, a browser launcher and a modal licence
 * dialog.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Linq;
using System.Diagnostics;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json;
using System.Runtime.InteropServices;
using System.Net.Http;
using System.Net;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Net.NetworkInformation;
using System.Threading;
using System.Globalization;

namespace ManageLicense
{
    /// <summary>
    /// Dual COM interface listing the calls a COM client can make; each method listed has a
    /// matching public method in the manager class below.
    /// </summary>
    [Guid("1DF4638B-897B-4496-8548-F7660B157B5E")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]

    public interface iManageLicense
    {
        /// <summary>
        /// Must be called before the other members, since it sets the folder, the licence list and
        /// the demo flag that they read.
        /// </summary>
        void LoadLicenseFile(string licensepath);
        //function to Check if license is demo or not
        bool IsDemo();

        //function to get license information 
        string LicensedTo();
        string LicenseType();
        string LicenseStatus();
        string AvailableRules();
        //function to check if License is active 
        bool IsActive();
        bool IsExpired();
        bool IsPastCutOffDate();

        bool eJudgeIsAvailable();
        bool InChampRunPeriod();

        string LicenseKey();
        string LicenseState();

        void ShowLicenseDialog();
        bool HasInternetAccess();

        string ContactName();
        string ContactEmail();
    }

    [ComVisible(true)]
    [ProgId("ManageLicense.melbeDexLicenseManager")]  // This is the ProgID for creating the object (e.g. CreateObject("ManageLicense.melbeDexLicenseManager"))
    [Guid("34EA5545-2B18-4FA4-86B6-91915A2F1E5F")]  // Unique GUID for the class
    [ClassInterface(ClassInterfaceType.None)]  // Prevent automatic interface generation
    [ComSourceInterfaces(typeof(iManageLicenseEvents))]  // Optional, for event handling (not used here)
    public class melbeDexLicenseManager : iManageLicenseMethods
    {
        /// <summary>
        /// Each constructor call overwrites this, so Instance returns the most recently created
        /// manager, or null before any exists.
        /// </summary>
        private static melbeDexLicenseManager _instance;
        /// <summary>
        /// XML RSA public key stored HTML-escaped; ValidateSignature unescapes it with
        /// WebUtility.HtmlDecode before loading it.
        /// </summary>
        private const string PUBLIC_KEY = @"&lt;RSAKeyValue&gt;&lt;Modulus&gt;sBcc4BKMFbxqufJeuug+B5EoocGMooTcLZ3xRhzCuWfeo3GR3qU7rgSa8rbG5e9Hzm01g9qBvJCYgxtNW3XZ0qAp9N5400pjrHSZdzcpJxP9amaXNWyVMWuA/yzcqhppDH7zA3tD1mqlHnDf+3gfvUbezDBRdTmmHjLuVj/B87a0+/Vofvh/d4XTSJW2MXorRF01LPKjR1ZW/1PW795FkFUbgP6OscJE0QkVI/PpAcLsQsTUF636A6dOsS92LSS027bsNAAR90ShTlfmQW9jP3IpZBy2C7nCIO6bxxhO1P1EJCZI+aqINUwkXOgeCYNIamlGJ8hA/96+AWW6bT7SQQ==&lt;/Modulus&gt;&lt;Exponent&gt;AQAB&lt;/Exponent&gt;&lt;/RSAKeyValue&gt;";

        /// <summary>
        /// Stays null until LoadLicenseFile runs; SaveLicenseFile and WriteGeneralError build their
        /// file paths from it.
        /// </summary>
        private string _applicationpath;
        private const string _licensefilename = "license.lic";
        private string _licensefilefullpath;
        private LicenseFile _licenseData;
        /// <summary>
        /// Set by each LoadLicenseFile call; true whenever no usable current licence was found, and
        /// most query methods branch on it first.
        /// </summary>
        private bool _isdemo;

        public melbeDexLicenseManager()
        {
            _instance = this;
        }

        public static melbeDexLicenseManager Instance
        {
            get { return _instance; }
        }

        /// <summary>
        /// Replacing the list through this setter does not recompute _isdemo; only LoadLicenseFile
        /// does that.
        /// </summary>
        internal LicenseFile LicenseData
        {
            get
            {
                return _licenseData;
            }
            set
            {
                _licenseData = value;
            }
        }
        /// <summary>
        /// The folder that LoadLicenseFile was given, for the licence dialog to load it again.
        /// </summary>
        internal string LicenseFolder
        {
            get { return _applicationpath; }
        }

        /// <summary>
        /// Rebuilds all state on each call. A missing, unreadable or empty file gives demo; entries
        /// missing required fields are removed; the rest are checked for signature, cutoff date and
        /// maintenance date in that order; finally at most one "yes" entry survives.
        /// </summary>
        public void LoadLicenseFile(string licensepath)
        {
            _applicationpath = licensepath;
            _licensefilefullpath = Path.Combine(_applicationpath, _licensefilename);
            _isdemo = false;
            _licenseData = new LicenseFile();
            bool loadedSuccessfully = false;

            // A missing file leaves loadedSuccessfully false, so control drops straight into the
            // demo branch below.
            if (File.Exists(_licensefilefullpath))
            {
                try
                {
                    // Read and deserialize the JSON file
                    string json = File.ReadAllText(_licensefilefullpath);
                    // A file holding JSON null yields a null object, which the check below treats
                    // as a failed load.
                    _licenseData = JsonConvert.DeserializeObject<LicenseFile>(json);

                    // Check if deserialization was successful
                    loadedSuccessfully = (_licenseData != null);
                }
                catch
                {
                    // If deserialization fails, treat as if the file is empty/invalid
                    _licenseData = new LicenseFile();
                    loadedSuccessfully = false;
                }
            }

            // If there are no licenses loaded into _licenseData, set to demo
            if (!loadedSuccessfully || _licenseData == null || _licenseData.Licenses == null || _licenseData.Licenses.Count == 0)
            {
                _isdemo = true;
                if (_licenseData == null)
                {
                    _licenseData = new LicenseFile();
                }
                // The list is always replaced with an empty one here, even if Licenses came back
                // null, so later code can count and enumerate it safely.
                _licenseData.Licenses = new List<LicenseEntry>();
                return;
            }

            // Build a list of licenses to remove later (can't remove while iterating)
            var licensesToRemove = new List<LicenseEntry>();

            // Loop through the given licenses and validate the fields, signature, set status to corrupt if not validated and set current to no
            foreach (LicenseEntry entry in _licenseData.Licenses)
            {
                // Check for null or empty fields - these licenses are invalid
                if (string.IsNullOrEmpty(entry.License.LicensedTo) ||
                    string.IsNullOrEmpty(entry.License.LicenseKey) ||
                    string.IsNullOrEmpty(entry.License.MaintEndDate) ||
                    string.IsNullOrEmpty(entry.License.AvailableRules) ||
                    string.IsNullOrEmpty(entry.License.LicenseType) ||
                    string.IsNullOrEmpty(entry.License.LicenseState) ||
                    (entry.License.LicenseType == "CHAMP" && (string.IsNullOrEmpty(entry.License.ChampStartDate) || string.IsNullOrEmpty(entry.License.ChampEndDate))) ||
                    (entry.License.LicenseType == "LEAGUE" && string.IsNullOrEmpty(entry.License.CutoffDate)))
                {
                    // Entries missing a required field are dropped entirely rather than marked. A
                    // CHAMP entry also needs both champ dates and a LEAGUE entry needs a
                    // CutoffDate; these type comparisons are case-sensitive.
                    licensesToRemove.Add(entry);
                    continue;
                }

                // Check signature against the license fields, fail if doesn't pass or and set to corrupt and set current to no
                var isValid = ValidateSignature(entry);
                // The signature covers the License object exactly as read, so it must be checked
                // before any status change below, or valid entries would fail.
                if (!isValid)
                {
                    // The entry stays in the list but can never be chosen as current, because the
                    // current pick below accepts only active or expired statuses.
                    entry.License.LicenseStatus = "CORRUPT";
                    entry.Current = "no";
                    continue;
                }

                // if CutoffDate is in the past, set status to INVALID and set current to no
                if (DateTime.TryParseExact(entry.License.CutoffDate, "yyyy-MM-dd", null, DateTimeStyles.None, out DateTime cutoffdate) && DateTime.Today > cutoffdate)
                {
                    // CutoffDate is optional outside LEAGUE: an empty value or one not in
                    // yyyy-MM-dd form fails to parse and the check is skipped. A cutoff of
                    // yesterday gives INVALID; a cutoff of today does not, because the comparison
                    // is strict.
                    entry.License.LicenseStatus = "INVALID";
                    entry.Current = "no";
                    continue;
                }

                // if MaintEndDate is in the past, set status to EXPIRED and set current to no
                if (DateTime.TryParseExact(entry.License.MaintEndDate, "yyyy-MM-dd", null, DateTimeStyles.None, out DateTime endDate) && entry.License.LicenseStatus.ToLower() == "active" && DateTime.Today > endDate)
                {
                    // Only an entry whose status is already active, in any letter case, becomes
                    // EXPIRED; Current is left alone, so an expired entry can still be chosen
                    // below.
                    entry.License.LicenseStatus = "EXPIRED";
                }

                if (!string.IsNullOrEmpty(entry.License.LicenseStatus))
                {
                    // Entries that the file itself marks invalid or corrupt, in any letter case,
                    // are also kept out of the running for current.
                    if (entry.License.LicenseStatus.ToLower() == "invalid" || entry.License.LicenseStatus.ToLower() == "corrupt")
                    {
                        entry.Current = "no";
                        continue;
                    }
                }
            }

            // Remove all licenses marked for removal at once
            foreach (var entry in licensesToRemove)
            {
                // Removal matches entries by reference, so each marked entry is removed once.
                _licenseData.Licenses.Remove(entry);
            }

            // Check if any valid licenses remain
            if (_licenseData.Licenses.Count == 0)
            {
                // Every entry lacked a required field, so the result is demo with an empty list.
                _isdemo = true;
                _licenseData.Licenses = new List<LicenseEntry>();
                return;
            }

            // Find the current license (marked with "yes" and active or expired status)
            var currentEntry = _licenseData.Licenses.FirstOrDefault(e =>
                e.Current.ToLower() == "yes" &&
                (e.License.LicenseStatus.ToLower() == "active" || e.License.LicenseStatus.ToLower() == "expired"));

            // currentEntry is the first entry, in file order, marked yes with an active or expired
            // status; because EXPIRED is accepted, a licence past its maintenance end still ends
            // the load out of demo mode.
            var hasCurrentLicense = currentEntry != null;

            // Ensure only one license has Current = "yes" - mark all others as "no"
            foreach (var entry in _licenseData.Licenses.Where(e => e.Current.ToLower() == "yes" && e != currentEntry))
            {
                // Other yes entries, including disqualified ones, become no, so the getters that
                // take the first yes entry all see currentEntry.
                entry.Current = "no";
            }

            // Only the middle branch leaves demo mode; here the entries are kept rather than
            // cleared, so ShowLicenseDialog still passes them on.
            if (_licenseData.Licenses.Count == 1 && !hasCurrentLicense)
            {
                _isdemo = true;
                return;
            }
            else if (hasCurrentLicense && currentEntry != null)
            {
                _isdemo = false;
                return;
            }
            else
            {
                _isdemo = true;
                return;
            }
        }

        public bool IsDemo()
        {
            return _isdemo;
        }

        public string LicensedTo()
        {
            if (!_isdemo)
            {
                // After a non-demo load this finds the single current entry; the shown default is
                // used only if no yes entry is left.
                var entry = _licenseData.Licenses.FirstOrDefault(e => e.Current.ToLower() == "yes");
                return entry?.License?.LicensedTo ?? "NA";
            }
            return "DEMO";
        }

        public string LicenseType()
        {
            if (!_isdemo)
            {
                var entry = _licenseData.Licenses.FirstOrDefault(e => e.Current.ToLower() == "yes");
                // Upper-casing means a file value of champ is reported as CHAMP.
                return entry?.License?.LicenseType.ToUpper() ?? "TEAM";
            }
            return "TEAM";
        }

        public string LicenseStatus()
        {
            if (!_isdemo)
            {
                var entry = _licenseData.Licenses.FirstOrDefault(e => e.Current.ToLower() == "yes");
                return entry?.License?.LicenseStatus.ToUpper() ?? "INVALID";
            }
            // Demo reports ACTIVE, matching IsActive returning true in demo.
            return "ACTIVE";
        }

        public string AvailableRules()
        {
            if (!_isdemo)
            {
                var entry = _licenseData.Licenses.FirstOrDefault(e => e.Current.ToLower() == "yes");
                return entry?.License?.AvailableRules ?? "NFHS";
            }
            return "NFHS";
        }

        public bool IsActive()
        {
            if (_isdemo)
                return true;  // Demo always appears active

            var entry = _licenseData.Licenses.FirstOrDefault(e => e.Current.ToLower() == "yes");
            // Only ACTIVE counts, in any letter case; an EXPIRED current licence gives false here.
            return entry?.License?.LicenseStatus.ToUpper() == "ACTIVE";
        }

        public bool IsExpired()
        {
            if (_isdemo)
                return false;  // Demo never expired

            var entry = _licenseData.Licenses.FirstOrDefault(e => e.Current.ToLower() == "yes");
            // Any status other than ACTIVE counts as expired, including INVALID or an empty
            // status; with no yes entry the null result also differs from ACTIVE, so it returns
            // true.
            return entry?.License?.LicenseStatus.ToUpper() != "ACTIVE";
        }


        public bool IsPastCutOffDate()
        {
            if (_isdemo)
                return false;  // Demo never expired

            var entry = _licenseData.Licenses.FirstOrDefault(e => e.Current.ToLower() == "yes");
            // A missing entry yields NA, which fails to parse, so the method returns false.
            var cutoffdate = entry?.License?.CutoffDate ?? "NA";
            var LicenseStatus = entry?.License?.LicenseStatus.ToUpper() ?? "INVALID";

            // An unparsable cutoff returns false whatever the status. Once a cutoff parses, a
            // future cutoff still gives true for INVALID or CORRUPT status: cutoff tomorrow with
            // ACTIVE gives false, while the same cutoff with CORRUPT gives true.
            return DateTime.TryParseExact(cutoffdate, "yyyy-MM-dd", null, DateTimeStyles.None, out DateTime cutoffDate) && (DateTime.Today > cutoffDate || LicenseStatus == "INVALID" || LicenseStatus == "CORRUPT");
        }

        public bool eJudgeIsAvailable()
        {
            if (_isdemo)
                return true;

            var entry = _licenseData.Licenses.FirstOrDefault(e => e.Current.ToLower() == "yes");
            // With no entry the status becomes INVALID, so the result is false whatever these
            // fallback dates are.
            var eJudgestartdate = entry?.License?.eJudgeStartDate ?? "1964-07-06";
            var eJudgeendddate = entry?.License?.eJudgeEndDate ?? "1964-07-06";
            var LicenseStatus = entry?.License?.LicenseStatus.ToUpper() ?? "INVALID";

            // Both bounds are inclusive whole days and status must be ACTIVE: a window starting
            // and ending today gives true today. An empty or badly formatted date gives false.
            return DateTime.TryParseExact(eJudgestartdate, "yyyy-MM-dd", null, DateTimeStyles.None, out DateTime startDate_) && DateTime.TryParseExact(eJudgeendddate, "yyyy-MM-dd", null, DateTimeStyles.None, out DateTime endDate_) && (DateTime.Today >= startDate_.Date && DateTime.Today <= endDate_.Date && LicenseStatus == "ACTIVE");
        }

        public bool InChampRunPeriod()
        {
            // Demo is outside the champ period here, unlike eJudgeIsAvailable, which returns true
            // in demo.
            if (_isdemo)
                return false;

            var entry = _licenseData.Licenses.FirstOrDefault(e => e.Current.ToLower() == "yes");
            var champstartdate = entry?.License?.ChampStartDate ?? "NA";
            var champeendddate = entry?.License?.ChampEndDate ?? "NA";
            var LicenseStatus = entry?.License?.LicenseStatus.ToUpper() ?? "INVALID";

            // Same inclusive window rule as eJudgeIsAvailable; an EXPIRED licence is outside the
            // run period even between the dates.
            return DateTime.TryParseExact(champstartdate, "yyyy-MM-dd", null, DateTimeStyles.None, out DateTime startDate_) && DateTime.TryParseExact(champeendddate, "yyyy-MM-dd", null, DateTimeStyles.None, out DateTime endDate_) && (DateTime.Today >= startDate_.Date && DateTime.Today <= endDate_.Date && LicenseStatus == "ACTIVE");
        }

        public string LicenseKey()
        {
            if (!_isdemo)
            {
                var entry = _licenseData.Licenses.FirstOrDefault(e => e.Current.ToLower() == "yes");
                return entry?.License?.LicenseKey ?? "00000000-0000-0000-0000-000000000000";
            }
            return "00000000-0000-0000-0000-000000000000";
        }
        public string LicenseState()
        {
            if (!_isdemo)
            {
                var entry = _licenseData.Licenses.FirstOrDefault(e => e.Current.ToLower() == "yes");
                return entry?.License?.LicenseState ?? "NA";
            }
            return "NA";
        }

        /// <summary>
        /// Blocks until the modal dialog closes; the dialog gets the live LicenseFile reference,
        /// the demo flag and this manager.
        /// </summary>
        public void ShowLicenseDialog()
        {
            // Create and show the dialog
            using (var dialog = new LicenseManagementDialog(_licenseData, _isdemo, this))
            {
                dialog.ShowDialog();
            }
        }

        /// <summary>
        /// Two stages: with no non-loopback, non-tunnel interface that is Up, it returns false
        /// without network traffic. Otherwise it sends parallel HEAD requests to several public
        /// sites, and one last probe if they all fail. Each request is capped by the two-second
        /// timeout.
        /// </summary>
        public bool HasInternetAccess()
        {
            var timeoutMilliseconds = 2000; // 2 seconds

            // Quick check: Are there any network interfaces up?
            try
            {
                var interfaces = NetworkInterface.GetAllNetworkInterfaces();
                if (interfaces == null || interfaces.Length == 0)
                    return false;

                bool hasActiveInterface = false;
                foreach (var ni in interfaces)
                {
                    // Ignore loopback and virtual interfaces
                    if (ni.NetworkInterfaceType == NetworkInterfaceType.Loopback ||
                        ni.NetworkInterfaceType == NetworkInterfaceType.Tunnel)
                        continue;

                    // Any single Up interface is enough; interface types beyond loopback and
                    // tunnel are not told apart.
                    if (ni.OperationalStatus == OperationalStatus.Up)
                    {
                        hasActiveInterface = true;
                        break;
                    }
                }

                if (!hasActiveInterface)
                    return false;
            }
            catch
            {
                return false;
            }

            // Use major HTTP endpoints that return quickly
            var checkDomains = new[]
            {
                "www.microsoft.com",
                "www.google.com",
                "www.cloudflare.com",
                "www.github.com"
            };

            // An int lets Interlocked set it from the parallel workers; CompareExchange with 0 and
            // 0 acts as an atomic read.
            int hasConnection = 0; // Using int for thread-safe checking

            // Test connections in parallel
            var parallelOptions = new ParallelOptions
            {
                MaxDegreeOfParallelism = 4
            };

            Parallel.For(0, checkDomains.Length, parallelOptions, (i, loopState) =>
            {
                // A worker that starts after another has already succeeded stops the loop without
                // sending a request.
                if (Interlocked.CompareExchange(ref hasConnection, 0, 0) == 1)
                {
                    loopState.Stop();
                    return;
                }

                try
                {
                    var request = (HttpWebRequest)WebRequest.Create($"http://{checkDomains[i]}");
                    request.Method = "HEAD";
                    request.Timeout = timeoutMilliseconds;
                    request.KeepAlive = false;
                    request.AllowAutoRedirect = true;
                    request.MaximumAutomaticRedirections = 3;

                    // Reaching this line means some response came back; HttpWebRequest throws
                    // WebException for error statuses, so those land in the catch as failures.
                    using (var response = (HttpWebResponse)request.GetResponse())
                    {
                        Interlocked.Exchange(ref hasConnection, 1);
                        loopState.Stop();
                    }
                }
                catch
                {
                    // Continue to next domain
                }
            });

            // If regular sites fail, try with a special test URL
            if (Interlocked.CompareExchange(ref hasConnection, 0, 0) == 0)
            {
                try
                {
                    var request = (HttpWebRequest)WebRequest.Create("http://clients3.google.com/generate_204");
                    request.Method = "HEAD";
                    request.Timeout = timeoutMilliseconds;
                    request.KeepAlive = false;
                    // With redirects off, only an exact 204 No Content counts; any other status,
                    // including a redirect, leaves the result false.
                    request.AllowAutoRedirect = false;

                    using (var response = (HttpWebResponse)request.GetResponse())
                    {
                        if (response.StatusCode == HttpStatusCode.NoContent)
                        {
                            Interlocked.Exchange(ref hasConnection, 1);
                        }
                    }
                }
                catch
                {
                    // Ignore final test failure
                }
            }

            return Interlocked.CompareExchange(ref hasConnection, 0, 0) == 1;
        }
        public string ContactName()
        {
            if (!_isdemo)
            {
                var entry = _licenseData.Licenses.FirstOrDefault(e => e.Current.ToLower() == "yes");
                // Demo and missing entries get the same fixed support contact, as ContactEmail
                // does below.
                return entry?.License?.ContactName ?? "melbeDex Support";
            }
            return "melbeDex Support";
        }

        public string ContactEmail()
        {
            if (!_isdemo)
            {
                var entry = _licenseData.Licenses.FirstOrDefault(e => e.Current.ToLower() == "yes");
                return entry?.License?.ContactEmail ?? "support@helpdesk.example";
            }
            return "support@helpdesk.example";
        }

        public string MaintenanceEndDate()
        {
            if (!_isdemo)
            {
                var entry = _licenseData.Licenses.FirstOrDefault(e => e.Current.ToLower() == "yes");
                // Demo and missing entries report tomorrow in yyyy-MM-dd form, so a caller
                // comparing it with today sees maintenance still running.
                return entry?.License?.MaintEndDate ?? DateTime.Today.AddDays(1).ToString("yyyy-MM-dd");
            }
            else
            {
                return DateTime.Today.AddDays(1).ToString("yyyy-MM-dd");
            }
        }

        public void LaunchWebPage(string webpage)
        {
            try
            {
                // UseShellExecute hands the string to the system's default handler, such as the
                // browser for http links; any failure shows a fixed error box instead of throwing.
                System.Diagnostics.Process.Start(new ProcessStartInfo
                {
                    FileName = webpage,
                    UseShellExecute = true
                });
            }
            catch (Exception)
            {
                MessageBox.Show(
                    "Unable to open that website at this time. Please check your internet connection.",
                    "Error",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error);
            }
        }

        public void WriteGeneralError(string callingProcedure, string errorMsg)
        {
            try
            {
                // If LoadLicenseFile has not run, _applicationpath is null, Path.Combine throws,
                // and the catch below swallows it, so nothing is logged.
                var filepath = Path.Combine(_applicationpath, "GeneralErrors.txt");
                // Each record is two lines: a timestamp in the current culture's general date/time
                // pattern, then procedure-message.
                var currentError = $"General error: {DateTime.Now:G}{Environment.NewLine}";
                currentError = currentError + $"{callingProcedure}-{errorMsg}{Environment.NewLine}";
                File.AppendAllText(filepath, currentError);
            }
            catch
            {
                // Intentionally empty - if we can't write to error log, there's not much we can do
            }
        }

        /// <summary>
        /// Writes the whole in-memory list over license.lic as indented JSON, including statuses
        /// and Current flags changed during loading; failures are logged and reported as false
        /// rather than thrown.
        /// </summary>
        public bool SaveLicenseFile()
        {
            try
            {
                // Ensure _licenseData is not null, create new if needed
                if (_licenseData == null)
                {
                    // A null list is saved as an empty LicenseFile rather than failing.
                    _licenseData = new LicenseFile();
                }

                // Serialize to indented JSON
                var json = Newtonsoft.Json.JsonConvert.SerializeObject(_licenseData, Newtonsoft.Json.Formatting.Indented);

                // Write the file to the path where license.lic exists
                File.WriteAllText(_licensefilefullpath, json);

                return true;
            }
            catch (Exception e)
            {
                WriteGeneralError("SaveLicenseFile", e.Message);
                return false;
            }
        }

        // Method to verify the license signature
        private bool ValidateSignature(LicenseEntry entry)
        {
            try
            {
                // The key is loaded again on each call. Verification uses SHA-256 with PKCS#1 v1.5
                // padding over the UTF-8 JSON of the License object as serialized here, so the
                // signed bytes depend on property order and current values.
                using (var rsa = RSA.Create())
                {
                    rsa.FromXmlString(WebUtility.HtmlDecode(PUBLIC_KEY));

                    // Extract the license object and serialize it
                    var licenseObj = entry.License;
                    // Adding, renaming or reordering License properties changes these bytes and
                    // makes existing signatures fail.
                    var licenseJson = JsonConvert.SerializeObject(licenseObj);
                    var licenseData = Encoding.UTF8.GetBytes(licenseJson);

                    // Decode the signature from Base64
                    var signatureBytes = Convert.FromBase64String(entry.Signature);

                    // Verify the license data using the signature
                    return rsa.VerifyData(licenseData, signatureBytes, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
                }
            }
            catch
            {
                // A malformed Base64 signature, a key that won't load or any other exception
                // counts as invalid, so the entry becomes CORRUPT instead of aborting the load.
                return false;
            }
        }
    }
}
