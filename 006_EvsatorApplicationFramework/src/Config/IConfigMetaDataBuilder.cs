using System;
using System.Collections.Generic;

namespace Evsator.Application.Framework.Config
{
	/// <summary>
	/// A simple interface for constructing configuration meta data.
	/// </summary>
	public interface IConfigMetaDataBuilder
	{
		/// <summary>
		/// Create a new config meta data element.
		/// </summary>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder NewConfigMetaDataElement();

		/// <summary>
		/// Create a new config meta data element that has selections.
		/// </summary>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder NewConfigMetaDataElementSelection();

		/// <summary>
		/// Sets the category for this configuration meta data element.
		/// </summary>
		/// <param name="category">The category for this element.</param>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder PutConfigMetaDataElementCategory( string category );

		/// <summary>
		/// Sets the category for this configuration meta data element.
		/// </summary>
		/// <param name="category">The category for this element.</param>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder PutConfigMetaDataElementCategory( ConfigMetaDataElementCategory category );

		/// <summary>
		/// Sets the default value for the configuration meta data element.
		/// </summary>
		/// <param name="defaultValue">The default value for the meta data element.</param>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder PutConfigMetaDataElementDefaultValue( object defaultValue );

		/// <summary>
		/// Sets the description of the meta data element.
		/// </summary>
		/// <param name="description">The description for the meta data element.</param>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder PutConfigMetaDataElementDescription( string description );

		/// <summary>
		/// Sets the friendly name of the meta data element.
		/// </summary>
		/// <param name="friendlyName">The friendly name for the meta data element.</param>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder PutConfigMetaDataElementFriendlyName( string friendlyName );

		/// <summary>
		/// Sets the name of the meta data element.  The name must be unique for all elements.
		/// </summary>
		/// <param name="name">The name for the meta data element.</param>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder PutConfigMetaDataElementName( string name );

		/// <summary>
		/// Sets the maximum value for numeric meta data element types.
		/// </summary>
		/// <param name="numericMaximum">The maximum value for numeric element types.</param>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder PutConfigMetaDataElementNumericMaximum( decimal numericMaximum );

		/// <summary>
		/// Sets the minimum value for numeric meta data element types.
		/// </summary>
		/// <param name="numericMinimum">The minimum value for numeric element types.</param>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder PutConfigMetaDataElementNumericMinimum( decimal numericMinimum );

		/// <summary>
		/// Sets the meta data element as being optional.
		/// </summary>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder PutConfigMetaDataElementOptional();

		/// <summary>
		/// Sets the meta data element as being optional.
		/// </summary>
		/// <param name="optional">The optional flag for the meta data element.</param>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder PutConfigMetaDataElementOptional( bool optional );

		/// <summary>
		/// Sets the pattern that may be used for validating the value of a meta data element.
		/// </summary>
		/// <param name="pattern">The pattern that may be used for validating the value of a meta data element.</param>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder PutConfigMetaDataElementPattern( string pattern );

		/// <summary>
		/// Sets the meta data element as being read-only.
		/// </summary>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder PutConfigMetaDataElementIsReadOnly();

		/// <summary>
		/// Sets the meta data element as being read-only.
		/// </summary>
		/// <param name="readOnly">The read-only flag for the meta data element.</param>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder PutConfigMetaDataElementIsReadOnly( bool readOnly );

		/// <summary>
		/// Sets the meta data element as being required.
		/// </summary>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder PutConfigMetaDataElementRequired();

		/// <summary>
		/// Sets the meta data element as being required.
		/// </summary>
		/// <param name="required">The required flag for the meta data element.</param>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder PutConfigMetaDataElementRequired( bool required );

		/// <summary>
		/// Create a new selection for the meta data element.
		/// </summary>
		/// <param name="name">The name of the selection.</param>
		/// <param name="value">The value of the selection.</param>
		/// <returns>This configuration meta data builder.</returns>
		IConfigMetaDataBuilder PutConfigMetaDataElementSelection( string name, object value );

		/// <summary>
		/// Sets the meta data element selections.
		/// </summary>
		/// <param name="selections">The meta data element selections.</param>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder PutConfigMetaDataElementSelections( IList<IConfigMetaDataElementSelection> selections );

		/// <summary>
		/// Sets the name of a meta data element selection.
		/// </summary>
		/// <param name="name">The selection name for the meta data element.</param>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder PutConfigMetaDataElementSelectionName( string name );

		/// <summary>
		/// Sets the value of a meta data element selection.
		/// </summary>
		/// <param name="value">The selection value for the meta data element.</param>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder PutConfigMetaDataElementSelectionValue( object value );

		/// <summary>
		/// Sets the value type for the meta data element.
		/// </summary>
		/// <param name="valueType">The value type for the meta data element.</param>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder PutConfigMetaDataElementValueType( Type valueType );

		/// <summary>
		/// Sets the value type hint for the meta data element.
		/// </summary>
		/// <param name="hint">The value type hint for the meta data element.</param>
		/// <returns>This config meta data element.</returns>
		IConfigMetaDataBuilder PutConfigMetaDataElementValueTypeHint( ConfigMetaDataElementHint hint );

		/// <summary>
		/// Creates a new configuration meta data instance.
		/// </summary>
		/// <returns>The new configuration meta data.</returns>
		IConfigMetaData ToConfigMetaData();
	}
}
