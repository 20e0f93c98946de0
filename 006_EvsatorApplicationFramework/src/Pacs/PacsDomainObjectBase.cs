using System;
using System.Drawing.Imaging;
using System.Reflection;
using System.Drawing;
using System.IO;

namespace Evsator.Application.Framework.Pacs
{
    /// <summary>
    /// Base class for <c>IPacsCardholder</c> and <c>IPacsCard</c> objects. Implements
    /// <c>PutProperty</c>, which subclasses can safely call from their implementations of
    /// <c>PutCustomField</c> and <c>PutAccessRight</c>.
    /// 
    /// <p>All of the strongly-typed properties will be translated prior to being assigned.
    /// Byte arrays will be converted to Images. An exception is thrown when a value
    /// cannot be assigned.
    /// </p>
    /// </summary>
    public abstract class PacsDomainObjectBase : IPacsDomainObject
    {
        protected PacsDomainObjectBase()
            : base()
        {
        }

        #region IPacsDomainObject Interface

        /// <summary>
        /// By default, <c>PutProperty</c> attempts to figure out how to set the value by property name
        /// using the standard property of C#. Subclasses can override this to use a custom accepted
        /// list of fields, e.g. for only CustomField or Property assignment, and then call this base
        /// method to do the work.
        /// </summary>
        public virtual void PutProperty(string propertyName, object value)
        {
            // The name is matched case-insensitively against public instance properties of the
            // runtime type. This call sits outside the try, so an ambiguous match escapes as a
            // reflection exception rather than a PacsException.
            var pi = this.GetType().GetProperty(propertyName, BindingFlags.Instance | BindingFlags.Public | BindingFlags.IgnoreCase);
            if (pi == null)
            {
                throw new PacsException("Cannot assign value " + value + " to nonexistent property " + propertyName);
            }

            // Any failure in conversion or the setter, including the PacsException thrown for an
            // unsupported type, is rethrown as a new PacsException naming only the property. The
            // original exception is not attached.
            try
            {
                // A false result means the property is deliberately left at its current value.
                if (this.ConvertPropertyValue(pi, ref value))
                {
                    pi.SetValue(this, value, null);
                }
            }
            catch (Exception)
            {
                throw new PacsException("An error occurred while attempting to set the following property: " + propertyName);
            }
        }

        protected virtual bool ConvertPropertyValue(PropertyInfo pi, ref object value)
        {
            // Convert.ToString turns null into "", so a null number, date or bool is skipped below
            // rather than failing.
            var strValue = Convert.ToString(value);

            var propType = pi.PropertyType;
            // Nullable properties are unwrapped, so an int? property converts as Int32.
            if (pi.PropertyType.IsGenericType && pi.PropertyType.GetGenericTypeDefinition().Equals(typeof(Nullable<>)))
            {
                propType = Nullable.GetUnderlyingType(propType);
            }

            if (propType.IsEnum)
            {
                // Enum names are matched case-insensitively and numeric text also parses. Empty or
                // unknown names throw, which PutProperty reports as a PacsException.
                value = Enum.Parse(propType, strValue, true);
                return true;
            }

            // Only the exact type names listed below are handled; any other property type throws.
            switch (propType.FullName)
            {
                case "System.Byte[]":
                    {
                        // convert an image into a byte array if necessary
                        // (eg. picture field)
                        Image img = value as Image;
                        if (img != null)
                        {
                            var ms = new MemoryStream();
                            img.Save(ms, ImageFormat.Jpeg);
                            value = ms.ToArray();
                        }

                        // ensure the value is a byte array
                        if (!(value is byte[]))
                        {
                            // Anything that is neither an image nor a byte array, including null
                            // and strings, becomes an empty array instead of failing.
                            value = new byte[0];
                        }
                        break;
                    }
                case "System.Boolean":
                case "System.Byte":
                case "System.DateTime":
                case "System.Decimal":
                case "System.Double":
                case "System.Int16":
                case "System.Int32":
                case "System.Int64":
                case "System.SByte":
                case "System.Single":
                case "System.UInt16":
                case "System.UInt32":
                case "System.UInt64":
                    {
                        if (string.IsNullOrWhiteSpace(strValue))
                        {
                            // skip setting values for ones that need to be converted but there are no characters to be converted.  The object is
                            // created with the default constructor and those values can be assumed.
                            return false;
                        }
                        // ChangeType parses strings with the current culture. For example, "1.5"
                        // into an Int32 property throws a FormatException.
                        value = Convert.ChangeType(value, propType);
                        break;
                    }
                case "System.String":
                    {
                        // Converting null to String gives null, so a string property can be
                        // cleared.
                        value = Convert.ChangeType(value, pi.PropertyType);
                        break;
                    }
                case "System.Drawing.Bitmap":
                case "System.Drawing.Image":
                    {
                        // convert a byte array to an image (eg. picture field)
                        byte[] bytes = value as byte[];
                        if (bytes != null)
                        {
                            var ms = new MemoryStream(bytes);
                            // The stream is not disposed because Image.FromStream needs the stream
                            // to stay open for as long as the image is used.
                            value = Image.FromStream(ms);
                        }
                        else 
                        if (!(value is Image))
                        {
                            // A value that is neither bytes nor an Image sets the property to
                            // null.
                            value = null;
                        }
                        break;
                    }
                default:
                    {
                        // cannot auto-assign the value
                        throw new PacsException("An error occurred while attempting to translate the type of the following property: " + pi.Name);
                    }
            }
            return true;
        }

        /// <summary>
        /// By default, <c>PutCustomField</c> is disabled. Subclasses must override.
        /// </summary>
        public virtual void PutCustomField(string fieldName, string value)
        {
        }

        /// <summary>
        /// By default, <c>PutAccessRight</c> is disabled. Subclasses must override.
        /// </summary>
        public virtual void PutAccessRight(string token, string value)
        {
        }

        /// <summary>
        /// By default, <c>RemoveAccessRight</c> is disabled. Subclasses must override.
        /// </summary>
        public virtual void RemoveAccessRight(string token, string value)
        {
        }

        /// <summary>
        /// Returns true if the PACS object is currently active.
        /// </summary>
        public abstract bool GetIsActive();

        /// <summary>
        /// Suspend the PACS object.
        /// </summary>
        public abstract void Suspend();

        /// <summary>
        /// Unsuspend the PACS object.
        /// </summary>
        public abstract void UnSuspend();

        #endregion
    }
}
