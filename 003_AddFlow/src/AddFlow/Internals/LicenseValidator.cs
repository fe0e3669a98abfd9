using System.Windows;

namespace AddFlow.Internals
{
    /// <summary>
    /// Checks a licence key. The key format and its check are not part of this code, so no key is
    /// accepted: the control always runs unlicensed.
    /// </summary>
    internal class LicenseValidator
    {
        /// <summary>
        /// Refuses every key.
        /// </summary>
        internal static bool IsValid(string key)
        {
            return false;
        }

        /// <summary>
        /// The check AddFlowLicenseProvider calls; the same as IsValid.
        /// </summary>
        internal static bool rk(string key)
        {
            return IsValid(key);
        }
    }
}
