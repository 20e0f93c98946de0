using System;

namespace Evsator.Application.Framework
{
  /// <summary>
  /// Provides parameters needed for SendEvents
  /// </summary>
  public class SendEventContext : ISendEventContext
  {
    #region Private Members
    private string deviceDescription = string.Empty;
    private string systemId = string.Empty;
    private string pacsCardNumber = string.Empty;
    private string pacsEventDescription = string.Empty;
    private DateTime timestamp = DateTime.Now;
    private IAuditSession auditSession;
    private PACSEvents pacsEvent;
    #endregion

    // for easier debugging 
    public override string ToString() {
      return new System.Text.StringBuilder(100)
        .Append(typeof(SendEventContext).Name)
        .Append(" { ")
        .Append("AuditSession=").Append(auditSession)
        .Append(", ")
        .Append("DeviceDescription=").Append(deviceDescription)
        .Append(", ")
        .Append("SystemId=").Append(systemId)
        .Append(", ")
        .Append("PacsCardNumber=").Append(pacsCardNumber)
        .Append(", ")
        .Append("PacsEvent=").Append(pacsEvent)
        .Append(", ")
        .Append("Timestamp=").Append(timestamp)
        .Append(" }")
        .ToString();
    }

    #region ISendEventContext Members

    /// <summary>
    /// AuditSession parameter for SendEvent
    /// </summary>
    public IAuditSession AuditSession
    {
      get {
          return this.auditSession;
      }
      set {
          this.auditSession = value;
      }
    }

    /// <summary>
    /// DeviceDescription parameter for SendEvent
    /// </summary>
    public string DeviceDescription
    {
      get { return deviceDescription; }
      set { deviceDescription = (value??"").Trim(); }
    }

    /// <summary>
    /// SystemId parameter for SendEvent
    /// </summary>
    public string SystemId
    {
      get { return systemId; }
      set { systemId = (value ?? "").Trim(); }
    }

    /// <summary>
    /// PacsCardNumber parameter for SendEvent
    /// </summary>
    public string PacsCardNumber
    {
      get { return pacsCardNumber; }
      set { pacsCardNumber = (value ?? "").Trim(); }
    }

    /// <summary>
    /// PacsEventDescription parameter for SendEvent
    /// </summary>
    public string PacsEventDescription
    {
      get { return pacsEventDescription; }
      set { pacsEventDescription = (value ?? "").Trim(); }
    }

    /// <summary>
    /// PacsEvent parameter for SendEvent
    /// </summary>
    public PACSEvents PacsEvent
    {
      get { return pacsEvent; }
      set { pacsEvent = value; }
    }

    /// <summary>
    /// Timestamp parameter for SendEvent
    /// </summary>
    public DateTime Timestamp
    {
      get { return this.timestamp; }
      set { this.timestamp = value; }
    }

    #endregion
  }
}
