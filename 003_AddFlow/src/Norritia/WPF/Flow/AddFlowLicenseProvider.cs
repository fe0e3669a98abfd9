/*
 * Plugs a key check into the licence-file provider of System.ComponentModel. IsKeyValid stores the
 * key it is given and returns false for null; for any other key it defers to LicenseValidator.rk,
 * which refuses every key. GetKey hands back the stored key. The static LicenseHead is compared
 * with the strings returned by LicenseText.fi to tell the edition.
 */
using System;
using System.ComponentModel;

namespace Norritia.WPF.Flow
{
    public class AddFlowLicenseProvider : LicFileLicenseProvider
    {
        #region Fields

        private const string StandardPrefix = "AW2S";
        private const string ProfessionalPrefix = "AW2P";

        private string licenseKey;

        private static string licenseHead;
        #endregion

        #region Constructors

        public AddFlowLicenseProvider()
        {
        }

        #endregion

        #region LicenseProvider Members

        /// <summary>
        /// Static, so one value is shared by every provider instance and by both edition checks.
        /// </summary>
        internal static string LicenseHead
        {
            get
            {
                return licenseHead;
            }
            set
            {
                licenseHead = value;
            }
        }

        public static bool IsLicensePro()
        {
            return LicenseHead == global::AddFlow.Internals.LicenseText.fi(1591);
        }

        public static bool IsLicenseStd()
        {
            return LicenseHead == global::AddFlow.Internals.LicenseText.fi(1600);
        }
        #endregion

        #region LicFileLicenseProvider overrides

        protected override bool IsKeyValid(string key, Type type)
        {
            // The key is stored before the null check, so GetKey returns the last key passed in,
            // even when it is null or rejected.
            licenseKey = key;
            if (key == null)
            {
                return false;
            }

            return global::AddFlow.Internals.LicenseValidator.rk(key);
        }

        protected override string GetKey(Type type)
        {
            return licenseKey;
        }

        #endregion

        #region Internals

        /// <summary>
        /// Runs the same check as IsKeyValid, without storing the key.
        /// </summary>
        internal static bool ValidateKey(string key)
        {
            return global::AddFlow.Internals.LicenseValidator.rk(key);
        }

        #endregion
    }
}
