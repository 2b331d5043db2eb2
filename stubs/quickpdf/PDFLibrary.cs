// Stand-in for the Quick PDF library's .NET wrapper class sydalin.DebenuPDFLibraryDLL1612.PDFLibrary
// (version 16.12), with only the members the add-on calls (SBOHandler.PrintAndButtons.vb PrintReport,
// ClientRepForm.Actions.vb and ProjectRepForm.vb ConvertToPDF and JoinDocs).
// There is no licence key here: UnlockKey never unlocks and Unlocked() is always 0, so the add-on
// stops at its "QuickPDF not licensed" message. Every member that needs the licence refuses work
// while the library is locked: it returns 0 (or an empty string) and changes nothing.
using System.IO;

namespace sydalin.DebenuPDFLibraryDLL1612
{
    public class PDFLibrary
    {
        private readonly bool loaded;

        // The add-on passes the path of the library file it found beside itself.
        public PDFLibrary(string dllFileName)
        {
            loaded = !string.IsNullOrEmpty(dllFileName) && File.Exists(dllFileName);
        }

        public bool LibraryLoaded() { return loaded; }

        // No key unlocks this library; the result is the locked state, 0.
        public int UnlockKey(string licenseKey) { return Unlocked(); }

        public int Unlocked() { return 0; }

        // Licensed members: locked, each one refuses.
        public int GetImagePageCount(string fileName) { return Unlocked(); }
        public int AddImageFromFile(string fileName, int index) { return Unlocked(); }
        public int SelectImage(int imageID) { return Unlocked(); }
        public int ImageWidth() { return Unlocked(); }
        public int ImageHeight() { return Unlocked(); }
        public int NewPage() { return Unlocked(); }
        public int SetPageDimensions(double width, double height) { return Unlocked(); }
        public int DrawImage(double left, double top, double width, double height) { return Unlocked(); }
        public int LoadFromFile(string fileName, string password) { return Unlocked(); }
        public int RemoveDocument(int documentID) { return Unlocked(); }
        public int PageCount() { return Unlocked(); }
        public int SaveToFile(string fileName) { return Unlocked(); }
        public int AddToFileList(string listName, string fileName) { return Unlocked(); }
        public int MergeFileList(string listName, string outputFileName) { return Unlocked(); }
        public string GetDefaultPrinterName() { return ""; }
        public int PrintOptions(int pageScaling, int flags, string title) { return Unlocked(); }
        public int PrintDocument(string printerName, int startPage, int endPage, int options) { return Unlocked(); }
    }
}
