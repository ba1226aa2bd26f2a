/*
 * Declares the dual COM interface that exposes buffer encryption and decryption, an HTTP POST
 * helper and an SMTP mail sender to COM callers.
 */
namespace TMInterOp
{
    using System;
    using System.Runtime.InteropServices;

    [InterfaceType(ComInterfaceType.InterfaceIsDual), ComVisible(true), Guid("3810B8C3-ADF1-46ed-B6BA-B75B1998EE43")]
    public interface ITMInterOp
    {
        [CLSCompliant(false)]
        unsafe int Encrypt(byte* pBuf, int nBytes, byte* pOutBuf, string key);
        [CLSCompliant(false)]
        unsafe byte[] Decrypt(byte* pBuf, int nBytes, string key);
        char[] SSLPost(string post, string link, string contentType, string acceptType, string soapAction);
        bool SendEmail(string emailUser, string emailPassword, string emailTo, string emailFrom, string smtpServer, int smtpPort, bool isSSL, string subject, string body, string attachment);
    }
}
