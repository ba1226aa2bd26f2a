/*
 * Exposes to COM callers DES encryption and decryption over raw memory buffers, a POST helper that
 * sends a string body with a SOAPAction header and returns the reply as characters, and an SMTP
 * sender. The crypt methods copy the native input into a managed array, run it through a
 * CryptoStream built from one shared DES instance keyed from the key string, and then copy out or
 * return the result. The network methods catch most failures and report them as an empty reply or
 * false.
 */
using System;
using System.IO;
using System.Text;
using System.Net.Mail;
using System.Net;

namespace TMInterOp
{
    using System.Runtime.InteropServices;
    using System.Security.Cryptography;

    [ClassInterface(ClassInterfaceType.AutoDual), ComVisible(true), Guid("F88D31D7-0738-425f-8C4E-2815916FC9CA")]
    public class TMCrypt : ITMInterOp
    {
        /// <summary>
        /// Shared by Encrypt and Decrypt; each call sets its Key and IV before creating a
        /// transform.
        /// </summary>
        private SymmetricAlgorithm csp;  // Symmetric algorithm

        public TMCrypt()
        {
            this.csp = new DESCryptoServiceProvider();
        }

        [CLSCompliant(false)]
        public unsafe int Encrypt(byte* pBuf, int nBytes, byte* pOutBuf, string Key)
        {
            int i = 0;
            byte[] buf = new byte[nBytes];

            for (i = 0; i < nBytes; i++)
                buf[i] = *pBuf++;

            MemoryStream cbuf = new MemoryStream();
            // The key string's bytes in the system default code page become both key and IV; DES
            // takes 8 bytes, and another length makes the Key setter throw, which Encrypt does not
            // catch.
            byte[] key = Encoding.Default.GetBytes(Key);

            this.csp.Key = key;
            this.csp.IV = key;
            ICryptoTransform ict = this.csp.CreateEncryptor();
            CryptoStream cs = new CryptoStream(cbuf, ict, CryptoStreamMode.Write);

            cs.Write(buf, 0, buf.Length);
            // Writes the padding block; with the default PKCS7 padding 10 input bytes give 16 and
            // 16 give 24, so pOutBuf needs room for the next multiple of 8 above nBytes.
            cs.FlushFinalBlock();

            byte[] dbuf = cbuf.ToArray();

            int N = dbuf.Length;

            for (i = 0; i < N; i++)
                *pOutBuf++ = dbuf[i];

            // The returned length tells the caller how much of pOutBuf was written.
            return N;
        }

        [CLSCompliant(false)]
        public unsafe byte[] Decrypt(byte* pBuf, int nBytes, string Key)
        {
            int i = 0;
            // Stays null when a step fails before any output or nothing decrypts.
            byte[] result = null;

            try
            {
                byte[] buf = new byte[nBytes];

                for (i = 0; i < nBytes; i++)
                    buf[i] = *pBuf++;

                MemoryStream cbuf = new MemoryStream(buf, 0, buf.Length);
                byte[] key = Encoding.Default.GetBytes(Key);

                this.csp.Key = key;
                this.csp.IV = key;
                ICryptoTransform ict = this.csp.CreateDecryptor();
                CryptoStream cs = new CryptoStream(cbuf, ict, CryptoStreamMode.Read);
                // DES plaintext is no longer than its ciphertext, so twice nBytes leaves room to
                // spare.
                byte[] dbuf = new byte[2 * nBytes];
                int ch;

                i = 0;
                // Read errors such as bad padding end the loop but keep the bytes read so far, so
                // a wrong key can yield partial output instead of null.
                try
                {
                    while ((ch = cs.ReadByte()) >= 0)
                        dbuf[i++] = (byte)ch;

                }
                catch { }

                if (i > 0)
                {
                    result = new byte[i];
                    System.Buffer.BlockCopy(dbuf, 0, result, 0, i);
                }
            }
            catch { }

            return result;
        }

        public char[] SSLPost(string post, string link, string contentType, string acceptType, string soapAction)
        {
            byte[] mBuf = null;
            byte[] rBuf = null;
            int n, R;
            string message = "";

            try
            {
                HttpWebRequest webRequest = (HttpWebRequest)WebRequest.Create(link);

                webRequest.Method = "POST";
                // Taken from the same UTF-8 encoding used for the body below, so the declared
                // length matches the bytes written.
                webRequest.ContentLength = Encoding.UTF8.GetByteCount(post);
                webRequest.ContentType = contentType;
                webRequest.Accept = acceptType;
                webRequest.Headers.Add("SOAPAction", soapAction);

                HttpWebResponse webResponse;
                Stream stream = null, responseStream = null;



                // A WebException anywhere in this block, including one GetResponse raises for an
                // HTTP error status, is swallowed and the message read so far, possibly empty, is
                // returned.
                try
                {
                    stream = webRequest.GetRequestStream();
                    mBuf = Encoding.UTF8.GetBytes(post);
                    stream.Write(mBuf, 0, mBuf.Length);
                    webResponse = (HttpWebResponse)webRequest.GetResponse();
                    responseStream = webResponse.GetResponseStream();

                    rBuf = new byte[256];

                    // Each response byte maps to one char by value, so multi-byte UTF-8 sequences
                    // become several characters rather than being decoded.
                    while ((R = responseStream.Read(rBuf, 0, 256)) > 0)
                        for (n = 0; n < R; n++)
                            message = message + Convert.ToString((char)rBuf[n]);

                    stream.Close();
                    responseStream.Close();
                }
                catch (WebException)
                {
                }

                return message.ToCharArray();
            }
            catch
            {
                // Other failures, such as a link WebRequest.Create cannot parse, give an empty
                // array.
                return new char[0];
            }
        }

        public bool SendEmail(string emailUser, string emailPassword, string emailTo, string emailFrom, string smtpServer,
            int smtpPort, bool isSSL, string subject, string body, string attachment)
        {

            bool result = true;

            // The client and credentials are built outside the try, so exceptions here reach the
            // caller instead of returning false.
            SmtpClient smtp = new SmtpClient(smtpServer, smtpPort);
            smtp.Credentials = new NetworkCredential(emailUser, emailPassword);
            smtp.EnableSsl = isSSL;

            MailMessage msg = new MailMessage();
            try
            {
                msg.Subject = subject;
                msg.From = new MailAddress(emailFrom);
                // Recipients are comma-separated and each piece goes unchanged to To.Add, so a
                // malformed piece throws and the method returns false.
                string[] mailTo = emailTo.Split(',');
                foreach (string to in mailTo) msg.To.Add(to);
                // An empty body or attachment path leaves that part out; a non-empty attachment is
                // opened as a file path.
                if (body != "") msg.Body = body;
                if (attachment != "")
                {
                    Attachment data = new Attachment(attachment);
                    msg.Attachments.Add(data);
                }
                smtp.Send(msg);
            }
            catch
            {
                // Any failure while building or sending the message is reported as false.
                result = false;
            }

            return result;
        }
    }
}
