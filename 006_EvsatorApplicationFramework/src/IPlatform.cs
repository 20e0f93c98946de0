/*
 * Declares a disposable platform with an ID and name, two selection methods and a DataReceived
 * event.
 */
using System;

namespace Evsator.Application.Framework
{
    public interface IPlatform : IDisposable
    {
        int PlatformID { get; }
        string Name { get; }
        void SelectSmartCard();
        void SelectFingerprint();
        event EventHandler<DataEventArgs> DataReceived;
    }
}
