namespace sydalin.DebenuPDFLibraryDLL1014
{
    internal partial class DLL
    {
        // The instance IDs to release at application shutdown, in the order registered.
        private static readonly System.Collections.Generic.List<int> shutDownList = new System.Collections.Generic.List<int>();

        /// <summary>
        /// Records an instance ID to be released at application shutdown.
        /// </summary>
        public void RegisterForShutdown(int instanceID)
        {
            // Adding the same ID twice keeps both entries.
            shutDownList.Add(instanceID);
        }
    }
}
