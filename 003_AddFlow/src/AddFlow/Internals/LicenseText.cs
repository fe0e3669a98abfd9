using System.Globalization;

namespace AddFlow.Internals
{
    /// <summary>
    /// Strings the code reads by their offset in a string table that is not part of this code.
    /// Each offset gets an opaque name instead: a fixed prefix followed by the offset. These names
    /// are not the strings of the table; they only give, for instance, each dependency property of
    /// the control a name of its own.
    /// </summary>
    internal static class LicenseText
    {
        private const string NamePrefix = "S";

        internal static string GetString(int offset)
        {
            return NamePrefix + offset.ToString(CultureInfo.InvariantCulture);
        }

        internal static string fi(int offset)
        {
            return GetString(offset);
        }
    }

    /// <summary>
    /// Reads the same string table as LicenseText, with the same opaque names.
    /// </summary>
    internal static class ResourceStrings
    {
        internal static string fi(int offset)
        {
            return LicenseText.GetString(offset);
        }
    }
}
