/*
 * Computes a four-part modular-exponentiation key exchange in which each component has its own
 * alpha, prime and offset. eFipsCreateSessionKeys stores those parameters, and
 * RenewSessionHandShake then parses four server public numbers out of the session ID, draws random
 * client secrets, and derives the client public values and client key from them. Results are kept
 * both as double arrays and as digit strings built by joining the four components, which the eFips
 * getters hand back to COM callers. Fields carry state between calls, so the parameters must be
 * set before a handshake runs, and each handshake replaces the previous secrets.
 */
namespace TMInterOp
{
    using System;
    using System.Text;
    using System.Security;
    using System.Security.Cryptography;
    using System.Runtime.InteropServices;

    [ClassInterface(ClassInterfaceType.AutoDual), ComVisible(true), Guid("C5A66348-D039-4994-B22B-6C95E1B3BC0C")]
    public class Session_Security : ITMInterOpeFips
    {
        private string sessionID = "";
        /// <summary>
        /// Every loop over these arrays indexes 0 to 3, so each must keep at least four entries.
        /// </summary>
        private double[] serverSecret = new double[4];
        private double[] serverPublic = new double[4];
        private double[] serverKey = new double[4];
        private double[] clientSecret = new double[4];
        private double[] clientPublic = new double[4];
        private double[] clientKey = new double[4];
        private double[] XPrime = new double[4];
        private double[] Alpha = new double[4];
        private string serverPublicStr = "";
        /// <summary>
        /// These hold "0" until the first handshake and afterwards the joined component values.
        /// </summary>
        public string clientKeyStr;
        public string clientPublicStr;
        private string serverKeyStr;
        /// <summary>
        /// ClientOffset is added to the client and server keys; ServerOffset is added to both
        /// public values and subtracted from the server public numbers parsed out of the session
        /// ID.
        /// </summary>
        private double ClientOffset = 0;
        private double ServerOffset = 0;
        /// <summary>
        /// One table row: b is an exponent that is 1 or a power of two, and Value is the base
        /// raised to b modulo the modulus.
        /// </summary>
        private struct GetPowArrayType
        {
            public long b;
            public double Value;
        };
        /// <summary>
        /// Scratch table shared by all GetPow calls and overwritten by each one; the descent starts
        /// at the highest row just written, so rows left from earlier calls are not read. Exponents
        /// below 100000 use rows 1 to 17.
        /// </summary>
        private GetPowArrayType[] GetPowArray = new GetPowArrayType[1000];

        /// <summary>
        /// Stores the session ID, alpha, prime and offset values and starts a new
        /// session handshake.
        /// </summary>
        public bool eFipsCreateSessionKeys(string sID, int alpha0, int alpha1, int alpha2, int alpha3,
            int prime0, int prime1, int prime2, int prime3, int cOffset, int sOffset)
        {
            sessionID = sID;
            // The int arguments widen to double; component n takes alphaN and primeN.
            Alpha[0] = alpha0;
            XPrime[0] = prime0;
            Alpha[1] = alpha1;
            XPrime[1] = prime1;
            Alpha[2] = alpha2;
            XPrime[2] = prime2;
            Alpha[3] = alpha3;
            XPrime[3] = prime3;
            ServerOffset = sOffset;
            ClientOffset = cOffset;

            // The handshake runs at once, so sID must already meet the format
            // RenewSessionHandShake parses.
            return RenewSessionHandShake();
        }

        public Session_Security()
        {
            // Callers reading the keys before any handshake get "0" rather than null.
            clientKeyStr = "0";
            clientPublicStr = "0";
        }

        /// Get Client Key: server_public, client_secret, prime, client_offset 
        private bool GetClientKey()
        {
            int i;

            // Component i is serverPublic^clientSecret mod prime plus ClientOffset;
            // ComputeClientPublic must run first so clientSecret holds this handshake's secrets.
            for (i = 0; i < 4; i++)
                clientKey[i] = GetPow(serverPublic[i], clientSecret[i], XPrime[i]) + ClientOffset;

            return true;
        }

        /// <summary>
        /// Gets the string value of the encrypted client key (clientKeyStr)
        /// </summary>
        /// 
        public string eFipsClientKey()
        {
            return ClientKeyStr;
        }

        /// <summary>
        /// Copies the first four alpha and prime entries; an offset of 0 leaves the current offset
        /// in place, so zero cannot be set through this method.
        /// </summary>
        public bool GetAlphaPrimeAndOffsetValues(double[] pAlpha, double[] pXPrime, double pClientOffset, double pServerOffset)
        {
            int i;

            try
            {
                for (i = 0; i < 4; i++)
                {
                    Alpha[i] = pAlpha[i];
                    XPrime[i] = pXPrime[i];
                }

                if (pServerOffset != 0)
                    ServerOffset = pServerOffset;

                if (pClientOffset != 0)
                    ClientOffset = pClientOffset;

                return true;

            }
            catch
            {
                // Reached when an array is null or shorter than four; entries copied before the
                // failure stay changed.
                return false;
            }
        }

        /// <summary>
        /// Uses clientPublic and serverSecret, so ComputeServerPublic must have set the server
        /// secrets beforehand.
        /// </summary>
        private bool GetServerKey()
        {
            int i, NumZeroes = 0;
            serverKeyStr = "";

            for (i = 0; i < 4; i++)
            {
                serverKey[i] = GetPow(clientPublic[i], serverSecret[i], XPrime[i]) + ClientOffset;

                // Components below 2 count as empty; the method reports false only when all four
                // are, and serverKeyStr is built either way.
                if (serverKey[i] < 2)
                    NumZeroes++;

                serverKeyStr += serverKey[i];
            }

            if (NumZeroes == 4)
                return false;

            return true;
        }

        /// Compute Server Public:  alpha, server_secret, prime, server_offset
        public bool ComputeServerPublic()
        {
            int i;

            for (i = 0; i < 4; i++)
            {
                // Fresh secrets on every call, so server public values from an earlier call no
                // longer match.
                serverSecret[i] = RandomSecret();
                serverPublic[i] = GetPow(Alpha[i], serverSecret[i], XPrime[i]) + ServerOffset;
            }

            serverPublicStr = "";

            // Components are joined with no separator, e.g. 12345 and 678 give "12345678", so the
            // string alone does not show where each ends.
            for (i = 0; i < 4; i++)
                serverPublicStr += serverPublic[i];

            return true;
        }

        private bool ComputeClientPublic()
        {
            for (int i = 0; i < 4; i++)
            {
                clientSecret[i] = RandomSecret();
                // Same formula as the server side but with the client secrets; ServerOffset is the
                // offset added here.
                clientPublic[i] = GetPow(Alpha[i], ClientSecret[i], XPrime[i]) + ServerOffset;
            }

            return true;
        }

        /// <summary>
        /// Four bytes from the system random generator are read as an unsigned int, reduced mod
        /// 90000 and shifted up by 10000, giving a value from 10000 to 99999.
        /// </summary>
        private static int RandomSecret()
        {
            byte[] data = new byte[4];

            using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
                rng.GetBytes(data);

            return (int)(BitConverter.ToUInt32(data, 0) % 90000) + 10000;
        }

        /// <summary>
        /// Square-and-multiply power: the first loop stores base^1, base^2, base^4 and so on mod
        /// modulus while the next doubling stays below exponent, then the second loop walks the
        /// rows downward, multiplying in each one whose exponent still fits. Example 3^5 mod 7:
        /// rows hold 3 (b 1), 2 (b 2) and 4 (b 4); b stops at 4, rows b 4 and b 2 overshoot 5, row
        /// b 1 fits, giving 4*3=12, mod 7 = 5.
        /// </summary>
        private double GetPow(double baseValue, double exponent, double modulus)
        {
            double value;
            long a, b;
            long i = 1;

            GetPowArray[i].Value = baseValue;
            GetPowArray[i].b = 1;
            value = GetMod(baseValue * baseValue, modulus);
            b = 2;
            i = 2;
            GetPowArray[i].Value = value;
            GetPowArray[i].b = 2;

            bool done = false;
            while (!done)
            {
                if (b * 2 >= exponent)
                    done = true;
                else
                {
                    b = b * 2; value = GetMod(value * value, modulus);
                    i += 1;
                    GetPowArray[i].Value = value;
                    GetPowArray[i].b = b;
                }
            }

            a = i;
            while (a > 0)
            {
                // Exits as soon as the collected exponents sum to exponent exactly.
                if (b == exponent)
                    return value;

                if ((GetPowArray[a].b + b) <= exponent)
                {
                    b += GetPowArray[a].b;
                    value = GetMod(value * GetPowArray[a].Value, modulus);
                }
                a = a - 1;
            }
            return value;
        }

        /// <summary>
        /// Remainder by truncated division: 9 and 7 give 9 - 1*7 = 2, which matches the usual
        /// modulo for the non-negative operands used here.
        /// </summary>
        private double GetMod(double dividend, double divisor)
        {
            return (dividend - (((int)(dividend / divisor)) * divisor));
        }

        public bool RenewSessionHandShake()
        {
            int i;

            ServerPublic[0] = Convert.ToDouble(sessionID.Substring(0, 5)) - ServerOffset;
            ServerPublic[1] = Convert.ToDouble(sessionID.Substring(5, 5)) - ServerOffset;
            ServerPublic[2] = Convert.ToDouble(sessionID.Substring(10, 5)) - ServerOffset;
            ServerPublic[3] = Convert.ToDouble(sessionID.Substring(15, 5)) - ServerOffset;

            // Order matters: the client secrets drawn here feed GetClientKey on the next line.
            ComputeClientPublic();
            GetClientKey();

            // Rebuilt from empty so values from the previous handshake do not pile up.
            clientKeyStr = "";
            clientPublicStr = "";

            for (i = 0; i < 4; i++)
                clientKeyStr += this.ClientKey[i].ToString();

            for (i = 0; i < 4; i++)
                clientPublicStr += clientPublic[i].ToString();

            return true;
        }

        ///  METHODS and PROPERTIES for each data type
        public string SessionID
        {
            get
            {
                return this.sessionID;
            }

            set
            {
                sessionID = value;
            }
        }

        public string ClientKeyStr
        {
            get
            {
                return this.clientKeyStr;
            }
        }
        public string ClientPublicStr
        {
            get
            {
                return this.clientPublicStr;
            }
        }
        public string ServerPublicStr
        {
            get
            {
                return this.serverPublicStr;
            }
        }
        /// <summary>
        /// These getters return the internal arrays themselves, so writes through a returned array
        /// change the state later computations use.
        /// </summary>
        public double[] ServerPublic
        {
            get
            {
                return this.serverPublic;
            }

            set
            {
                serverPublic = value;
            }
        }
        public double[] ClientSecret
        {
            get
            {
                return this.clientSecret;
            }

            set
            {
                clientSecret = value;
            }
        }
        public double[] ClientPublic
        {
            get
            {
                return this.clientPublic;
            }

            set
            {
                clientPublic = value;
            }
        }
        public double[] ClientKey
        {
            get
            {
                return this.clientKey;
            }

            set
            {
                clientKey = value;
            }
        }

        /// <summary>
        /// Gets the string value of the encrypted client public key (clientPublicStr)
        /// </summary>
        public string eFipsClientPublicKey()
        {
            return ClientPublicStr;
        }
    }
}
