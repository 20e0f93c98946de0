namespace Evsator.Application.Framework
{
    /// <summary>
    /// A configured fingerprint scanner plug-in: its name, description and assembly file.
    /// </summary>
    public interface IFingerprintScannerConfiguration : IConfiguredDevice
    {
    }
}
