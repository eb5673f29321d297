/*
 * A Windows Forms dialog built entirely in code. The constructor lays out every control in one
 * top-down panel, wires the two buttons and fills the licence label. LookUp and Renew each build a
 * fresh API client from the settings, so a missing address shows up when a button is clicked, not
 * when the dialog opens. Both pass any exception to ShowError, which displays the message and logs
 * it through the manager. The dialog holds its own licence data and demo flag and replaces both
 * from the manager after every saved lookup.
 */
using System;
using System.Configuration;
using System.Drawing;
using System.Windows.Forms;

namespace ManageLicense
{
    /// <summary>
    /// Shows the licence as the manager reports it, or DEMO. A licence key typed in is looked up at
    /// the licence service; an entry found becomes the current one, is saved to license.lic and the
    /// file is loaded again, so that it is checked. Renew opens the service's renewal address for
    /// the current key. The service's address and function key are the host's appSettings
    /// ManageLicense.ApiBaseUrl and ManageLicense.ApiFunctionKey.
    /// </summary>
    public class LicenseManagementDialog : Form
    {
        /// <summary>
        /// After a lookup that finds an entry, this is replaced by what the manager reloaded, which
        /// can differ from the list that was saved.
        /// </summary>
        private LicenseFile _licenseFile;
        private bool _isDemo;
        private readonly melbeDexLicenseManager _manager;

        /// <summary>
        /// These controls are internal, which lets the test assembly type a key, click the buttons
        /// and read the labels.
        /// </summary>
        internal readonly Label lblLicense = new Label() { AutoSize = true };
        internal readonly TextBox txtLicenseKey = new TextBox() { Width = 300 };
        internal readonly Button btnLookUp = new Button() { Text = "Look up key", AutoSize = true };
        internal readonly Button btnRenew = new Button() { Text = "Renew licence", AutoSize = true };
        internal readonly Label lblMessage = new Label() { AutoSize = true, ForeColor = Color.DarkRed };

        public LicenseManagementDialog(LicenseFile licenseFile, bool isDemo, melbeDexLicenseManager manager)
        {
            _licenseFile = licenseFile ?? new LicenseFile();
            _isDemo = isDemo;
            _manager = manager;

            Text = "Manage Licence";
            AutoSize = true;
            AutoSizeMode = AutoSizeMode.GrowAndShrink;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterScreen;
            Button btnClose = new Button() { Text = "Close", DialogResult = DialogResult.OK, AutoSize = true };
            FlowLayoutPanel panel = new FlowLayoutPanel() { FlowDirection = FlowDirection.TopDown, AutoSize = true, Padding = new Padding(10) };
            panel.Controls.AddRange(new Control[] { lblLicense, new Label() { Text = "Licence key:", AutoSize = true }, txtLicenseKey, btnLookUp, btnRenew, lblMessage, btnClose });
            Controls.Add(panel);
            // Enter runs the lookup, and Escape clicks Close, which ends the dialog with OK.
            AcceptButton = btnLookUp;
            CancelButton = btnClose;

            btnLookUp.Click += (sender, e) => LookUp();
            btnRenew.Click += (sender, e) => Renew();
            ShowLicense();
        }

        private void ShowLicense()
        {
            // The demo flag alone decides between DEMO and the details; the details are read from
            // the manager, so they show whatever it last loaded.
            lblLicense.Text = _isDemo
                ? "DEMO"
                : string.Format("Licensed to: {0}\nType: {1}\nStatus: {2}\nKey: {3}\nState: {4}\nMaintenance ends: {5}\nContact: {6} <{7}>",
                    _manager.LicensedTo(), _manager.LicenseType(), _manager.LicenseStatus(), _manager.LicenseKey(), _manager.LicenseState(),
                    _manager.MaintenanceEndDate(), _manager.ContactName(), _manager.ContactEmail());
        }

        private static LicenseApiClient Client()
        {
            string baseUrl = ConfigurationManager.AppSettings["ManageLicense.ApiBaseUrl"];
            // A missing or empty address throws, and LookUp and Renew catch it and show it; a
            // missing function key is sent as an empty string.
            if (string.IsNullOrEmpty(baseUrl)) { throw new InvalidOperationException("The licence service address is not set."); }
            return new LicenseApiClient(baseUrl, ConfigurationManager.AppSettings["ManageLicense.ApiFunctionKey"] ?? string.Empty);
        }

        private void LookUp()
        {
            try
            {
                LicenseEntry entry = Client().GetLicense(txtLicenseKey.Text.Trim());
                // A null entry means the key was not found, and the licence list is left
                // unchanged.
                if (entry == null)
                {
                    lblMessage.Text = "Licence key not found.";
                    return;
                }
                // Removing any entry with the same key first keeps that key in the list once;
                // every other entry is then marked not current before the new one is added as
                // current.
                _licenseFile.Licenses.RemoveAll(e => e.License.LicenseKey == entry.License.LicenseKey);
                _licenseFile.Licenses.ForEach(e => e.Current = "no");
                entry.Current = "yes";
                _licenseFile.Licenses.Add(entry);
                _manager.LicenseData = _licenseFile;
                // Saving and then reloading means the label and demo flag come from data that
                // passed the manager's load, not from the entry the service returned.
                _manager.SaveLicenseFile();
                _manager.LoadLicenseFile(_manager.LicenseFolder);
                _licenseFile = _manager.LicenseData;
                _isDemo = _manager.IsDemo();
                ShowLicense();
                lblMessage.Text = _isDemo ? "The licence found does not qualify; running as DEMO." : "Licence saved.";
            }
            catch (Exception ex)
            {
                ShowError("LookUp", ex);
            }
        }

        private void Renew()
        {
            try
            {
                GetRenewalURLResponse response = Client().GetRenewalURL(_manager.LicenseKey());
                // On failure the service's message is shown and no page is opened.
                if (response.Success) { _manager.LaunchWebPage(response.RenewalURL); }
                else { lblMessage.Text = response.Message; }
            }
            catch (Exception ex)
            {
                ShowError("Renew", ex);
            }
        }

        private void ShowError(string procedure, Exception ex)
        {
            lblMessage.Text = ex.Message;
            // The name logged is the class name followed by the procedure, for example
            // LicenseManagementDialog.LookUp.
            _manager.WriteGeneralError("LicenseManagementDialog." + procedure, ex.Message);
        }
    }
}
