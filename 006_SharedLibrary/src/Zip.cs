/*
 * Wraps SharpZipLib to read and write zip archives. ProcessZipFile hands each entry to a callback,
 * DecompressFile writes entries to disk, Compress zips one file beside itself, and CompressString
 * builds a one-entry zip in memory. Failures inside the try blocks are caught and reported as
 * false or null rather than thrown, and each method afterwards closes whichever streams it opened.
 */
using System;
using System.IO;
using System.Text;
using ICSharpCode.SharpZipLib.Zip;

namespace SharedLibrary
{
    /// <summary>
    /// The callback gets the entry name and the archive stream positioned at that entry's data. It
    /// must read what it needs before returning, because the next GetNextEntry call moves past that
    /// entry.
    /// </summary>
    public delegate void ZipFileEnumCallback(string fileName, Stream ucfile);

    public class Zip
    {
        public Zip() { }

        public bool ProcessZipFile(string fileName, ZipFileEnumCallback zCallback)
        {
            bool succeeded = true;
            FileStream file = null;
            ZipInputStream z = null;

            try
            {
                file = new FileStream(fileName, FileMode.Open, FileAccess.Read);
                z = new ZipInputStream(file);
                ZipEntry theEntry;
                // An exception from the callback or from reading the archive ends the loop and
                // yields false. Entries already handed to the callback stay processed.
                while ((theEntry = z.GetNextEntry()) != null)
                {
                    zCallback(theEntry.Name, z);
                }
            }
            catch
            {
                succeeded = false;
            }

            if (z != null)
                z.Close();
            if (file != null)
                file.Close();

            return succeeded;
        }

        /// <summary>
        /// Extracts each entry into the zip file's own folder, dropping any folder path stored in
        /// the entry name. Returns false if the file cannot be read as a zip or any entry is not
        /// written.
        /// </summary>
        public bool DecompressFile(string fileName)
        {
            bool succeeded = true;
            FileStream file = null;
            ZipInputStream z = null;

            try
            {
                file = new FileStream(fileName, FileMode.Open, FileAccess.Read);
                z = new ZipInputStream(file);
                // GetDirectoryName gives an empty string for a bare name such as data.zip. The
                // check below uses that to write the entries into the current directory.
                string folderName = Path.GetDirectoryName(fileName);
                string outFileName = null;
                FileStream outFile = null;
                byte[] outBuffer = null;
                int totalRead = 0;

                ZipEntry theEntry;
                while ((theEntry = z.GetNextEntry()) != null)
                {
                    try
                    {
                        // z.Length is the current entry's uncompressed size; an entry whose size
                        // is not known makes this throw, and it is skipped and counted as failed.
                        outBuffer = new byte[z.Length];
                        totalRead = z.Read(outBuffer, 0, (int)z.Length);
                        // The entry is written only if a single Read returned all of it; otherwise
                        // nothing is written for it and it is counted as failed.
                        if (totalRead == z.Length)
                        {
                            if (folderName == "")
                            {
                                // Since folders are dropped from entry names, entries a/x.txt and
                                // b/x.txt both go to x.txt, and File.Create makes the later one
                                // overwrite the earlier.
                                outFileName = Path.GetFileName(theEntry.Name);
                            }
                            else
                            {
                                outFileName = folderName + "\\" + Path.GetFileName(theEntry.Name);
                            }
                            outFile = File.Create(outFileName);
                            outFile.Write(outBuffer, 0, totalRead);
                            outFile.Close();
                        }
                        else
                            succeeded = false;
                    }
                    catch
                    {
                        succeeded = false;
                    }
                }
            }
            catch
            {
                succeeded = false;
            }

            if (z != null)
                z.Close();
            if (file != null)
                file.Close();

            return succeeded;
        }

        /// <summary>
        /// Writes fileName into a zip beside it with the extension swapped, e.g. data.csv gives
        /// data.zip. Returns false if the source cannot be read or the zip cannot be written.
        /// </summary>
        public bool Compress(string fileName)
        {
            // LastIndexOf finds the final dot, so archive.tar.gz becomes archive.tar.zip. A name
            // with no dot makes Substring throw here, outside the try, so that exception reaches
            // the caller.
            string zipFile = fileName.Substring(0, fileName.LastIndexOf('.')) + ".zip";
            FileStream file = null;
            ZipOutputStream z = null;
            FileStream fileStream = null;
            bool savedZip = false;

            try
            {
                file = new FileStream(zipFile, FileMode.Create);
                z = new ZipOutputStream(file);
                fileStream = new FileStream(fileName, FileMode.Open, FileAccess.Read);
                // savedZip becomes true only once all three streams are open, and it gates the
                // copy step below.
                savedZip = true;
            }
            catch (Exception)
            {
            }

            if (savedZip)
            {
                try
                {
                    byte[] outBuffer = new byte[fileStream.Length];
                    // The entry is named with fileName as passed, so a full path given to Compress
                    // becomes the entry name.
                    ZipEntry entry = new ZipEntry(fileName);
                    fileStream.Position = 0;
                    z.PutNextEntry(entry);
                    // The whole source is read by a single Read call into a buffer sized to the
                    // file, so its length must fit in an int.
                    fileStream.Read(outBuffer, 0, (int)fileStream.Length);
                    z.Write(outBuffer, 0, outBuffer.Length);
                    z.CloseEntry();
                    z.Close();
                    fileStream.Close();
                }
                catch
                {
                    savedZip = false;
                    z.CloseEntry();
                    z.Close();
                    fileStream.Close();
                }
            }

            // These closes run on both paths, which covers the case where the first try opened
            // only some streams before failing.
            if (fileStream != null)
                fileStream.Close();
            if (z != null)
                z.Close();
            if (file != null)
                file.Close();

            return savedZip;
        }

        /// <summary>
        /// Builds a one-entry zip in memory, with the entry named fileName and holding str encoded
        /// with Encoding.Default. Returns the archive bytes, or null if any step throws, including
        /// when str is null.
        /// </summary>
        public byte[] CompressString(string fileName, string str)
        {
            MemoryStream ms = null;
            ZipOutputStream z = null;
            byte[] returnValues = null;
            bool savedZip = false;

            try
            {
                ms = new MemoryStream();
                z = new ZipOutputStream(ms);
                savedZip = true;
            }
            catch (Exception)
            {
            }

            if (savedZip)
            {
                try
                {
                    byte[] bytestream = Encoding.Default.GetBytes(str.ToCharArray());

                    ZipEntry entry = new ZipEntry(fileName);
                    z.PutNextEntry(entry);
                    z.Write(bytestream, 0, bytestream.Length);
                    z.CloseEntry();

                    // Finish writes the zip's closing directory into ms, so the archive is
                    // complete before its bytes are copied out.
                    z.Finish();
                    returnValues = new byte[ms.Length];
                    ms.Position = 0;
                    ms.Read(returnValues, 0, (int)ms.Length);
                    z.Close();
                }
                catch
                {
                    z.CloseEntry();
                    z.Close();
                }
            }

            if (z != null)
                z.Close();
            if (ms != null)
                ms.Close();

            return returnValues;
        }
    }
}
