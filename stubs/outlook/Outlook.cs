// Stand-in for Outlook's automation objects, reached by the add-on through late binding:
// CreateObject("Outlook.Application"), GetNamespace("MAPI").GetDefaultFolder(n), CreateItem(0),
// and on the mail item To, Subject, Body, Recipients (Add, ResolveAll; Type and Resolve on a
// recipient), Attachments.Add and Display.
// Display writes the mail as a text file into the outbox folder: the folder named by the
// environment variable SYDALIN_OUTBOX, else "outbox" beside this library. It prints the path.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace Outlook
{
    [ProgId("Outlook.Application")]
    public class Application
    {
        public NameSpace GetNamespace(string type) { return new NameSpace(); }

        // 0 is a mail item; there is no other kind of item here.
        public MailItem CreateItem(int itemType)
        {
            if (itemType != 0) throw new ArgumentException("Only mail items (0) can be created: " + itemType);
            return new MailItem();
        }
    }

    public class NameSpace
    {
        public Folder GetDefaultFolder(int folderType) { return new Folder(); }
    }

    public class Folder
    {
    }

    public class Recipient
    {
        public string Address { get; set; }
        public int Type { get; set; } = 1; // 1 To, 2 CC, 3 BCC
        public bool Resolved { get; private set; }
        // An address resolves when it has a name and a domain around one "@".
        public bool Resolve()
        {
            int at = Address.IndexOf('@');
            Resolved = at > 0 && at == Address.LastIndexOf('@') && at < Address.Length - 1;
            return Resolved;
        }
    }

    public class Recipients
    {
        internal readonly List<Recipient> Items = new List<Recipient>();
        public Recipient Add(string address)
        {
            var r = new Recipient { Address = address ?? "" };
            Items.Add(r);
            return r;
        }
        public bool ResolveAll()
        {
            bool all = true;
            foreach (var r in Items) all &= r.Resolve();
            return all;
        }
    }

    public class Attachments
    {
        internal readonly List<string> Paths = new List<string>();
        // As in a mail program, a file that is not there cannot be attached.
        public string Add(string path)
        {
            if (!File.Exists(path)) throw new FileNotFoundException("Cannot attach " + path + ": the file does not exist", path);
            string full = Path.GetFullPath(path);
            Paths.Add(full);
            return full;
        }
    }

    public class MailItem
    {
        public string To { get; set; } = "";
        public string Subject { get; set; } = "";
        public string Body { get; set; } = "";
        public Recipients Recipients { get; } = new Recipients();
        public Attachments Attachments { get; } = new Attachments();

        // Shows the mail: here, writes it into the outbox and prints where.
        public void Display(object modal)
        {
            string dir = Environment.GetEnvironmentVariable("SYDALIN_OUTBOX");
            if (string.IsNullOrEmpty(dir))
                dir = Path.Combine(Path.GetDirectoryName(typeof(MailItem).Assembly.Location), "outbox");
            Directory.CreateDirectory(dir);
            string file = Path.Combine(dir, "mail-" + DateTime.Now.ToString("yyyyMMdd-HHmmss-fff") + ".txt");
            for (int i = 1; File.Exists(file); i++)
                file = Path.Combine(dir, "mail-" + DateTime.Now.ToString("yyyyMMdd-HHmmss-fff") + "-" + i + ".txt");

            var text = new StringBuilder();
            text.AppendLine("To: " + Join(To, 1));
            text.AppendLine("CC: " + Join("", 2));
            text.AppendLine("BCC: " + Join("", 3));
            text.AppendLine("Subject: " + Subject);
            foreach (string a in Attachments.Paths) text.AppendLine("Attachment: " + a);
            text.AppendLine();
            text.AppendLine(Body);
            File.WriteAllText(file, text.ToString());
            Console.WriteLine("Outlook stand-in: mail written to " + file);
        }

        // The address line itself (To), then the recipients added with that type.
        private string Join(string line, int type)
        {
            var all = new List<string>();
            if (!string.IsNullOrEmpty(line)) all.Add(line);
            foreach (var r in Recipients.Items)
                if (r.Type == type) all.Add(r.Resolved ? r.Address : r.Address + " (unresolved)");
            return string.Join("; ", all);
        }
    }
}
