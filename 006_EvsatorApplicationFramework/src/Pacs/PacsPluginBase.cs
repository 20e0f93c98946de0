/*
 * Implements the shared flow of a PACS plugin on top of a connector supplied by the subclass. Each
 * operation creates a connector, configures it with a clone of the stored PACS configuration, and
 * disposes it at the end. The card operations look up or create card and cardholder records, edit
 * them, and write them back. Registration data reaches the records through a registration
 * dispatcher, whose events are wired to lambdas that call PutProperty, PutCustomField,
 * PutAccessRight or RemoveAccessRight on the card or cardholder. Subclasses supply the connector,
 * the configuration metadata and the descriptive members.
 */
using System;
using System.Collections.Generic;
using log4net;
using Evsator.Application.Framework.Config;

namespace Evsator.Application.Framework.Pacs
{
    /// <summary>
    /// A convenience class that handles much of the shared domain logic for
    /// PACS Plugins.
    /// </summary>
    public abstract class PacsPluginBase : IPACSPlugin, IConfigurable, IDisposable
    {
        /// <summary>
        /// Looks the logger up through LogManager on every access instead of keeping it in a field.
        /// </summary>
        private static ILog Log
        {
            get
            {
                return LogManager.GetLogger(typeof(PacsPluginBase));
            }
        }

        private bool isDisposed;

        /// <summary>
        /// Abstract, and separate from PacsConfiguration, which holds the cloned IPacsConfiguration
        /// that is handed to connectors.
        /// </summary>
        public abstract IConfigData Configuration { get; set; }

        public event EventHandler OnDisposed;

        public void Dispose()
        {
            // Once isDisposed is set, further calls return without raising OnDisposed again; the
            // flag is set only after the handlers have run.
            if (!isDisposed)
            {
                if (OnDisposed != null)
                {
                    OnDisposed(this, new EventArgs());
                }
                isDisposed = true;
            }
        }

        public abstract IConfigMetaData ConfigurationMetaData { get; }

        public abstract IList<string> LegacyConfigDataKeys { get; }

        private IPacsConfiguration configuration;

        public IPacsConfiguration PacsConfiguration
        {
            get
            {
                // Both accessors go through Clone(), so the field and the object a caller holds
                // are different objects, and null passes through as null. Each operation's call to
                // Configure therefore receives its own clone.
                return configuration == null ? null : (IPacsConfiguration) configuration.Clone();        
            }
            set
            {
                configuration = value == null ? null : (IPacsConfiguration) value.Clone();
            }
        }

        public virtual void AddAccessRight(string id, IRegistration accessRight)
        {
            Log.Info("Adding access right to card with PACS number " + id + ".");
            using (IPacsConnector connector = this.CreatePacsConnector())
            {
                connector.Configure(this.PacsConfiguration);

                // Card and cardholder are both looked up by the same PACS number. Either may be
                // null, and the null checks in the handlers drop rights aimed at a missing record.
                IPacsCard card = connector.GetCard(id);
                IPacsCardholder cardholder = connector.GetCardholderByCardNumber(id);

                IRegistrationDispatcher registrationDispatcher = this.CreateRegistrationDispatcher();

                registrationDispatcher.OnCardAccessRight += (propertyName, value) =>
                {
                    if (card != null)
                        card.PutAccessRight(propertyName, Convert.ToString(value));
                };
                registrationDispatcher.OnCardholderAccessRight += (propertyName, value) =>
                {
                    if (cardholder != null)
                        cardholder.PutAccessRight(propertyName, Convert.ToString(value));
                };
                registrationDispatcher.Dispatch(accessRight);

                // Only records that were found are written back, cardholder first. The card write
                // receives the cardholder, which may be null.
                if (cardholder != null)
                    connector.WriteExistingCardholder(cardholder);
                if (card != null)
                    connector.WriteExistingCard(card, cardholder);
            }
        }

        /// <summary>
        /// Follows the same steps as AddAccessRight, but the handlers call RemoveAccessRight on the
        /// records.
        /// </summary>
        public virtual void RemoveAccessRight(string id, IRegistration accessRight)
        {
            Log.Info("Removing access right from card with PACS number " + id + ".");
            using (IPacsConnector connector = this.CreatePacsConnector())
            {
                connector.Configure(this.PacsConfiguration);

                IPacsCard card = connector.GetCard(id);
                IPacsCardholder cardholder = connector.GetCardholderByCardNumber(id);

                IRegistrationDispatcher registrationDispatcher = this.CreateRegistrationDispatcher();

                registrationDispatcher.OnCardAccessRight += (propertyName, value) =>
                {
                    if (card != null)
                        card.RemoveAccessRight(propertyName, Convert.ToString(value));
                };
                registrationDispatcher.OnCardholderAccessRight += (propertyName, value) =>
                {
                    if (cardholder != null)
                        cardholder.RemoveAccessRight(propertyName, Convert.ToString(value));
                };
                registrationDispatcher.Dispatch(accessRight);

                if (cardholder != null)
                    connector.WriteExistingCardholder(cardholder);
                if (card != null)
                    connector.WriteExistingCard(card, cardholder);
            }
        }

        /// <summary>
        /// Virtual so a subclass can supply its own dispatcher. Each pass below asks for a new one,
        /// so handlers attached in one pass never fire in another.
        /// </summary>
        public virtual IRegistrationDispatcher CreateRegistrationDispatcher()
        {
            return new RegistrationDispatcher();
        }

        public virtual void Register(IRegistration credentials)
        {
            string cardNumber = string.Empty;
            string cardNumberExisting = string.Empty;
            string employeeIdExisting = string.Empty;

            // First pass: only the identifier events are handled, collecting the new card number
            // and the two optional linking values. Any identifier the registration does not carry
            // stays an empty string.
            IRegistrationDispatcher dispatcher = this.CreateRegistrationDispatcher();
            dispatcher.OnCardID += (value => { cardNumber = Convert.ToString(value); });
            dispatcher.OnExistingCardID += (value => { cardNumberExisting = Convert.ToString(value); });
            dispatcher.OnExistingCardholderID += (value => { employeeIdExisting = Convert.ToString(value); });
            dispatcher.Dispatch(credentials);

            Log.Info("Registering card with PACS number " + cardNumber + ".");
            Log.Debug("Cardholder Lookup Artifacts:");
            Log.Debug(" - Existing Card Number: " + cardNumberExisting);
            Log.Debug(" - Existing Employee ID: " + employeeIdExisting);

            // Linking by an existing card number and linking by an existing employee ID are
            // exclusive. Supplying both fails before any connector is created.
            if ((cardNumberExisting.Length > 0) && (employeeIdExisting.Length > 0))
            {
                throw new PacsException("More than one of card-linking strategy was selected. Please choose only one card-linking strategy.");
            }

            IPacsCard card = null;
            IPacsCardholder cardholder = null;

            using (IPacsConnector connector = this.CreatePacsConnector())
            {
                connector.Configure(this.PacsConfiguration);

                // Lookup order: the new card number looks up both records. The existing card
                // number is tried only if no cardholder was found, and the employee ID only if
                // there is still none.
                if (cardNumber.Length > 0)
                {
                    card = connector.GetCard(cardNumber);
                    cardholder = connector.GetCardholderByCardNumber(cardNumber);
                }
                if ((cardNumberExisting.Length > 0) && (cardholder == null))
                {
                    cardholder = connector.GetCardholderByCardNumber(cardNumberExisting);
                }
                if ((employeeIdExisting.Length > 0) && (cardholder == null))
                {
                    cardholder = connector.GetCardholder(employeeIdExisting);
                }
                // Existence is captured before any record is created, and it decides below whether
                // each record goes through a WriteExisting call or a WriteNew call. Example: an
                // unknown card number with a known employee ID gives a new card but an existing
                // cardholder, so WriteExistingCardholder runs and then WriteNewCard.
                bool existsCard = card != null;
                bool existsCardholder = cardholder != null;

                if (cardholder == null)
                {
                    cardholder = connector.CreateCardholder();
                }
                if (card == null)
                {
                    card = connector.CreateCard();
                }

                // Second pass over the same credentials: property, custom field and access right
                // events are routed to the card or cardholder that was found or created above.
                IRegistrationDispatcher registrationDispatcher = this.CreateRegistrationDispatcher();

                registrationDispatcher.OnCardAccessRight += (propertyName, value) =>
                {
                    if (card != null)
                        card.PutAccessRight(propertyName, Convert.ToString(value));
                };
                registrationDispatcher.OnCardCustomField += (propertyName, value) =>
                {
                    if (card != null)
                        card.PutCustomField(propertyName, Convert.ToString(value));
                };
                registrationDispatcher.OnCardProperty += (propertyName, value) =>
                {
                    card.PutProperty(propertyName, value);
                };
                registrationDispatcher.OnCardholderAccessRight += (propertyName, value) =>
                {
                    if (cardholder != null)
                        cardholder.PutAccessRight(propertyName, Convert.ToString(value));
                };
                registrationDispatcher.OnCardholderCustomField += (propertyName, value) =>
                {
                    if (cardholder != null)
                        cardholder.PutCustomField(propertyName, Convert.ToString(value));
                };
                registrationDispatcher.OnCardholderProperty += (propertyName, value) =>
                {
                    cardholder.PutProperty(propertyName, value);
                };
                registrationDispatcher.Dispatch(credentials);

                // The cardholder is written before the card, and each card write receives the
                // cardholder object.
                if ((cardholder != null) && (existsCardholder))
                {
                    connector.WriteExistingCardholder(cardholder);
                }
                if ((cardholder != null) && (!existsCardholder))
                {
                    connector.WriteNewCardholder(cardholder);
                }
                if ((card != null) && (existsCard))
                {
                    connector.WriteExistingCard(card, cardholder);
                }
                if ((card != null) && (!existsCard))
                {
                    connector.WriteNewCard(card, cardholder);
                }
            }
        }

        public virtual void DeactivateCredential(string id)
        {
            Log.Info("Deactivating card with PACS number " + id + ".");
            using (IPacsConnector connector = this.CreatePacsConnector())
            {
                connector.Configure(this.PacsConfiguration);

                IPacsCard card = connector.GetCard(id);
                IPacsCardholder cardholder = connector.GetCardholderByCardNumber(id);

                // When the card exists, only the card is suspended. The cardholder is suspended
                // only when no card is found and the cardholder is currently active.
                if (card == null)
                {
                    if ((cardholder != null) && (cardholder.GetIsActive()))
                    {
                        cardholder.Suspend();
                    }
                }
                else
                {
                    if (card.GetIsActive())
                    {
                        card.Suspend();
                    }
                }
                // Whatever was found is written back, even when nothing was suspended.
                if (cardholder != null)
                {
                    connector.WriteExistingCardholder(cardholder);
                }
                if (card != null)
                {
                    connector.WriteExistingCard(card, cardholder);
                }
            }
        }

        public void DeleteCredential(string id)
        {
            Log.Info("Deleting card with PACS number " + id + ".");
            using (IPacsConnector connector = this.CreatePacsConnector())
            {
                connector.Configure(this.PacsConfiguration);

                // Deletes only when the connector reports the card as existing; otherwise the call
                // does nothing.
                if (connector.GetCardStatus(id) != PacsCardStatuses.DoesNotExist)
                {
                    connector.DeleteCard(id);
                }
            }
        }

        public virtual void ActivateCredential(string id)
        {
            Log.Info("Activating card with PACS number " + id + ".");
            using (IPacsConnector connector = this.CreatePacsConnector())
            {
                connector.Configure(this.PacsConfiguration);

                IPacsCard card = connector.GetCard(id);
                IPacsCardholder cardholder = connector.GetCardholderByCardNumber(id);
                // Unlike deactivation, card and cardholder are unsuspended independently, each one
                // whenever it is inactive.
                if ((card != null) && (!card.GetIsActive()))
                {
                    card.UnSuspend();
                }
                if ((cardholder != null) && (!cardholder.GetIsActive()))
                {
                    cardholder.UnSuspend();
                }
                if (cardholder != null)
                {
                    connector.WriteExistingCardholder(cardholder);
                }
                if (card != null)
                {
                    connector.WriteExistingCard(card, cardholder);
                }
            }
        }

        public virtual void SendEvent(ISendEventContext context)
        {
            using (IPacsConnector connector = this.CreatePacsConnector())
            {
                connector.Configure(this.PacsConfiguration);

                // Forwards the context to the connector's PublishEvent without looking up any
                // record.
                connector.PublishEvent(context);
            }
        }

        public void ImportAccessRights(ImportAccessRightCB importAccessRight)
        {
            Log.Info("Importing access rights.");
            using (IPacsConnector connector = CreatePacsConnector())
            {
                connector.Configure(this.PacsConfiguration);

                foreach (IAccessRight accessRight in connector.GetAccessRights())
                {
                    // The callback returns false to stop the import early. Returning from inside
                    // the using block still disposes the connector.
                    if (!importAccessRight(accessRight))
                    {
                        return;
                    }
                }
            }
        }

        public void ImportCardholderCredentials(ImportCredentialCB importCredential, DateTime lastImport)
        {
            Log.Info("Importing cardholder credentials (since " + lastImport + ").");
            using (IPacsConnector connector = CreatePacsConnector())
            {
                connector.Configure(this.PacsConfiguration);

                foreach (IImportedCredential credential in
                    connector.GetCardholderCredentials(lastImport))
                {
                    // The connector receives lastImport to select the credentials it returns. A
                    // false result from the callback ends the loop in the same way as the access
                    // right import.
                    if (!importCredential(credential))
                    {
                        return;
                    }
                }
            }
        }

        public PacsCardStatuses GetCardStatus(string id)
        {
            Log.Info("Retrieving status of card with PACS number " + id + ".");
            using (IPacsConnector connector = this.CreatePacsConnector())
            {
                connector.Configure(this.PacsConfiguration);

                PacsCardStatuses status = connector.GetCardStatus(id);

                // A connector status other than DoesNotExist is returned directly. Otherwise the
                // state is derived from the records, card first. Example: the connector reports
                // DoesNotExist and no card matches, but an active cardholder is linked to the
                // number, so the result is Active.
                if (status != PacsCardStatuses.DoesNotExist)
                {
                    return status;
                }

                IPacsCard card = connector.GetCard(id);
                if (card != null)
                {
                    return card.GetIsActive() ? PacsCardStatuses.Active : PacsCardStatuses.Inactive;
                }

                IPacsCardholder cardholder = connector.GetCardholderByCardNumber(id);
                if (cardholder != null)
                {
                    return cardholder.GetIsActive() ? PacsCardStatuses.Active : PacsCardStatuses.Inactive;
                }

                return PacsCardStatuses.DoesNotExist;
            }
        }

        public abstract void ValidateConfiguration(IConfigData configuration);

        public abstract IConfigData ConvertLegacyConfigData(IConfigData configuration);

        public abstract ICollection<PacsCapability> Capabilities { get; }

        public abstract string DisplayName { get; }

        public abstract string InternalName { get; }

        /// <summary>
        /// Called at the start of every operation above. The returned connector is disposed when
        /// that operation's using block ends, so each call needs a connector that can be disposed
        /// on its own.
        /// </summary>
        public abstract IPacsConnector CreatePacsConnector();

    }
}
