/*
 * Carries one option as a title, an integer value and a description, with no logic.
 */
namespace libPrivifen
{
    public class ConfigOptions
    {
        public ConfigOptions() { }

        #region column properties
        public string colTitle { get; set; }
        public int colValue { get; set; }
        public string colDescription { get; set; }
        #endregion
    }
}
