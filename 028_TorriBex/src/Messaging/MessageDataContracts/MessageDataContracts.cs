/*
 * Three internal property bags implement the metadata message interfaces. They carry no logic, so
 * nothing is validated. Every reference property starts as null until a caller assigns it.
 */
using System;
using System.Collections.Generic;


namespace TorriBex.Messaging.MessageDataContracts
{
    internal class GetUserMetadataRequest : IGetUserMetadataRequest
    {
        /// <summary>
        /// Maps each user Guid to a sequence of strings. The dictionary and its sequences are kept
        /// by reference as assigned.
        /// </summary>
        public IDictionary<Guid, IEnumerable<string>> UserSpecificMeta { get; set; }
        public System.Collections.Generic.ICollection<string>MetaForAllUsers { get; set; }
    }

    internal class SendUserMetadataRequest : ISendUserMetadataRequest
    {
        public IEnumerable<IMetadata> UserMetadata { get; set; }
    }

    internal class Metadata : IMetadata
    {
        public Guid UserId { get; set; }
        public string Value { get; set; }
        public string MetadataName { get; set; }
        public Guid UserMetaId { get; set; }
        public DateTime CreatedOn { get; set; }
        public DateTime ModifiedOn { get; set; }
    }
}
