using System.IO;
using System.Text;
using ICSharpCode.SharpZipLib.GZip;

namespace SharedLibrary
{
    /// <summary>
    /// Compresses strings to gzip bytes and back, using the default system code page.
    /// </summary>
    public class GZip
    {
        public GZip() { }

        //First function uses gzip to compress a string
        public byte[] CompressString(string str)
        {
            // Stays null if compression throws, because the catch is empty.
            byte[] bytes = null;

            MemoryStream ms = new MemoryStream();
            GZipOutputStream s = new GZipOutputStream(ms);

            try
            {
                byte[] bytestream = Encoding.Default.GetBytes(str.ToCharArray());
                s.Write(bytestream, 0, bytestream.Length);
                // Finish writes the gzip trailer into ms, so ms.Length is final only after this
                // call.
                s.Finish();
                bytes = new byte[ms.Length];
                ms.Position = 0;
                ms.Read(bytes, 0, (int)ms.Length);
            }
            catch
            {
            }

            ms.Close();
            s.Close();

            return bytes;
        }

        //This function decompresses a compressed byte array into a string
        public string Decompress(byte[] buf)
        {
            // Returns an empty string on bad input, so empty data and a failure look the same.
            string decompressedstring = "";

            try
            {
                //Read the stream from the string
                MemoryStream ms = new MemoryStream(buf);
                GZipInputStream s = new GZipInputStream(ms);
                // Read back in Encoding.Default, the encoding compression used.
                StreamReader reader = new StreamReader(s, Encoding.Default);

                decompressedstring = reader.ReadToEnd();

                ms.Close();
                s.Close();
                reader.Close();
            }
            catch
            {
            }

            return decompressedstring;
        }
    }
}
