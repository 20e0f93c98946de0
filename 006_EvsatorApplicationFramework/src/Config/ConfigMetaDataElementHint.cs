namespace Evsator.Application.Framework.Config
{
	/// <summary>
	/// Defines the allowed meta data element hints.
	/// </summary>
	public enum ConfigMetaDataElementHint
	{
		/// <summary>
		/// Indicates that an element's value type is represented
		/// best with checkbox(es).
		/// </summary>
		Boolean,

		/// <summary>
		/// Indicates that an element's value type is represented
		/// best with a date range.
		/// </summary>
		Date,

		/// <summary>
		/// Indicates that an element's value type is represented
		/// best with a date and time (mm/dd/yyyy hh:mm:ss AM/PM).
		/// </summary>
		DateTime,

		/// <summary>
		/// Indicates that an element's value type is represented
		/// best with file system directories.
		/// </summary>
		Directory,

		/// <summary>
		/// Indicates that an element's value type is represented
		/// best with file system files.
		/// </summary>
		File,

		/// <summary>
		/// Indicates that an element's value type is represented
		/// best with numerics.
		/// </summary>
		Numeric,

		/// <summary>
		/// Indicates that an element's value type is represented as
		/// a password or ******.
		/// </summary>
		Password,

		/// <summary>
		/// Indicates that an element's value is provided via selection(s).
		/// </summary>
		Selection,

		/// <summary>
		/// Indicates that an element's value type is represented
		/// best with a string representation.
		/// </summary>
		String,
        
		/// <summary>
		/// Indiciates that the ConfigMetaDataElement is undefined.
		/// </summary>
		Undefined,
	}
}
