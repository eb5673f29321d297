/*
 * xUnit tests of the licence manager and its dialog, run against a local HTTP service started once
 * per test class as a child process. The fixture reads one line of the child's output at start and
 * one per request. Each request the dialog makes therefore needs a matching NextRequest call, or
 * later reads fall out of step. Each test gets its own temporary folder, and Load writes
 * license.lic there (or leaves it absent) before reloading. The tests check that non-qualifying
 * licences fall back to demo values, that refusals leave the file untouched, that saving and error
 * logging write files, and that LaunchWebPage starts what it is given.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;

namespace ManageLicense.Tests
{
    /// <summary>
    /// Starts the licence service stand-in, which refuses every request, on the port App.config names.
    /// </summary>
    public sealed class LicenseServiceStandIn : IDisposable
    {
        /// <summary>
        /// The child runs under mono with the port as its only argument; standard output is
        /// redirected so each logged request can be read as a line.
        /// </summary>
        private readonly Process _process = Process.Start(new ProcessStartInfo("mono", Path.Combine(AppContext.BaseDirectory, "LicenseService.exe") + " 8388")
        {
            UseShellExecute = false, RedirectStandardOutput = true
        });

        public LicenseServiceStandIn()
        {
            // Blocks until the child's first line; a child that never prints hangs the fixture,
            // and one that prints anything else fails the whole class.
            Assert.StartsWith("Listening", _process.StandardOutput.ReadLine());
        }

        /// <summary>
        /// ReadLine blocks until the child writes its next line.
        /// </summary>
        public string NextRequest() { return _process.StandardOutput.ReadLine(); }

        public void Dispose()
        {
            // WaitForExit after Kill waits until the child has really ended.
            _process.Kill();
            _process.WaitForExit();
        }
    }

    public class LicenseManagerTests : IClassFixture<LicenseServiceStandIn>, IDisposable
    {
        // Well formed, but signed by no one: the signature check must refuse it.
        private const string Unsigned = "{\"Licenses\":[{\"License\":{\"LicenseKey\":\"K-1\",\"LicensedTo\":\"North Shore Diving\",\"LicenseCity\":\"Duluth\","
            + "\"LicenseState\":\"MN\",\"LicenseType\":\"TEAM\",\"LicenseStatus\":\"ACTIVE\",\"CustNumber\":7,\"AvailableRules\":\"NFHS\","
            + "\"MaintEndDate\":\"2030-01-01\",\"eJudgeStartDate\":\"2020-01-01\",\"eJudgeEndDate\":\"2030-01-01\",\"ChampStartDate\":\"\","
            + "\"ChampEndDate\":\"\",\"ContactName\":\"Pat Coach\",\"ContactEmail\":\"pat@club.example\",\"CutoffDate\":\"\"},"
            + "\"Signature\":\"c2lnbmVkIGJ5IG5vIG9uZQ==\",\"Current\":\"yes\"}]}";

        private readonly LicenseServiceStandIn _service;
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "license-" + Guid.NewGuid().ToString("N"));
        private readonly melbeDexLicenseManager _manager = new melbeDexLicenseManager();

        public LicenseManagerTests(LicenseServiceStandIn service)
        {
            _service = service;
            Directory.CreateDirectory(_folder);
        }

        public void Dispose() { Directory.Delete(_folder, true); }

        private string LicenseFile { get { return Path.Combine(_folder, "license.lic"); } }

        private void Load(string content)
        {
            if (content != null) File.WriteAllText(LicenseFile, content);
            _manager.LoadLicenseFile(_folder);
        }

        [Fact]
        public void EveryLicenseThatDoesNotQualifyEndsInDemo()
        {
            // Emptying LicensedTo gives a licence that still parses but has one empty field.
            string missingField = Unsigned.Replace("\"LicensedTo\":\"North Shore Diving\"", "\"LicensedTo\":\"\"");
            // Null writes no file, so the first pass loads from a folder without license.lic; the
            // other passes cover an empty file, JSON null, the empty field and the unsigned
            // licence.
            foreach (string content in new[] { null, "", "null", missingField, Unsigned })
            {
                Load(content);
                Assert.True(_manager.IsDemo());
                // Every case must give the same demo values, with the maintenance end date set to
                // one day after today, formatted yyyy-MM-dd.
                Assert.Equal(new object[] { "DEMO", "TEAM", "ACTIVE", true, false, false, true, false, "NFHS", "00000000-0000-0000-0000-000000000000",
                        "NA", "melbeDex Support", "support@helpdesk.example", DateTime.Today.AddDays(1).ToString("yyyy-MM-dd") },
                    new object[] { _manager.LicensedTo(), _manager.LicenseType(), _manager.LicenseStatus(), _manager.IsActive(), _manager.IsExpired(),
                        _manager.IsPastCutOffDate(), _manager.eJudgeIsAvailable(), _manager.InChampRunPeriod(), _manager.AvailableRules(),
                        _manager.LicenseKey(), _manager.LicenseState(), _manager.ContactName(), _manager.ContactEmail(), _manager.MaintenanceEndDate() });
            }
            // The last load in the loop was the unsigned licence: it is kept as the single entry,
            // but marked CORRUPT and not current.
            LicenseEntry corrupt = _manager.LicenseData.Licenses.Single();
            Assert.Equal("CORRUPT", corrupt.License.LicenseStatus);
            Assert.Equal("no", corrupt.Current);

            // A licence with the empty field is dropped altogether rather than kept and marked
            // CORRUPT.
            Load(missingField);
            Assert.Empty(_manager.LicenseData.Licenses);
        }

        [Fact]
        public void DialogLookUpAndRenewalAreRefusedByTheService()
        {
            Load(Unsigned);
            using (LicenseManagementDialog dialog = new LicenseManagementDialog(_manager.LicenseData, _manager.IsDemo(), _manager))
            {
                // Show makes the buttons visible, and PerformClick raises a Click only for a
                // control that can be selected.
                dialog.Show();
                Assert.Equal("DEMO", dialog.lblLicense.Text);

                dialog.txtLicenseKey.Text = "K-2";
                dialog.btnLookUp.PerformClick();
                Assert.Equal("Licence key not found.", dialog.lblMessage.Text);
                // The service logs each request as method, path and status; a 404 on lookup must
                // leave both the file and the demo state unchanged.
                Assert.Equal("POST /api/license/GetLicense: 404", _service.NextRequest());
                Assert.Equal(Unsigned, File.ReadAllText(LicenseFile));
                Assert.True(_manager.IsDemo());

                dialog.btnRenew.PerformClick();
                // The refusal's message is shown in the label instead of a page being opened.
                Assert.Equal("LICENSE_NOT_FOUND", dialog.lblMessage.Text);
                Assert.Equal("POST /api/license/GetRenewalURL: 404", _service.NextRequest());
            }
        }

        [Fact]
        public void SaveWritesWhatIsInMemoryAndErrorsAreAppended()
        {
            Load(Unsigned);
            // Save writes what is in memory, so the entry marked CORRUPT on load is what ends up
            // in the file.
            Assert.True(_manager.SaveLicenseFile());
            LicenseFile saved = Newtonsoft.Json.JsonConvert.DeserializeObject<LicenseFile>(File.ReadAllText(LicenseFile));
            Assert.Equal("CORRUPT", saved.Licenses.Single().License.LicenseStatus);
            Assert.Equal("no", saved.Licenses.Single().Current);

            _manager.WriteGeneralError("First", "one");
            _manager.WriteGeneralError("Second", "two");
            // Each WriteGeneralError call appends two lines, giving four here; the first starts
            // with 'General error: ' and the second joins procedure and message with '-'.
            string[] lines = File.ReadAllLines(Path.Combine(_folder, "GeneralErrors.txt"));
            Assert.Equal(4, lines.Length);
            Assert.StartsWith("General error: ", lines[0]);
            Assert.Equal(new[] { "First-one", "Second-two" }, new[] { lines[1], lines[3] });
        }

        [Fact]
        public void LaunchWebPageHandsTheAddressToTheSystem()
        {
            // Mono's shell execute here opens only what runs by itself (its lookup of a URL
            // handler never succeeds), so the address given is a script that records its start.
            string opened = Path.Combine(_folder, "opened");
            // The script only creates a marker file, and the loop below waits up to five seconds
            // for it.
            string page = Path.Combine(_folder, "page.sh");
            File.WriteAllText(page, "#!/bin/sh\ntouch " + opened + "\n");
            // Without the execute bit, starting the script by its path would fail.
            Process.Start("chmod", "+x " + page).WaitForExit();

            _manager.LaunchWebPage(page);
            for (int i = 0; i < 50 && !File.Exists(opened); i++) Thread.Sleep(100);
            Assert.True(File.Exists(opened));
        }
    }
}
