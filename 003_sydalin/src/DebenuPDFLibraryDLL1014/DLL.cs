namespace sydalin.DebenuPDFLibraryDLL1014
{
    internal partial class DLL
    {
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
