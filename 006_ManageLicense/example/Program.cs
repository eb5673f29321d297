/*
 * Calls LoadLicenseFile once and afterwards only reads from the manager, so every printed value
 * comes from that single load, including the demo values when nothing qualifies.
 */
using System;
using ManageLicense;

namespace ManageLicenseExample
{
    /// <summary>
    /// Does the host's part with the licence manager: loads license.lic from the folder given and
    /// prints what the licence allows; with "dialog" as second argument, shows the licence dialog.
    /// </summary>
    public static class Program
    {
        /// <summary>
        /// Windows Forms needs a single-threaded apartment thread for the dialog this program can
        /// show.
        /// </summary>
        [STAThread]
        public static int Main(string[] args)
        {
            // Without a folder the program loads nothing and exits with 1.
            if (args.Length < 1)
            {
                Console.WriteLine("usage: ManageLicenseExample.exe <folder> [dialog]");
                return 1;
            }
            melbeDexLicenseManager manager = new melbeDexLicenseManager();
            manager.LoadLicenseFile(args[0]);
            Console.WriteLine("IsDemo: {0}", manager.IsDemo());
            Console.WriteLine("LicensedTo: {0}", manager.LicensedTo());
            Console.WriteLine("LicenseType: {0}", manager.LicenseType());
            Console.WriteLine("LicenseStatus: {0}", manager.LicenseStatus());
            Console.WriteLine("IsActive: {0}", manager.IsActive());
            Console.WriteLine("IsExpired: {0}", manager.IsExpired());
            Console.WriteLine("IsPastCutOffDate: {0}", manager.IsPastCutOffDate());
            Console.WriteLine("eJudgeIsAvailable: {0}", manager.eJudgeIsAvailable());
            Console.WriteLine("InChampRunPeriod: {0}", manager.InChampRunPeriod());
            Console.WriteLine("AvailableRules: {0}", manager.AvailableRules());
            Console.WriteLine("LicenseKey: {0}", manager.LicenseKey());
            Console.WriteLine("LicenseState: {0}", manager.LicenseState());
            Console.WriteLine("ContactName: {0}", manager.ContactName());
            Console.WriteLine("ContactEmail: {0}", manager.ContactEmail());
            Console.WriteLine("MaintenanceEndDate: {0}", manager.MaintenanceEndDate());
            // Any second argument other than exactly "dialog" is ignored.
            if (args.Length > 1 && args[1] == "dialog")
            {
                manager.ShowLicenseDialog();
            }
            return 0;
        }
    }
}
