/*
 * Forwards cardholder registration, suspension and validation to the remote server reached through
 * AppFramework.Init().RemoteCommunications, converting the API's CredentialData into
 * CardholderCredentials on the way. The constructor writes the server address and port into the
 * framework configuration. Every public method except IsPIVI first checks the Registration license
 * option, and each remote call maps failures onto this API's own exception types.
 */
using System;
using System.Collections.Generic;
using Evsator.Application.Framework;

namespace Evsator.PIVCheckAPI
{
	internal class RegistrationManager : IRegistrationManager
	{
		internal RegistrationManager(string ip, int port)
		{
			AppFramework.Init().Configuration.ServerUrl = ip;
			AppFramework.Init().Configuration.ServerPort = port;
		}

		#region IRegistrationManager Members

		public void TestConnection()
		{
			// The license check runs before the try, so a LicenseException reaches the caller
			// unwrapped, while any handshake failure becomes PIVCheckAPIException with the
			// original message.
			VerifyLicense();

			try
			{
				AppFramework.Init().RemoteCommunications.PerformHandshake();
			}
			catch (Exception e)
			{
				throw new PIVCheckAPIException(e.Message);
			}
		}

		/// <summary>
		/// Copies the credential field by field. A null Name leaves CardholderName at its default,
		/// and any status other than Inactive maps to Active. Null Certificates, Fingerprints or
		/// Elements arrays are skipped rather than failing, and each element is stored through Set
		/// under its own name.
		/// </summary>
		private static ICardholderCredentials ConvertCredential(CredentialData credential)
		{
			CardholderCredentials registrationCredential = new CardholderCredentials();

			if (credential.Name != null)
			{
				registrationCredential.CardholderName = credential.Name;
			}

			registrationCredential.CardId = credential.CardID;
			registrationCredential.Status = (credential.Status == CredentialStatus.Inactive) ? Application.Framework.Status.Inactive : Application.Framework.Status.Active;
			registrationCredential.ExpirationDate = credential.Expiration;
			registrationCredential.DateOfBirth = credential.DateOfBirth;
			registrationCredential.Photo = credential.Photo;

			if (credential.Certificates != null)
			{
				foreach (CertificateData certificate in credential.Certificates)
				{
					registrationCredential.Certificates.Add(new Application.Framework.Certificate(certificate.Name, certificate.Data, certificate.Required));
				}
			}

			if (credential.Fingerprints != null)
			{
				foreach (byte[] fingerprint in credential.Fingerprints)
				{
					registrationCredential.FingerprintTemplates.Add(fingerprint);
				}
			}

			if (credential.Elements != null)
			{
				foreach (ElementEntry element in credential.Elements)
				{
					registrationCredential.Set(element.Name, element.Value);
				}
			}

			return registrationCredential;
		}

		public void RegisterCredential(CredentialData credential)
		{
			VerifyLicense();

			try
			{
				AppFramework.Init().RemoteCommunications.SubmitCredentials(ConvertCredential(credential));
			}
			catch (Exception e)
			{
				throw new RegistrationFailedException(e.Message);
			}
		}

		public void SuspendCredential(string cardIdentifier)
		{
			VerifyLicense();

			try
			{
				AppFramework.Init().RemoteCommunications.SuspendCredential(cardIdentifier);
			}
			catch (Exception e)
			{
				throw new SuspensionFailedException(e.Message);
			}
		}

		/// <summary>
		/// Only BlacklistVerificationException is translated, into
		/// BlacklistVerificationFailedException; any other exception propagates unchanged.
		/// </summary>
		public void ValidateCredential(CredentialData credential)
		{
			VerifyLicense();

			try
			{
				AppFramework.Init().RemoteCommunications.ValidateCredentials(ConvertCredential(credential));
			}
			catch (Application.Framework.BlacklistVerificationException e)
			{
				throw new BlacklistVerificationFailedException(e.Message);
			}
		}

		/// <summary>
		/// Builds the API's field list from the server's client configuration. Dropdown fields get
		/// their own options, plus every access right whose PACS equals the field's when DataSource
		/// is "accessrights" in any letter case; the record id becomes the option id. A field with
		/// an empty Name is labelled by its Description, and non-dropdown fields become String with
		/// an empty option list.
		/// </summary>
		public List<IUserField> GetUserFields()
		{
			VerifyLicense();

			IClientConfiguration configuration = AppFramework.Init().RemoteCommunications.GetUserFields();
			List<IUserField> userFields = new List<IUserField>();

			foreach (Application.Framework.IUserField uf in configuration.UserFields)
			{
				List<IUserFieldOption> options = new List<IUserFieldOption>();

				if (uf.FieldType == Application.Framework.UserFieldType.Dropdown)
				{

					foreach (Application.Framework.IUserFieldOption o in uf.Options)
					{
						options.Add(new UserFieldOption(o.Value, o.Description));
					}

					if (uf.DataSource != null)
					{
						switch (uf.DataSource.ToLower())
						{
							case "accessrights":
								foreach (Application.Framework.IAccessRight ar in configuration.AccessRights)
								{
									if (ar.PACS == uf.PACS)
									{
										options.Add(new UserFieldOption(ar.PACSRecordID, ar.Description));
									}
								}
								break;

							default:
								break;
						}
					}
				}

				userFields.Add(new UserField(uf.ID, string.IsNullOrEmpty(uf.Name) ? uf.Description : uf.Name,
												   uf.FieldType == Application.Framework.UserFieldType.Dropdown ? UserFieldType.Dropdown : UserFieldType.String,
												   options));
			}

			return userFields;
		}

		/// <summary>
		/// Needs no license check; the result depends only on the CardType that
		/// CardholderCredentials reports for the converted data.
		/// </summary>
		public bool IsPIVI(CredentialData credential)
		{
			return ConvertCredential(credential).CardType == Application.Framework.CardType.PIVI;
		}

		private static void VerifyLicense()
		{
			if (!AppFramework.Init().LicenseController.Options[Application.Framework.LicenseOptions.Registration])
				throw new LicenseException("Not licensed for Registration");
		}
		#endregion
	}
}
