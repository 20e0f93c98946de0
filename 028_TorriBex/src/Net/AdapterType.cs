namespace TorriBex.Net
{
    /// <summary>
    /// Interface types as iphlpapi reports them (IF_TYPE_*).
    /// </summary>
    public enum AdapterType
    {
        Other = 1,
        Ethernet = 6,
        TokenRing = 9,
        Fddi = 15,
        Ppp = 23,
        Loopback = 24,
        Slip = 28,
    }
}
