using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Evsator.Application.Framework;
using log4net;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.X509;

namespace Evsator.Commons.SmartCards
{
	/// <summary>
	///     Smart card reader wrapper.
	/// </summary>
	public class SmartcardReader : ISmartcardReader, IDisposable
	{
		private static readonly ILog logger = LogManager.GetLogger(typeof(SmartcardReader));

		/// <summary>
		/// Static and keyed by reader name, so the result is shared by all instances and probed
		/// only once per reader. A failed probe is cached as false.
		/// </summary>
		private static readonly Dictionary< string, bool > _providesPin = new Dictionary< string, bool >();

		/// <summary>
		///     The card context, used to communication with Windows and the smart card reader.
		/// </summary>
		private readonly ICardContext cardContext;

		private string name = "Smart Card Reader";

		#region Constructors and Destructors

		/// <summary>
		///     Constructs a new smart card reader wrapper.
		/// </summary>
		public SmartcardReader()
		{
			// If no context can be created, cardContext stays null. Acquire then throws,
			// GetReaders returns an empty list, and ReadCard returns an empty dictionary.
			try
			{
				this.cardContext = new CardContextFactory( ).EstablishContext();

				this.cardContext.CardInserted += ( sender, e ) =>
				{
					if ( this.CardInserted != null )
					{
						// Name is not being populated when a card is inserted.
						// For now, we're going to assume that we only care if a card
						// is inserted in the reader we care about or we are interested
						// in all readers (empty name).
						if ( e.ReaderName == this.name ||
						     this.name    == string.Empty )
						{
							this.CardInserted( this, e );
						}
					}
				};

				this.cardContext.CardRemoved += ( sender, e ) =>
				{
					if ( this.CardRemoved != null )
					{
						if ( e.ReaderName == this.name || this.name == string.Empty )
						{
							this.CardRemoved( this, e );
						}
					}
				};
			}
			catch ( CardContextException )
			{
				logger.WarnFormat( "Unable to establish a new context handle, this is probably because no smart card reader exists on this system." );
			}
		}

		#endregion

		#region Events

		/// <summary>
		///     An event that is raised when a card is inserted.
		/// </summary>
		public event EventHandler CardInserted;

		/// <summary>
		///     An event that is raised when a card is removed.
		/// </summary>
		public event EventHandler CardRemoved;

		#endregion

		#region Public Properties

		/// <summary>
		///     The name of the reader to use for acquiring cardholder credentials.
		/// </summary>
		public string Name
		{
			get
			{
				return this.name;
			}

			set
			{
				this.name = value;

				// Attempting to create a connection on every access is ineffecient (10ms of effort or more).
				if ( !String.IsNullOrEmpty( name ) )
				{
				    logger.DebugFormat( "Reader {0} does {1}have a PIN pad.", name, ProvidesPin ? "" : "not " );
				}
			}
		}

		/// <summary>
		///     Reads the specified card elements.
		/// </summary>
		/// <param name="readerName"></param>
		/// <param name="elements"></param>
		public Dictionary<string, object> ReadCard(string readerName, ICollection<string> elements)
		{
			// Only names listed in elements are read, keyed as "<card type>.<element name>". Any
			// failure ends the read early and returns whatever was collected so far.
			var data = new Dictionary< string, object>();

			try
			{
				using ( var card = this.cardContext.Connect( readerName, CardShareTypes.Shared, CardProtocols.Tx ) )
				{
					// Create a new data model
					var dataModel = DataModelFactory.GetDesFireDataModel( card );

					// Traverse the card layout
					foreach (Container container in dataModel.CardLayout.Containers)
					{
						foreach (Element element in container.Elements)
						{
							// The full element name
							string fullElementName = dataModel.CardLayout.GetFullElementName(element);

							string fullyQualifiedName = dataModel.CardLayout.Type + (string.IsNullOrEmpty(fullElementName) ? "" : ".") + fullElementName;

							// The full, fully qualified element name
							if (elements.Contains(fullyQualifiedName))
							{
								// Retrieve the value
								data[ fullyQualifiedName ] = dataModel.GetValue( element );
							}
						}
					}
				}
			}
			catch ( Exception e )
			{
				logger.DebugFormat( "Caught exception during CardRead: {0}", e.Message );
			}

			// We're done.			
			return data;
		}

		/// <summary>
		///     Gets a value indicating whether [provides pin].
		/// </summary>
		/// <value><c>true</c> if [provides pin]; otherwise, <c>false</c>.</value>
		public bool ProvidesPin
		{
			get
			{
			    lock ( _providesPin )
			    {
			        if (!_providesPin.ContainsKey(name))
			        {
			            try
			            {
			                using ( var card = cardContext.Connect( name, CardShareTypes.Direct, CardProtocols.Optimal ) )
			                {
			                    _providesPin[ name ] = card.ProvidesPinPad;
			                }
			            }
                        catch ( Exception e )
                        {
                            logger.ErrorFormat("Error detecting SPE capabilities of reader: {0}", e.Message );
                            _providesPin[ name ] = false;
                        }
			        }

			        return _providesPin[ name ];
			    }
			}
		}

		/// <summary>
		/// Called only after a failed PIN so the audit session still gets a card ID and expiry. It
		/// does nothing when the session already has an ID or the card is not PIV.
		/// </summary>
		private static void ReadChuid( IDataModel dataModel, IAuditSession session, CardholderCredentials chc )
		{
			// No need to this if we already have the @FASC.
			if ( !String.IsNullOrEmpty( session.Fascn ) ) return;

			// We are going to manually read the CHUID, but only for PIV.
			var pivDataModel = dataModel as PivDataModel;

			if ( pivDataModel == null ) return;

			logger.DebugFormat( "PIN was invalid, attempting to read CHUID for auditing purposes..." );

			dataModel.Container = dataModel.CardLayout.GetContainerByName( "CHUID" );

			var guid = "";

			foreach ( var element in dataModel.Container.Elements )
			{
				switch ( element.Name )
				{
					case "FASC-N":
						chc.CardId = dataModel.GetValue( element ).ToString();
						break;

					case "GUID":
						guid = dataModel.GetValue( element ).ToString();
						break;

					case "Expiration Date":
						chc.ExpirationDate = ( DateTime )dataModel.GetValue( element );
						break;
				}
			}

			// IDs starting with fourteen 9s are replaced by the GUID, the same rule Acquire
			// applies to PIV-I cards.
			if ( chc.CardId.StartsWith( "99999999999999" ) )
			{
				chc.CardId = guid;
			}

			// Record the values
			session.Fascn          = chc.CardId;
			session.CardExpiration = chc.ExpirationDate;

			pivDataModel.VerifyChuid();

			session.ValidChuid      = ChuidResults.None;
			session.VerificationTime = DateTime.Now;
		}

		#endregion

		#region Interface Implementations

		/// <summary>
		/// Reads every element allowed by the PIN state into the credentials, verifies the card,
		/// and records ID, name, expiry and results on the session. A failed PIN or failed
		/// authentication throws after recording its reason on the session.
		/// </summary>
		public ICardholderCredentials Acquire(string PIN, bool usePin, bool useFips140, IAuditSession session, ISmartcardProgress progress)
		{
			// We do not have a connection to a card provider.
			if ( cardContext == null )
			{
				logger.ErrorFormat( "Cannot acquire smart card data without a reader." );
				throw new NullReferenceException( "Cannot acquire smart card data without a reader." );
			}

			logger.Debug( "Acquiring smart card data..." );
			logger.DebugFormat( "FIPS140: {0}", useFips140 );

			// Stuff that we're going to retrieve
			var chc = new CardholderCredentials();

			using ( var card = cardContext.Connect(name, CardShareTypes.Shared, CardProtocols.Tx ) )
			{
				card.BeginTransaction();

				// Create the token data model based upon the provided ATR
				var dataModel = DataModelFactory.GetDataModel( card, null );

				if ( dataModel == null )
				{
					throw new UnknownCardTypeException();
				}

				logger.DebugFormat( "PIN is{0} null.", PIN == null ? "" : " not" );
				logger.DebugFormat( "UsePin is {0}", usePin );
				logger.DebugFormat( "Using data model {0}.", dataModel.GetType() );

				// If the caller has requested credentials with a PIN, unlock them
				// note that it possible for them to request credentials without a
				// unlocking the card first, in the case where they do not intend
				// to access elements that require the PIN for authentication (for
				// example, a fingerprint template).
				bool providesPin = card.ProvidesPinPad;

				if ( usePin )
				{
					// This is the negation of UseGlobalPin and is passed as VerifyPin's argument.
					// Non-PIV cards always pass false.
					bool global = (dataModel is PivDataModel) ? !((PivDataModel)dataModel).UseGlobalPin : false;

					if ( providesPin )
					{
						using ( var box = new SpeMessageBox() )
						{
							box.Show();
							box.Refresh();
							box.Update();

							// -1 means the pin pad accepted the PIN and -2 means the user
							// cancelled. Any other value is a failure code that is carried in
							// InvalidPinException.
							int res = card.VerifyPin( global );

							// Cancelled.
							if ( res == -2 )
							{
								chc.Set( "SPECancelled", true );
								// A cancel continues without the PIN, so PIN-protected containers
								// are skipped below instead of failing.
								usePin = false;
							}
							else if ( res != -1 )
							{
								ReadChuid( dataModel, session, chc );
								throw new InvalidPinException( res );
							}
						}
					}
					else
					{
						int result = dataModel.Unlock( PIN );

						logger.DebugFormat( "Unlock result: {0}.", result );

						// Failed, bail.
						if ( result != -1 )
						{
							ReadChuid( dataModel, session, chc );
							throw new InvalidPinException( result );
						}
					}
				}

				// Find the credential type
				chc.CardType = ( CardType )Enum.Parse( typeof( CardType ), dataModel.CardLayout.Type, true );

				logger.DebugFormat("Using card type {0}.", chc.CardType);

				// Collect the containers that we're ignoring because we didn't unlock the card
				var containersIgnoring = new List<string>();

				foreach (var container in dataModel.CardLayout.Containers)
				{
					if (!usePin && container.RequiresPin)
					{
						containersIgnoring.Add(container.Name);
					}
				}

				// Calculate the total number of reading steps
				int steps = 2;

				foreach (var container in dataModel.CardLayout.Containers)
				{
					if (!containersIgnoring.Contains(container.Name))
					{
						steps += container.Elements.Count;
					}
				}

				progress.BeginCardRetrieval("Reading data from smart card...", steps);

				// Traverse the card layout
				foreach (var container in dataModel.CardLayout.Containers)
				{
					if (containersIgnoring.Contains(container.Name))
					{
						// empty certificates
						foreach (var element in container.Elements)
						{
							// Skipped elements still get the converter's result for an empty
							// array, so their keys exist in the credentials. The converters above
							// return empty or null for that input.
							chc.Set(dataModel.CardLayout.GetFullElementName(element), element.DataConverter.Convert(new byte[0]));
						}
						continue;
					}

					foreach (var element in container.Elements)
					{
						// The full element name
						string fullElementName = dataModel.CardLayout.GetFullElementName(element);

						try
						{
							// Retrieve the value
							object data = dataModel.GetValue(element);

							// Set the data (calling set arguments which will be called by .Get<X> later)
							chc.Set(fullElementName, data);

							// Initialize known data model properties
							InitializeCredentialProperties(chc, dataModel.CardLayout.GetElementsContainer(element).Name, element, data);
						}
						catch (ApduException e)
						{
							logger.WarnFormat("Unable to read from container {0}: {1}.", container.Name, e.Response.ReturnCode);
						}
						catch (System.IO.EndOfStreamException)
						{
							logger.WarnFormat("Caught EndOfStreamException on element {0} (probably caused by invalid CBEFF data).", fullElementName);
						}

						// Report on progress
						progress.CardRetrievalStep(string.Format("Read {0} card element.", fullElementName));
					}
				}

				// special case for PIV-I cards
				if (dataModel is PivDataModel && chc.CardId != null && chc.CardId.StartsWith("99999999999999"))
				{
					logger.DebugFormat("Detected PIV-I card.");
					chc.CardType = CardType.PivI;
					chc.CardId = chc.Get<string>( "CHUID.GUID" );
				}

				// record the @FASC
				session.Fascn          = chc.CardId;
				session.CardHolderName = chc.CardholderName;
				session.CardExpiration = chc.ExpirationDate;

				// If the user unlocked the card, we must attempt to authenticate and as many
				// of the sample applets don't support re-authentication in a single session
				// (the act of authentication appearantly changes the applets state from UNLOCKED
				// to LOCKED), we must skip this step if the PIN didn't get verified.
				if (usePin)
				{
					progress.CardRetrievalStep("Verifying card authenticity...");

					try
					{
						dataModel.Authenticate();

						session.ValidChuid = ChuidResults.None;

						// Hack:  When the PIN was passed in, try to acquire the authentication certificate key.
						var pivDataModel = dataModel as PivDataModel;
						if (pivDataModel != null)
						{
							// Certificates are named after their container in
							// InitializeCredentialProperties, which is why this name match finds
							// the authentication certificate.
							foreach (ICertificate cert in chc.Certificates)
							{
								if (cert.Name == "X.509 Certificate for Card Authentication")
								{
									pivDataModel.UsePivAuthCert     = false;
									pivDataModel.AuthenticationCert = cert.Content;
									pivDataModel.VerifyCard();
									break;
								}
							}
						}

						session.VerificationTime = DateTime.Now;
					}
					catch (Exception e)
					{
						session.Description = "Non-authentic card: " + e.Message;

						throw;
					}
				}
				else
				{
					// Without a PIN, PIV cards are authenticated with the card authentication
					// certificate if one was read. Otherwise secure messaging and the CHUID
					// signature are checked.
					var pivDataModel = dataModel as PivDataModel;

					if (pivDataModel != null)
					{
						// Pull the authentication certificate down from the card, see if possible.
						byte[] authCertBytes = null;

						foreach ( ICertificate cert in chc.Certificates)
						{
							if (cert.Name == "X.509 Certificate for Card Authentication")
							{
								authCertBytes = cert.Content;
							}
						}

						if ( authCertBytes != null )
						{
							// Note: These values must be set for this to work!
							pivDataModel.UsePivAuthCert     = false;
							pivDataModel.AuthenticationCert = authCertBytes;

							progress.CardRetrievalStep("Verifying card authenticity...");

							try
							{
								dataModel.Authenticate();

								session.ValidChuid = ChuidResults.None;
							}
							catch (Exception e)
							{
								session.Description = "Non-authentic card: " + e.Message;

								throw;
							}
						}
						else
						{
							try
							{
								pivDataModel.VerifySecureMessaging();
							}
							catch (Exception e)
							{
								session.Description = "Failed to setup Secure Messaging: " + e.Message;

								throw;
							}

							try
							{
								pivDataModel.VerifyChuid();
								session.ValidChuid = ChuidResults.None;
							}
							catch (Exception e)
							{
								// Record the failed CHUID verification before giving up.
								session.ValidChuid = ChuidResults.BadSignature;
								session.Description = "Invalid CHUID: " + e.Message;

								throw;
							}
						}

						session.VerificationTime = DateTime.Now;
					}
				}

				// Some applets don't have the concept of certificates at all, these can store
				// certificates in an arbitrary format inside containers.  This block of code
				// will pull them out and place them in the standard location.
				foreach ( KeyValuePair<string, byte[]> pair in dataModel.ExtraCertificates )
				{
					var cert = new Certificate();

					cert.Name     = pair.Key;
					cert.Content  = pair.Value;
					cert.Required = true;

					chc.Certificates.Add(cert);
				}

				// The finally ends the transaction for this block only. Exceptions thrown earlier
				// leave through the using block alone.
				try
				{
					// If the Card Type from the engine is indeterminate, look for other applets on the card.
					if ( chc.CardType == CardType.Undetermined || chc.CardType == CardType.Twic )
					{
						progress.CardRetrievalStep( "Looking for TPK..." );

						// First see if a TWIC applet exists
						dataModel = DataModelFactory.GetTwicDataModel(card );

						if ( dataModel != null )
						{
							logger.Debug( "Found TWIC applet, switching card type." );

							// Overwrite the card type
							chc.CardType = CardType.Twic;

							// The TWIC Privacy Key Buffer is stored in the information container.
							// This is a pain because it will overow into the secret container (signature)
							// which also has this TLV structure embedded in it.
							foreach ( var element in dataModel.CardLayout.GetContainerByName("TWIC Privacy Key Buffer").Elements )
							{
								string name = dataModel.CardLayout.GetFullElementName(element);
								object data = dataModel.GetValue(element);

								chc.Set( name, data );
							}

							foreach ( var element in dataModel.CardLayout.GetContainerByName("UnsignedCHUID").Elements  )
							{
								string name = dataModel.CardLayout.GetFullElementName( element );
								object data = dataModel.GetValue( element );

								chc.Set(name, data);
							}

							// Get the FASC-N.
							dataModel.Container = dataModel.CardLayout.GetContainerByName( "CHUID" );

							// Slurp down the container
							foreach (var element1 in dataModel.Container.Elements)
							{
								if (element1.Name == "SHA1Hash" || element1.Name == "SHA256Hash")
								{
									chc.Set(dataModel.CardLayout.GetFullElementName(element1), dataModel.GetValue(element1));
								}
							}

							// Read the fingerprint templates if we didn't supply the PIN
							if ( !usePin )
							{
								logger.Debug( "Reading fingerprints from TWIC applet." );

								foreach ( var element in dataModel.CardLayout.GetContainerByName( "Card Holder Fingerprints" ).Elements )
								{
									string name = dataModel.CardLayout.GetFullElementName( element );
									object data = dataModel.GetValue( element );

									// Set the data (calling set arguments which will be called by .Get<X> later)
									chc.Set( name, data );

									// Set fingerprint templates manually.
									if ( element.Name == "Fingerprint" )
									{
										chc.FingerprintTemplates.Add( (byte[])data );
									}
								}

								var certXdot509Bytes = chc.Get<byte[]>("X.509 Certificate for PIV Authentication.Certificate");

								if ( certXdot509Bytes != null && certXdot509Bytes.Length != 0 )
								{
									var certificate = new X509CertificateParser().ReadCertificate(certXdot509Bytes);
									session.CardHolderName = certificate.SubjectDN.GetValueList(new DerObjectIdentifier("2.5.4.3"))[0].ToString();
									chc.CardholderName = session.CardHolderName;
									logger.DebugFormat("Manually setting name on credential object derived from PIV authentication certificate: {0}", session.CardHolderName );
									chc.Set("Printed Information.Name", chc.CardholderName);
								}
							}

							// Finally, authenticate the card
							dataModel.Authenticate();
						}
						else if ( String.IsNullOrEmpty(chc.CardholderName) && usePin )
						{
							progress.CardRetrievalStep( "Looking for CAC applet..." );
							// Sometimes we end up with a CAC as the primary applet.
							dataModel = DataModelFactory.GetCacDataModel(card);

							if ( dataModel != null )
							{
								Element element;

								// Unlock the PIN for all container operations
								if (providesPin)
								{
									using (var box = new SpeMessageBox())
									{
										box.Show();
										box.Refresh();
										box.Update();

										// The CAC applet needs its own verification. Only -1
										// counts as success here, and a pin-pad cancel also
										// throws.
										int res = card.VerifyPin( false );

										if ( res != -1 )
										{
											throw new InvalidPinException( res );
										}
									}
								}
								else
								{
									int result = dataModel.Unlock(PIN);

									logger.DebugFormat("Unlock result: {0}.", result);

									// Failed, bail.
									if (result != -1)
									{
										throw new InvalidPinException( result );
									}
								}

								// Select the Person Instance container.
								dataModel.Container = dataModel.CardLayout.GetContainerByName( "Person Instance" );

								// Grab the person's name
								element = dataModel.Container.GetElementByName( "Person First Name" );

								// Verify that we're not looking at a blank container.
								if ( dataModel.GetValue( element ) != null )
								{
									string firstName = dataModel.GetValue( element ).ToString();
									chc.Set( dataModel.CardLayout.GetFullElementName( element ), firstName );

									// Grab the person's name
									element = dataModel.Container.GetElementByName( "Person Middle Name" );

									string middleName = Convert.ToString( dataModel.GetValue( element ) );
									chc.Set( dataModel.CardLayout.GetFullElementName( element ), middleName );

									// Grab the person's name
									element = dataModel.Container.GetElementByName( "Person Last Name" );

									string lastName = dataModel.GetValue( element ).ToString();

									chc.Set( dataModel.CardLayout.GetFullElementName( element ), lastName );

									// Set the empty name appropriately.
									session.CardHolderName = firstName + " " + lastName;
									chc.CardholderName     = session.CardHolderName;
                                    chc.Set( "Printed Information.Name", chc.CardholderName);
								}
							}
						}
					}
					else if ( chc.CardType == CardType.PivI )
					{
						// check the first and possibly the second but just in case
						// iCols "fixes" it up...
						var fascn = chc.Get<string>( "CHUID.FASC-N" );
						var guid = chc.Get<string>( "CHUID.GUID" );

						// A PIV-I card whose CHUID FASC-N is a real number, without the 9s prefix,
						// is identified by its GUID instead.
						if ( guid != null && fascn != null && !fascn.StartsWith( "99999999999999" ) )
						{
							logger.DebugFormat("Detected Federally Issued PIV-I card ({0}, {1})...", fascn, guid);
							chc.CardId = guid;
							session.Fascn = chc.CardId;
						}
					}
				}
				finally
				{
					// Leave keeps the card state, so the authenticated session is not reset when
					// the transaction ends.
					card.EndTransaction( CardDispositions.Leave );
				}

				progress.EndCardRetrieval();
			}

			return chc;
		}

		/// <summary>
		///     Returns an ordered list of card readers.
		/// </summary>
		/// <returns>An ordered list containing the name of each reader.</returns>
		public IList<string> GetReaders()
		{
			if ( cardContext != null )
			{
				return cardContext.Readers;
			}

			IList<string> readers = new List<string>();
			return readers;
		}

		#endregion

		#region IDisposable Pattern

		public void Dispose()
		{
			if ( this.cardContext != null )
			{
				this.cardContext.Dispose();
			}
		}

		#endregion

		/// <summary>
		/// Copies values of known element types into typed properties. Null values are ignored, and
		/// unlisted types are only stored by name.
		/// </summary>
		private static void InitializeCredentialProperties(CardholderCredentials chc, string containerName, Element element, object value)
		{
			// Set the appropriate object
			if (value == null)
			{
				return;
			}

			switch (element.Type)
			{
				case Element.Types.ID:
					chc.CardId = value as string;
					break;

				case Element.Types.Photo:
					chc.Photo = value as Image;
					break;

				case Element.Types.ExpirationDate:
					if (value is DateTime)
					{
						chc.ExpirationDate = (DateTime)value;
					}
					break;

				case Element.Types.Fingerprint:
					chc.FingerprintTemplates.Add(value as byte[]);
					break;

				case Element.Types.RequiredCertificate:
				case Element.Types.OptionalCertificate:
					var cert = new Certificate();
					// The container name becomes the certificate name, and the authentication
					// lookups in Acquire depend on it.
					cert.Name = containerName;
					cert.Content = value as byte[];
					cert.Required = (Element.Types.RequiredCertificate == element.Type);
					chc.Certificates.Add(cert);
					break;

				case Element.Types.CardholderName:
					// Name parts are joined with spaces in layout order, so the element order
					// decides the order of the name.
					if (chc.CardholderName != null)
					{
						chc.CardholderName = chc.CardholderName + " " + (value as string);
					}
					else
					{
						chc.CardholderName = value as string;
					}
					break;
			}
		}
	}
}
