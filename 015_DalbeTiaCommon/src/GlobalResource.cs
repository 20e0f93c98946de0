namespace DalbeTia.Common
{
    /// <summary>
    /// Process-wide session values: the Velocity connection string and application-role password
    /// that every pooled connection uses, and the operator and workstation that audit rows name.
    /// The program sets them at start.
    /// </summary>
    public sealed class GlobalResource
    {
        private static readonly GlobalResource _instance = new GlobalResource();

        public static GlobalResource Instance
        {
            get { return _instance; }
        }

        public string ConnectionString { get; set; } = string.Empty;
        public string ApplicationRole { get; set; } = string.Empty;
        public string OperatorName { get; set; } = string.Empty;
        public int OperatorID { get; set; }
        public int WorkstationID { get; set; }
    }
}
