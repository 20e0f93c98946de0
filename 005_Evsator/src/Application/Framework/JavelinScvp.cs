/*
 * Holds three settings, an enabled flag, a URL string and a reply-signature flag, with value
 * equality over all three. Equality is exposed through the typed Equals, the object override and
 * the == and != operators, and the hash is built from the same three fields, so equal objects hash
 * alike.
 */
using System;

namespace Evsator.Application.Framework
{
    public class JavelinScvp : IJavelinScvp, IEquatable<JavelinScvp>
    {
        private bool enabled;

        public bool Enabled
        {
            get { return enabled; }
            set {  enabled = value; }
        }

        private string url;
        public string Url
        {
            get { return url; }
            set { url = value; }
        }

        private bool verifyReplySignature;

        public bool VerifyReplySignature
        {
            get { return verifyReplySignature; }
            set { verifyReplySignature = value; }
        }

        #region Constructors
        public JavelinScvp() { }

        /// <summary>
        /// Writes the fields directly with no validation, so a null url is kept as null.
        /// </summary>
        public JavelinScvp(bool enabled, string url, bool verifyReplySignature)
        {
            this.enabled = enabled;
            this.url = url;
            this.verifyReplySignature = verifyReplySignature;
        }
        #endregion
        #region IEquatable implementation

        /// <summary>
        /// The URL goes through static object.Equals, so two null URLs are equal and a null never
        /// equals a non-null URL.
        /// </summary>
        public bool Equals(JavelinScvp other)
        {
            if (other == null) return false;
            if (ReferenceEquals(this, other)) return true;
            return other.enabled.Equals(enabled) && Equals(other.url, url) && other.verifyReplySignature.Equals(verifyReplySignature);
        }

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;
            if (ReferenceEquals(this, obj)) return true;
            // Exact type check, so instances of a derived class never compare equal.
            if (obj.GetType() != typeof (JavelinScvp)) return false;
            return Equals((JavelinScvp) obj);
        }

        /// <summary>
        /// Starts from 7309*7687, then for each field multiplies by 7687 and XORs in its hash. A
        /// null URL adds 0, and unchecked lets the products wrap.
        /// </summary>
        public override int GetHashCode()
        {
            unchecked
            {
                int result = (7309*7687) ^ enabled.GetHashCode();
                result = (result*7687) ^ (url != null ? url.GetHashCode() : 0);
                result = (result*7687) ^ verifyReplySignature.GetHashCode();
                return result;
            }
        }

        /// <summary>
        /// Null-safe through object.Equals: two nulls are equal, and one null is not.
        /// </summary>
        public static bool operator ==(JavelinScvp left, JavelinScvp right)
        {
            return Equals(left, right);
        }

        public static bool operator !=(JavelinScvp left, JavelinScvp right)
        {
            return !Equals(left, right);
        }
        #endregion
    }
}
