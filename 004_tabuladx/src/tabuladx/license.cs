/*
 * Decides whether a license key is valid and which document limit applies, asking an external
 * license manager up to three times with different product definitions. Two fixed keys return
 * false before the manager is used, as the trial and free editions. The result is reported three
 * ways: the return value, the keyMessage text, and the static maxDocs and hasLimit fields, which
 * are shared process-wide and keep whatever the last call set.
 */
using System;
using System.Web;
using IsLicense40;

namespace tabuladx
{
    public class license
    {
        protected static readonly int TabulaDXId = 14;
        protected static readonly string TabulaDXName = "Tabula DX";
        protected static readonly int TabulaMajorVersion = 1;
        protected static readonly int TabulaMinorVersion = 0;

        protected static readonly string TabulaDXEcryptionKey = "LICENSE_ENCRYPTION_KEY_PLACEHOLDER";
        protected static readonly string TabulaDXPersistenceKey_Unlimited = "PERSISTENCE_KEY_UNLIMITED_PLACEHOLDER";
        protected static readonly string TabulaDXPersistenceKey_3000 = "PERSISTENCE_KEY_3000_PLACEHOLDER";
        protected static readonly string TabulaDXPersistenceKey_50000 = "PERSISTENCE_KEY_50000_PLACEHOLDER";

        
        /// <summary>
        /// Start at a 1,000-document limit; only KeyValidate changes these, and the search page
        /// reads both.
        /// </summary>
        public static int maxDocs = 1000;
        public static bool hasLimit = true;
        



        // Main routine to allow testing of license
        public static bool KeyValidate(string licenseKey, ref string keyMessage)
        {
            bool isValid = false;
            string sEmailInfo = String.Empty;
            int status=0;

            // These two keys return before the license manager is created and leave maxDocs and
            // hasLimit unchanged.
            if (licenseKey == "TABULADXTRIAL")
            {
                keyMessage = "Tabula DX Trial License";
                return false;
                
            }
            if (licenseKey == "TABULADXFREEEDITION")
            {
                keyMessage = "Tabula DX Free Edition (1,000 Document Limit)";
                return false;
           
            }


            IsLicenseMgrClass oLicMgr = new IsLicenseMgrClass();

            // First attempt uses the unlimited product definition.
            oLicMgr.DefineProduct(TabulaDXId, TabulaDXName, TabulaMajorVersion, TabulaMinorVersion, TabulaDXEcryptionKey, TabulaDXPersistenceKey_Unlimited);

            sEmailInfo = oLicMgr.ValidateLicense(licenseKey);
            status = oLicMgr.GetStatus();

            // The status is a set of flags, tested through IsTrue.
            if (IsTrue(status, (int)ELicenseValidateResult.LIC_VALIDATE_OK))
            {
                isValid = true;
                // License Ok!
                keyMessage = "Tabula DX Permanent License (Unlimited Documents)";
                hasLimit = false;
            }
            else
            {
                // over here if the result is not true
                if (IsTrue(status, (int)ELicenseValidateResult.LIC_VALIDATE_INVALID_PRODUCT_VERSION))
                {
                    // An invalid-version status splits on expiry: an expired key keeps a
                    // 1,000-document limit, otherwise the key counts as an unlimited temporary
                    // license.
                    if (IsTrue(status, (int)ELicenseValidateResult.LIC_VALIDATE_EXPIRED))
                    {
                        isValid = false;
                        // License Not Ok!
                        keyMessage = "Tabula DX Temporary License (EXPIRED)";
                        hasLimit = true;
                        maxDocs = 1000;
                    }
                    else
                    {
                        isValid = true;
                        keyMessage = "Tabula DX Temporary License (Unlimited Documents)";
                        hasLimit = false;
                    }
                    
                }
                else
                {
                    // The second and third attempts redefine the product with the encryption key
                    // plus a suffix; a match sets maxDocs but leaves hasLimit as it was.
                    oLicMgr.DefineProduct(TabulaDXId, TabulaDXName, TabulaMajorVersion, TabulaMinorVersion, TabulaDXEcryptionKey + "50000", TabulaDXPersistenceKey_50000);
                    sEmailInfo = oLicMgr.ValidateLicense(licenseKey);
                    status = oLicMgr.GetStatus();

                    if (IsTrue(status, (int)ELicenseValidateResult.LIC_VALIDATE_OK))
                    {
                        isValid = true;
                        // License Ok!
                        keyMessage = "Tabula DX Permanent License (50,000 Documents)";
                        maxDocs = 50000;
                    }
                    else
                    {
                        oLicMgr.DefineProduct(TabulaDXId, TabulaDXName, TabulaMajorVersion, TabulaMinorVersion, TabulaDXEcryptionKey + "3000", TabulaDXPersistenceKey_50000);
                        sEmailInfo = oLicMgr.ValidateLicense(licenseKey);
                        status = oLicMgr.GetStatus();
                        // If this last attempt also fails, keyMessage takes the text that
                        // ValidateLicense returned on it.
                        if (IsTrue(status, (int)ELicenseValidateResult.LIC_VALIDATE_OK))
                        {
                            isValid = true;
                            // License Ok!
                            keyMessage = "Tabula DX Permanent License (3,000 Documents)";
                            maxDocs = 3000;
                        }
                        else
                            keyMessage = sEmailInfo;
                    }
                }
                
            }

            return isValid;
        }



        /// <summary>
        /// Returns true when the bits of one value are all contained in the other. For status 6 and
        /// flag 2, 6 &amp; 2 = 2 equals the flag, so the result is true; for status 1 and flag 2
        /// the AND is 0 and matches neither, so false. A status of 0 gives 0 and so matches any
        /// flag.
        /// </summary>
        private static bool IsTrue(int nVal1, int nVal2)
        {
            if (((nVal1 & nVal2) != nVal1) && ((nVal1 & nVal2) != nVal2))
            {
                return (false);
            }
            else
                return true;
        }


    }
}
