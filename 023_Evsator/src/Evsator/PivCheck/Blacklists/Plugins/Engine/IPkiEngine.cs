/*
 * Defines a disposable engine that turns a validation context into a result; Type reports which
 * engine kind it is.
 */
using System;

namespace Evsator.PivCheck.Blacklists.Plugins.Engine
{
    public interface IPkiEngine : IDisposable
    {
        PkiEngineType Type { get; }
        ICertValidationResult ValidateCertificateChain(ICertValidationContext context);
    }

    public enum PkiEngineType
    {
        BouncyCastle,
        Capi,
        CapiMobile,
        Rsa
    }
}
