/*
 * Converts the security mode, security policy and user identity enums to and from display strings,
 * and exposes those strings as arrays for selection lists. Each parser and its formatting overload
 * share one set of strings, so any entry taken from SecurityModes, SecurityPolicies or
 * UserIdentities parses back to the member it was built from. Unknown input never throws. Parsing
 * falls back to SignAndEncrypt, Basic256SHA256 or UserName, and formatting falls back to the
 * matching string.
 */
namespace EvreRen.OPC.Client
{
    public static class Enumerations
    {
        /// <summary>
        /// Matching is exact and case-sensitive. "Sign" gives Sign, but "sign", " Sign" or null
        /// match no case and return SignAndEncrypt.
        /// </summary>
        public static SecurityMode SecurityMode(string securityMode)
        {
            // Inside this class the simple name SecurityMode binds to this method group in
            // expressions, so the enum must be written with its full namespace. The same holds for
            // SecurityPolicy and AuthenticationMode below.
            var localSecurityMode = EvreRen.OPC.Client.SecurityMode.SignAndEncrypt;

            switch (securityMode)
            {
                case "None":
                    localSecurityMode = EvreRen.OPC.Client.SecurityMode.None;
                    break;

                case "Sign":
                    localSecurityMode = EvreRen.OPC.Client.SecurityMode.Sign;
                    break;

                case "Sign and Encrypt":
                    localSecurityMode = EvreRen.OPC.Client.SecurityMode.SignAndEncrypt;
                    break;
            }

            return localSecurityMode;
        }

        /// <summary>
        /// Inverse of the parser above. A value outside the three cases, such as an integer cast to
        /// the enum, comes back as "Sign and Encrypt".
        /// </summary>
        public static string SecurityMode(SecurityMode securityMode)
        {
            var localSecurityMode = "Sign and Encrypt";

            switch (securityMode)
            {
                case EvreRen.OPC.Client.SecurityMode.None:
                    localSecurityMode = "None";
                    break;

                case EvreRen.OPC.Client.SecurityMode.Sign:
                    localSecurityMode = "Sign";
                    break;

                case EvreRen.OPC.Client.SecurityMode.SignAndEncrypt:
                    localSecurityMode = "Sign and Encrypt";
                    break;
            }

            return localSecurityMode;
        }

        /// <summary>
        /// Each accepted string is spelled exactly like its enum member. A near miss such as
        /// "Basic128rsa15" matches nothing and yields Basic256SHA256.
        /// </summary>
        public static SecurityPolicy SecurityPolicy(string securityPolicy)
        {
            var localSecurityPolicy = EvreRen.OPC.Client.SecurityPolicy.Basic256SHA256;

            switch (securityPolicy)
            {
                case "None":
                    localSecurityPolicy = EvreRen.OPC.Client.SecurityPolicy.None;
                    break;

                case "Basic128Rsa15":
                    localSecurityPolicy = EvreRen.OPC.Client.SecurityPolicy.Basic128Rsa15;
                    break;

                case "Basic256":
                    localSecurityPolicy = EvreRen.OPC.Client.SecurityPolicy.Basic256;
                    break;

                case "Basic256SHA256":
                    localSecurityPolicy = EvreRen.OPC.Client.SecurityPolicy.Basic256SHA256;
                    break;

                case "Aes128_Sha256_RsaOaep":
                    localSecurityPolicy = EvreRen.OPC.Client.SecurityPolicy.Aes128_Sha256_RsaOaep;
                    break;

                case "Aes256_Sha256_RsaPss":
                    localSecurityPolicy = EvreRen.OPC.Client.SecurityPolicy.Aes256_Sha256_RsaPss;
                    break;
            }

            return localSecurityPolicy;
        }

        /// <summary>
        /// Each returned string is the member's own name, which is what the parser above accepts.
        /// Unlisted values give "Basic256SHA256".
        /// </summary>
        public static string SecurityPolicy(SecurityPolicy securityPolicy)
        {
            var localSecurityPolicy = "Basic256SHA256";

            switch (securityPolicy)
            {
                case EvreRen.OPC.Client.SecurityPolicy.None:
                    localSecurityPolicy = "None";
                    break;

                case EvreRen.OPC.Client.SecurityPolicy.Basic128Rsa15:
                    localSecurityPolicy = "Basic128Rsa15";
                    break;

                case EvreRen.OPC.Client.SecurityPolicy.Basic256:
                    localSecurityPolicy = "Basic256";
                    break;

                case EvreRen.OPC.Client.SecurityPolicy.Basic256SHA256:
                    localSecurityPolicy = "Basic256SHA256";
                    break;

                case EvreRen.OPC.Client.SecurityPolicy.Aes128_Sha256_RsaOaep:
                    localSecurityPolicy = "Aes128_Sha256_RsaOaep";
                    break;

                case EvreRen.OPC.Client.SecurityPolicy.Aes256_Sha256_RsaPss:
                    localSecurityPolicy = "Aes256_Sha256_RsaPss";
                    break;
            }

            return localSecurityPolicy;
        }

        /// <summary>
        /// "Username and Password" is the only accepted string that differs from its member name.
        /// Any unmatched string, including "UserName" itself, still resolves to UserName through
        /// the initial value.
        /// </summary>
        public static AuthenticationMode AuthenticationMode(string authenticationMode)
        {
            var localAuthenticationMode = EvreRen.OPC.Client.AuthenticationMode.UserName;

            switch (authenticationMode)
            {
                case "Anonymous":
                    localAuthenticationMode = EvreRen.OPC.Client.AuthenticationMode.Anonymous;
                    break;

                case "Username and Password":
                    localAuthenticationMode = EvreRen.OPC.Client.AuthenticationMode.UserName;
                    break;

                case "Certificate":
                    localAuthenticationMode = EvreRen.OPC.Client.AuthenticationMode.Certificate;
                    break;

                case "Issued Token":
                    localAuthenticationMode = EvreRen.OPC.Client.AuthenticationMode.IssuedToken;
                    break;

                case "JWT":
                    localAuthenticationMode = EvreRen.OPC.Client.AuthenticationMode.JWT;
                    break;
            }

            return localAuthenticationMode;
        }

        /// <summary>
        /// Inverse of the parser above. Unlisted values fall back to "Username and Password", the
        /// same string the parser maps back to UserName.
        /// </summary>
        public static string AuthenticationMode(AuthenticationMode authenticationMode)
        {
            var localAuthenticationMode = "Username and Password";

            switch (authenticationMode)
            {
                case EvreRen.OPC.Client.AuthenticationMode.Anonymous:
                    localAuthenticationMode = "Anonymous";
                    break;

                case EvreRen.OPC.Client.AuthenticationMode.UserName:
                    localAuthenticationMode = "Username and Password";
                    break;

                case EvreRen.OPC.Client.AuthenticationMode.Certificate:
                    localAuthenticationMode = "Certificate";
                    break;

                case EvreRen.OPC.Client.AuthenticationMode.IssuedToken:
                    localAuthenticationMode = "Issued Token";
                    break;

                case EvreRen.OPC.Client.AuthenticationMode.JWT:
                    localAuthenticationMode = "JWT";
                    break;
            }

            return localAuthenticationMode;
        }

        /// <summary>
        /// Built by calling the formatter on each member in declaration order, giving "None",
        /// "Sign", "Sign and Encrypt". These are exactly the strings the parser recognises.
        /// </summary>
        public static string[] SecurityModes { get; } =
        {
            SecurityMode(EvreRen.OPC.Client.SecurityMode.None),
            SecurityMode(EvreRen.OPC.Client.SecurityMode.Sign),
            SecurityMode(EvreRen.OPC.Client.SecurityMode.SignAndEncrypt)
        };

        /// <summary>
        /// Six entries in the same order as the parser's cases. Index 3 holds the fallback value
        /// "Basic256SHA256".
        /// </summary>
        public static string[] SecurityPolicies { get; } =
        {
            SecurityPolicy(EvreRen.OPC.Client.SecurityPolicy.None),
            SecurityPolicy(EvreRen.OPC.Client.SecurityPolicy.Basic128Rsa15),
            SecurityPolicy(EvreRen.OPC.Client.SecurityPolicy.Basic256),
            SecurityPolicy(EvreRen.OPC.Client.SecurityPolicy.Basic256SHA256),
            SecurityPolicy(EvreRen.OPC.Client.SecurityPolicy.Aes128_Sha256_RsaOaep),
            SecurityPolicy(EvreRen.OPC.Client.SecurityPolicy.Aes256_Sha256_RsaPss)
        };
        
        /// <summary>
        /// One display string per member handled by the parsers above, so any entry chosen from
        /// this list parses back to its own member.
        /// </summary>
        public static string[] UserIdentities { get; } =
        {
            AuthenticationMode(EvreRen.OPC.Client.AuthenticationMode.Anonymous),
            AuthenticationMode(EvreRen.OPC.Client.AuthenticationMode.UserName),
            AuthenticationMode(EvreRen.OPC.Client.AuthenticationMode.Certificate),
            AuthenticationMode(EvreRen.OPC.Client.AuthenticationMode.IssuedToken),
            AuthenticationMode(EvreRen.OPC.Client.AuthenticationMode.JWT)
        };
    }
}
