// Stand-in for the IsLicense40 licence manager (COM): there is no licence server here,
// so every key is refused with a status that is neither OK nor a product version match.
namespace IsLicense40
{
    public enum ELicenseValidateResult
    {
        LIC_VALIDATE_OK = 1,
        LIC_VALIDATE_INVALID_PRODUCT_VERSION = 2,
        LIC_VALIDATE_EXPIRED = 4,
        LIC_VALIDATE_INVALID = 8
    }

    public class IsLicenseMgrClass
    {
        public void DefineProduct(int id, string name, int major, int minor, string encryptionKey, string persistenceKey) { }

        public string ValidateLicense(string licenseKey)
        {
            return "Licence key refused: no licence server is available";
        }

        public int GetStatus()
        {
            return (int)ELicenseValidateResult.LIC_VALIDATE_INVALID;
        }
    }
}
