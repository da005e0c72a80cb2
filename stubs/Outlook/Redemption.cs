// Stand-in for the Redemption library, which can't be had here, with only the members the program
// calls. No package reads .pst files, so a "PST" here is a ZIP archive, renamed .pst, whose
// folders hold .eml messages; the archive's top level is the store's root folder.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;

namespace Redemption
{
    public class RDOSession
    {
        public object MAPIOBJECT { get; set; }
        public RDOStores Stores { get; } = new RDOStores();

        /// <summary>
        /// Logon does nothing in this stub, while Redemption logs on to a MAPI profile.
        /// </summary>
        public void Logon() { }
    }

    public class RDOStores
    {
        /// <summary>
        /// The store is built and returned but not kept in Stores, while Redemption adds it to the
        /// session.
        /// </summary>
        public RDOPstStore AddPSTStore(string path) { return new RDOPstStore(path); }
    }

    public class RDOPstStore
    {
        private readonly Dictionary<string, RDOFolder> folders = new Dictionary<string, RDOFolder>();
        private readonly Dictionary<string, RDOMail> messages = new Dictionary<string, RDOMail>();

        public RDOPstStore(string path)
        {
            string storeId = "PST:" + Path.GetFullPath(path);
            IPMRootFolder = new RDOFolder(this, "Personal Folders", "\\\\Personal Folders", storeId);
            using (ZipArchive zip = ZipFile.OpenRead(path))
            {
                foreach (ZipArchiveEntry entry in zip.Entries)
                {
                    string[] parts = entry.FullName.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries);
                    bool isFolder = entry.FullName.EndsWith("/");
                    RDOFolder folder = IPMRootFolder;
                    for (int i = 0; i < parts.Length - (isFolder ? 0 : 1); i++)
                        folder = folder.Child(parts[i]);
                    if (isFolder || !entry.Name.EndsWith(".eml", StringComparison.OrdinalIgnoreCase)) continue;
                    using (MemoryStream bytes = new MemoryStream())
                    {
                        using (Stream s = entry.Open()) s.CopyTo(bytes);
                        RDOMail mail = new RDOMail(folder.EntryID + "/" + entry.Name, bytes.ToArray());
                        messages[mail.EntryID] = mail;
                        folder.Items.Add(mail);
                    }
                }
            }
        }

        public RDOFolder IPMRootFolder { get; }

        internal void Register(RDOFolder folder) { folders[folder.EntryID] = folder; }

        public RDOFolder GetFolderFromID(string entryId) { return folders[entryId]; }

        public RDOMail GetMessageFromID(string entryId) { return messages[entryId]; }
    }

    public class RDOFolder
    {
        private readonly RDOPstStore store;

        internal RDOFolder(RDOPstStore store, string name, string folderPath, string storeId)
        {
            this.store = store;
            Name = name;
            FolderPath = folderPath;
            StoreID = storeId;
            EntryID = storeId + "|" + folderPath;
            store.Register(this);
        }

        public string Name { get; }
        public string FolderPath { get; }
        public string EntryID { get; }
        public string StoreID { get; }
        public string DefaultMessageClass { get; } = "IPM.Note";
        public List<RDOFolder> Folders { get; } = new List<RDOFolder>();
        public List<RDOMail> Items { get; } = new List<RDOMail>();

        internal RDOFolder Child(string name)
        {
            RDOFolder child = Folders.FirstOrDefault(f => f.Name == name);
            if (child == null)
            {
                child = new RDOFolder(store, name, FolderPath + "\\" + name, StoreID);
                Folders.Add(child);
            }
            return child;
        }
    }

    public class RDOMail
    {
        // Property tag of the Internet message id (PT_STRING8), read through Fields.
        private const int PR_INTERNET_MESSAGE_ID = 0x1035001E;
        private readonly byte[] content;
        private readonly Dictionary<string, string> headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        internal RDOMail(string entryId, byte[] content)
        {
            EntryID = entryId;
            this.content = content;
            string last = null;
            foreach (string line in Encoding.UTF8.GetString(content).Split('\n'))
            {
                string l = line.TrimEnd('\r');
                if (l.Length == 0) break;
                if ((l[0] == ' ' || l[0] == '\t') && last != null) { headers[last] += " " + l.Trim(); continue; }
                int colon = l.IndexOf(':');
                if (colon <= 0) continue;
                last = l.Substring(0, colon).Trim();
                headers[last] = l.Substring(colon + 1).Trim();
            }
        }

        public string EntryID { get; }

        private string Header(string name) { string v; return headers.TryGetValue(name, out v) ? v : ""; }

        public string Subject { get { return Header("Subject"); } }

        public string ConversationIndex { get { return Header("Thread-Index"); } }

        /// <summary>
        /// Only the Internet message id tag is answered and any other gives null, while Redemption
        /// reads any MAPI property by tag.
        /// </summary>
        public object Fields(int tag)
        {
            if (tag == PR_INTERNET_MESSAGE_ID) return Header("Message-ID");
            return null;
        }

        /// <summary>
        /// The type argument is ignored and the raw .eml bytes are always written, while Redemption
        /// saves in the given format.
        /// </summary>
        public void SaveAs(string path, object type = null) { File.WriteAllBytes(path, content); }
    }
}
