/*
 * Declares the dual COM interface for the session-key exchange: one call sets the parameters and
 * runs a handshake, and the other two return its results as strings.
 */
namespace TMInterOp
{
    using System;
    using System.Runtime.InteropServices;

    [InterfaceType(ComInterfaceType.InterfaceIsDual), ComVisible(true), Guid("2F64BF7B-8669-45fe-8C51-1EE170A99177")]
    public interface ITMInterOpeFips
    {
        bool eFipsCreateSessionKeys(string sessionID, int alpha0, int alpha1, int alpha2, int alpha3, int prime0,
            int prime1, int prime2, int prime3, int cOffset, int sOffset);

        string eFipsClientKey();
        string eFipsClientPublicKey();
    }
}
