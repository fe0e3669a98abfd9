using System.Windows;

namespace AddFlow.Internals
{
    /// <summary>
    /// rk is called from AddFlowLicenseProvider but is not declared in this class body.
    /// </summary>
    internal class LicenseValidator
    {
    }
}
