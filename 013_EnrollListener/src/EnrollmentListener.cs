using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Xml;
using System.Xml.Linq;

namespace EnrollListener
{
	public delegate void PersonInfoEventHandler(int iClient, IPersonInfo person);
	public delegate void CardInfoEventHandler(int iClient, ICardInfo cardinfo);

	/// <summary>
	/// TCP server for the enrolment stations and the access-control connector. Each message, both
	/// ways, is one UTF-8 XML element followed by a NUL byte. Requests are named Enrollment,
	/// ValidateCertification, UpdateCerts (children named after IPersonInfo's members; a UDF as
	/// &lt;Agency fieldNo="n"&gt;value&lt;/Agency&gt;; byte[] as base64) and FRTCChecks (children
	/// named after ICardInfo's members).
	/// </summary>
	public class EnrollmentListener
	{
		private readonly string _IP;
		private readonly int _Port;
		private TcpListener _Listener;
		private volatile bool _Open;

		public event PersonInfoEventHandler OnEnrollment;
		public event PersonInfoEventHandler OnValidateCertification;
		public event PersonInfoEventHandler OnUpdateCerts;
		public event CardInfoEventHandler OnFRTCChecks;

		public EnrollmentListener(string sIP, int iPort)
		{
			_IP = sIP;
			_Port = iPort;
		}

		public void Open()
		{
			IPAddress oAddress = string.IsNullOrEmpty(_IP) ? IPAddress.Any : IPAddress.Parse(_IP);
			_Listener = new TcpListener(oAddress, _Port);
			_Listener.Start();
			_Open = true;
			new Thread(AcceptLoop) { IsBackground = true, Name = "EnrollListener accept" }.Start();
			Logger.ClientLogger.InfoFormat("Listening on {0}:{1}", oAddress, _Port);
		}

		public void Close()
		{
			_Open = false;
			if (_Listener != null)
				_Listener.Stop();
			ConnectionHandler.RemoveAllConnections();
		}

		private void AcceptLoop()
		{
			while (_Open)
			{
				Socket oSocket;
				try
				{
					oSocket = _Listener.AcceptSocket();
				}
				catch (Exception ex)
				{
					if (_Open)
						Logger.ClientLogger.ErrorFormat("Accept failed: {0}", ex.Message);
					return;
				}
				ClientConnection oConnection = new ClientConnection(oSocket);
				ConnectionHandler.AddConnection(oConnection);
				Logger.ClientLogger.InfoFormat("Connection from {0} accepted as client {1}.", oConnection.GetClientSrcInfo, oConnection.ClientIndex);
				new Thread(() => ReceiveLoop(oConnection)) { IsBackground = true }.Start();
			}
		}

		private void ReceiveLoop(ClientConnection oConnection)
		{
			ClientState oState = new ClientState(oConnection.ClientSocket, new byte[8192]);
			try
			{
				int iRead;
				while ((iRead = oState.Socket.Receive(oState.ByteBuffer)) > 0)
				{
					oState.AddTotalBytes(iRead);
					oState.AppendData(iRead);
					int iEnd;
					while ((iEnd = Array.IndexOf(oState.BytesRetrieved, (byte)0)) >= 0)
					{
						string sMessage = Encoding.UTF8.GetString(oState.BytesRetrieved, 0, iEnd);
						oState.RemoveData(iEnd + 1);
						Dispatch(oConnection.ClientIndex, sMessage);
					}
				}
			}
			catch (Exception ex)
			{
				if (_Open)
					Logger.ClientLogger.ErrorFormat("Receive from {0} failed: {1}", oConnection.GetClientSrcInfo, ex.Message);
			}
			ConnectionHandler.RemoveConnection(oConnection.GetClientSrcInfo);
		}

		private void Dispatch(int iClient, string sMessage)
		{
			try
			{
				XElement oRequest = XElement.Parse(sMessage);
				switch (oRequest.Name.LocalName)
				{
					case "Enrollment":
						OnEnrollment?.Invoke(iClient, Fill(new PersonInfo(), oRequest));
						break;
					case "ValidateCertification":
						OnValidateCertification?.Invoke(iClient, Fill(new PersonInfo(), oRequest));
						break;
					case "UpdateCerts":
						OnUpdateCerts?.Invoke(iClient, Fill(new PersonInfo(), oRequest));
						break;
					case "FRTCChecks":
						OnFRTCChecks?.Invoke(iClient, Fill(new CardInfo(), oRequest));
						break;
					default:
						Logger.ClientLogger.ErrorFormat("Unknown request '{0}' from client {1}", oRequest.Name.LocalName, iClient);
						break;
				}
			}
			catch (Exception ex)
			{
				Logger.ClientLogger.ErrorFormat("Request from client {0} failed: {1}", iClient, ex.Message);
			}
		}

		private static T Fill<T>(T oTarget, XElement oRequest)
		{
			foreach (XElement oField in oRequest.Elements())
			{
				PropertyInfo oProperty = typeof(T).GetProperty(oField.Name.LocalName);
				if (oProperty == null)
					continue;
				Type oType = oProperty.PropertyType;
				object oValue;
				if (oType == typeof(IUserDefinedField))
					oValue = new UserDefinedField { Value = oField.Value, FieldNo = (int?)oField.Attribute("fieldNo") ?? 0 };
				else if (oType == typeof(byte[]))
					oValue = Convert.FromBase64String(oField.Value);
				else if (oType == typeof(bool))
					oValue = XmlConvert.ToBoolean(oField.Value);
				else if (oType == typeof(int))
					oValue = XmlConvert.ToInt32(oField.Value);
				else
					oValue = oField.Value;
				oProperty.SetValue(oTarget, oValue, null);
			}
			return oTarget;
		}

		public void SendCertificateResponse(int iClient, IPersonInfo person, bool fIsEmployeeId, CertificateStatus ePivCertStatus, CertificateStatus eCardCertStatus, string sMessage)
		{
			Send(iClient, Reply("CertificateResponse", person, new XElement("IsEmployeeId", fIsEmployeeId),
				new XElement("PivCertStatus", ePivCertStatus), new XElement("CardCertStatus", eCardCertStatus), new XElement("Message", sMessage)));
		}

		public void SendUpdateCertsResponse(int iClient, IPersonInfo person, bool fPivCertUpdated, bool fCardCertUpdated, bool fUpdateError, string sMessage)
		{
			Send(iClient, Reply("UpdateCertsResponse", person, new XElement("PivCertUpdated", fPivCertUpdated),
				new XElement("CardCertUpdated", fCardCertUpdated), new XElement("UpdateError", fUpdateError), new XElement("Message", sMessage)));
		}

		public void SendEnrollmentResponse(int iClient, IPersonInfo person, bool fEnrolled, CertificateStatus ePivCertStatus, CertificateStatus eCardCertStatus, string sMessage)
		{
			Send(iClient, Reply("EnrollmentResponse", person, new XElement("Enrolled", fEnrolled),
				new XElement("PivCertStatus", ePivCertStatus), new XElement("CardCertStatus", eCardCertStatus), new XElement("Message", sMessage)));
		}

		public void SendFRTCChecksResponse(int iClient, string sRequestId, string sException, string sResponseXml)
		{
			Send(iClient, new XElement("FRTCChecksResponse", new XElement("RequestId", sRequestId),
				new XElement("Exception", sException), new XElement("ServerResponse", sResponseXml)));
		}

		public void ForwardNornetroTransaction(string sTransactionXml)
		{
			ConnectionHandler.SendToAll(new XElement("NornetroTransaction", sTransactionXml).ToString(SaveOptions.DisableFormatting) + "\0");
		}

		public void ForwardDalriVexTransaction(string sTransactionXml)
		{
			ConnectionHandler.SendToAll(new XElement("DalriVexTransaction", sTransactionXml).ToString(SaveOptions.DisableFormatting) + "\0");
		}

		private static XElement Reply(string sName, IPersonInfo person, params XElement[] arrFields)
		{
			XElement oReply = new XElement(sName);
			if (person != null)
				oReply.Add(new XElement("FirstName", person.FirstName), new XElement("LastName", person.LastName), new XElement("GUID", person.GUID));
			oReply.Add(arrFields);
			return oReply;
		}

		private static void Send(int iClient, XElement oReply)
		{
			string sKey = ConnectionHandler.ClientIndices[iClient] as string;
			ClientConnection oConnection;
			if (sKey == null || !ConnectionHandler.ActiveConnections.TryGetValue(sKey, out oConnection))
				throw new InvalidOperationException("Client " + iClient + " is not connected");
			ConnectionHandler.SendMessage(oConnection, Encoding.UTF8.GetBytes(oReply.ToString(SaveOptions.DisableFormatting) + "\0"));
		}
	}
}
