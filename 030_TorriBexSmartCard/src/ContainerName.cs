namespace TorriBex.SmartCard
{
    /// <summary>
    /// PIV Card Application container name enumeration
    /// </summary>
    public enum ContainerName
    {
        /// <summary>
        /// The CHUID container
        /// </summary>
        CHUID,
        /// <summary>
        /// The Facial image container
        /// </summary>
        FacialImage,
        /// <summary>
        /// The fingerprint container
        /// </summary>
        Fingerprint,
        /// <summary>
        /// The personnel container
        /// </summary>
        Personnel,
        /// <summary>
        /// The person container
        /// </summary>
        Person,
        /// <summary>
        /// The benefits container
        /// </summary>
        Benefits,
        /// <summary>
        /// The pivauth container
        /// </summary>
        X509PIVAuthenticationCert,
        /// <summary>
        /// The digital signature container
        /// </summary>
        X509DigitalSignatureCert,
        /// <summary>
        /// The key management container
        /// </summary>
        X509KeyManagementCert,
        /// <summary>
        /// The card authentication container
        /// </summary>
        X509CardAuthenticationCert,
        /// <summary>
        /// TWIC Privacy Key container
        /// </summary>
        TWICPrivacyKeyBuffer,
        /// <summary>
        /// Unsigned CHUID Container
        /// </summary>
        UnsignedCHUID,
        /// <summary>
        /// 800-85A
        /// </summary>
        SecurityObject,
        /// <summary>
        /// 800-85A
        /// </summary>
        DiscoveryObject,
        /// <summary>
        /// 800-85A
        /// </summary>
        PrintedInformation,
        /// <summary>
        /// 800-85A 
        /// </summary>
        CardCapability,
        /// <summary>
        /// 800-85A 
        /// </summary>
        Iris
    }
}
