/*
 * Declares the contract for reading, writing and copying configuration, getting options and
 * defaults, and reporting authorization level and report-editing rights.
 */
namespace Fenvalix.Common
{
    public interface IConfigService
    {
        bool WriteConfiguration();
        void CopyConfiguration(string fromPath, string toPath, bool flushFirst);
        bool ReadConfiguration();
        FenvalixOptions GetOptions();
        string GetDefaultCountryName(string countryPreset);
        string GetVersion3Serial();
        string GetVersion3UserName();
        int AuthorizationLevel();
        bool CanEditReports(bool inclStandard);
    }
}
