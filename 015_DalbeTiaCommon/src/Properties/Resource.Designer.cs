namespace DalbeTia.Common.Properties
{
    /// <summary>Strings embedded from Resource.resx.</summary>
    internal static class Resource
    {
        private static readonly System.Resources.ResourceManager _resourceManager =
            new System.Resources.ResourceManager("DalbeTia.Common.Properties.Resource", typeof(Resource).Assembly);

        /// <summary>The log4net configuration used when no DalbeTia.Common.log4net file configures one.</summary>
        internal static string log4net
        {
            get { return _resourceManager.GetString("log4net"); }
        }
    }
}
