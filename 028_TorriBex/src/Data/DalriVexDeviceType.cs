namespace TorriBex.Biometric.Device
{
    /// <summary>
    /// DalriVex device models, as the first part of a device hardware id ("type.x.y.z").
    /// </summary>
    public enum DalriVexDeviceType
    {
        Unknown = 0,
        DalriVexTouch = 1,
        DalriVexTouch_AM = 2,
        DalriVexTouchGov = 3,
        DalriVexTouchGov_AM = 4,
        DalriVexSmart = 5,
        DalriVexSmart_AM = 6,
        DalriVexSmartGov = 7,
        DalriVexSmartGov_AM = 8,
        DalriVexPass = 9,
        DalriVexPass_AM = 10,
        DalriVexPassGov = 11,
        DalriVexPassGov_AM = 12,
    }
}
