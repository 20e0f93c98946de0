using System.Collections.Generic;

namespace Evsator.Application.Framework
{
	/// <summary>
	/// An interface that defines how Registration objects are dispatched.
	/// </summary>
	public interface IRegistrationDispatcher
	{
		/// <summary>
		/// An event fired when importing an access right property.
		/// </summary>
		event OnDomainObjectPropertyCallback OnCardAccessRight;

		/// <summary>
		/// An event fired when importing a card custom field property.
		/// </summary>
		event OnDomainObjectPropertyCallback OnCardCustomField;

		/// <summary>
		/// An event fired when importing the card ID.
		/// </summary>
		event OnDomainObjectPropertyValueCallback OnCardID;

		/// <summary>
		/// An event fired when importing a card property.
		/// </summary>
		event OnDomainObjectPropertyCallback OnCardProperty;

		/// <summary>
		/// An event fired when importing a cardholder access right property.
		/// </summary>
		event OnDomainObjectPropertyCallback OnCardholderAccessRight;

		/// <summary>
		/// An event fired when importing a cardholder custom field property.
		/// </summary>
		event OnDomainObjectPropertyCallback OnCardholderCustomField;

		/// <summary>
		/// An event fired when importing the cardholder ID.
		/// </summary>
		event OnDomainObjectPropertyValueCallback OnCardholderID;

		/// <summary>
		/// An event fired when importing a cardholder property.
		/// </summary>
		event OnDomainObjectPropertyCallback OnCardholderProperty;

		/// <summary>
		/// An event fired when importing the existing card ID.
		/// </summary>
		event OnDomainObjectPropertyValueCallback OnExistingCardID;

		/// <summary>
		/// An event fired when importing the existing cardholder ID.
		/// </summary>
		event OnDomainObjectPropertyValueCallback OnExistingCardholderID;

		/// <summary>
		/// The card access right properties.
		/// </summary>
		ICollection<string> CardAccessRightPropertyNames { get; set; }

		/// <summary>
		/// The card custom field properties.
		/// </summary>
		ICollection<string> CardCustomFieldPropertyNames { get; set; }

		/// <summary>
		/// The card ID properties.
		/// </summary>
		ICollection<string> CardIDPropertyNames { get; set; }

		/// <summary>
		/// The card object names.
		/// </summary>
		ICollection<string> CardObjectNames { get; set; }

		/// <summary>
		/// The cardholder access right properties.
		/// </summary>
		ICollection<string> CardholderAccessRightPropertyNames { get; set; }

		/// <summary>
		/// The cardholder custom field properties.
		/// </summary>
		ICollection<string> CardholderCustomFieldPropertyNames { get; set; }

		/// <summary>
		/// The card holder ID properties.
		/// </summary>
		ICollection<string> CardholderIDPropertyNames { get; set; }

		/// <summary>
		/// The card holder object names.
		/// </summary>
		ICollection<string> CardholderObjectNames { get; set; }

		/// <summary>
		/// The existing card and cardholder ID properties.
		/// </summary>
		ICollection<string> ExistingPropertyNames { get; set; }

		/// <summary>
		/// Dispatch the successful registration.
		/// </summary>
		/// <param name="registration">The registration object.</param>
		void Dispatch( IRegistration registration );
	}
}
