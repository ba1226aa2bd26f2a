// Stand-in for C1.C1Zip.C1ZipFile / C1ZipEntry / C1ZipEntryCollection (ComponentOne zip library):
// read access to an existing zip archive, over System.IO.Compression.ZipArchive.
using System;
using System.Collections;
using System.IO;
using System.IO.Compression;

namespace C1.C1Zip
{
    /// <summary>A zip archive opened for reading.</summary>
    public class C1ZipFile
    {
        private ZipArchive moArchive;
        private C1ZipEntryCollection moEntries = new C1ZipEntryCollection();

        public C1ZipFile(string fileName)
        {
            Open(fileName);
        }

        public C1ZipEntryCollection Entries
        {
            get { return moEntries; }
        }

        /// <summary>Opens an existing archive; any archive opened before is closed first.</summary>
        public void Open(string fileName)
        {
            Close();
            moArchive = new ZipArchive(new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read), ZipArchiveMode.Read);
            foreach (ZipArchiveEntry oEntry in moArchive.Entries)
                moEntries.Add(new C1ZipEntry(oEntry));
        }

        public void Close()
        {
            if (moArchive != null)
            {
                moArchive.Dispose();
                moArchive = null;
            }
            moEntries.Clear();
        }
    }

    /// <summary>One file inside an archive.</summary>
    public class C1ZipEntry
    {
        private readonly ZipArchiveEntry moEntry;

        internal C1ZipEntry(ZipArchiveEntry entry)
        {
            moEntry = entry;
        }

        public string FileName
        {
            get { return moEntry.FullName; }
        }

        /// <summary>A stream of the entry's uncompressed bytes.</summary>
        public Stream OpenReader()
        {
            return moEntry.Open();
        }
    }

    /// <summary>The entries of an archive, by file name.</summary>
    public class C1ZipEntryCollection
    {
        private readonly ArrayList moList = new ArrayList();

        /// <summary>The entry with this file name (case-insensitive), or null.</summary>
        public C1ZipEntry this[string fileName]
        {
            get
            {
                foreach (C1ZipEntry oEntry in moList)
                    if (string.Equals(oEntry.FileName, fileName, StringComparison.OrdinalIgnoreCase))
                        return oEntry;
                return null;
            }
        }

        internal void Add(C1ZipEntry entry)
        {
            moList.Add(entry);
        }

        internal void Clear()
        {
            moList.Clear();
        }
    }
}
