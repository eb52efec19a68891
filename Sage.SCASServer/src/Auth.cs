/*
 * Implements part of the Auth web service. GenerateToken checks the caller's web session,
 * ListSrvcUser membership and the CS model version, then verifies an RSA signature over a username
 * with a certificate found by serial number. It returns a token, generated by an administrator
 * account, encrypted with that certificate's public key and optionally cached per workgroup and
 * user. The helpers build a whitelisted login-page redirect, translate an e-mail address into a
 * domain login, read certificates from Windows stores, convert between hex, Base64 and bytes, and
 * map function codes to a parent code. The static state shared between calls is the token cache,
 * the per-workgroup model version cache and the per-workgroup default website host table.
 */
namespace Sage.SCASServer
{
    using BLEs.Database;
    using System;
    using System.Text;
    using System.ServiceModel;
    using System.ServiceModel.Web;
    using System.Net;
    using System.Collections;
    using System.Collections.Generic;
    using System.Linq;
    using System.Security.Cryptography;
    using System.Security.Cryptography.X509Certificates;
    using System.Security.Principal;
    using System.DirectoryServices.AccountManagement;
    using System.ComponentModel.DataAnnotations;
    using UMAPILib;
    using System.Web;

    using System.Diagnostics;
    using DevTrends.WCFDataAnnotations;
    using SwaggerWcf.Attributes;

    public partial class Auth : IAuth
    {
        #region GenerateToken
        /// <summary>
        /// Failures come back in two ways. Session and ListSrvcUser failures set 403 and throw, and
        /// TestCSVersion failures throw without setting a status. Everything after the result
        /// object is built is caught and returned as error number 18, so callers must check both
        /// the HTTP status and error.number.
        /// </summary>
        [SwaggerWcfTag("Auth")]
        public GenerateTokenRep GenerateToken(GenerateTokenReq p_oReq)
        {
            if (Debug) { Console.WriteLine("GenerateToken method has been called"); }

            UMAPIUser l_oUmapiUser = null;

            try
            {
                string l_strEncodVal = "";
                // The decoded form of m_user is used only for the session check, while Code keeps
                // the raw m_user value.
                l_strEncodVal = System.Net.WebUtility.UrlDecode(m_user);

                l_oUmapiUser = new UMAPIUser();
                l_oUmapiUser.Code = m_user;
                l_oUmapiUser.Workgroup = m_workgroup;

                // Any exception from this verification counts as an invalid session. The catch
                // turns it into a 403 with the exception's HResult copied into a response header.
                l_oUmapiUser.VerifyWebSessionConn(l_strEncodVal, m_workgroup, m_websession, "CS", "FCS Web");
            }
            catch (Exception p_oEx)
            {
                if (Debug) {
                    Console.WriteLine("Session Error");
                    Console.WriteLine("HResult : " + p_oEx.HResult.ToString());
                    Console.WriteLine("Message :" + p_oEx.Message);
                    Console.WriteLine("Stack Trace :" + p_oEx.StackTrace);
                }

                WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.Forbidden;
                WebOperationContext.Current.OutgoingResponse.Headers.Add("HResult", p_oEx.HResult.ToString());

                // The original exception is not rethrown, so the client sees only this generic
                // message and the HResult header.
                throw (new System.ApplicationException("Forbidden access is denied"));
            }

            //-- vérification de l'autorisation de l'utilisation de ce web service
            if (!ListSrvcUser.Contains<string>(this.m_user)) {
                // The membership test uses the raw m_user, not the URL-decoded form, so
                // ListSrvcUser entries must match the name as it arrives.
                if (Debug) { Console.WriteLine("This user [" + this.m_user + "] cannot use this function."); }
                WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.Forbidden;
                throw (new System.ApplicationException("Forbidden access is denied"));
            }

            // This runs before l_oResult exists, so a version mismatch or database failure escapes
            // as an exception instead of being reported as error 18.
            TestCSVersion(m_workgroup);

            GenerateTokenRep l_oResult = new GenerateTokenRep();
            l_oResult.error = new Erreur();

            try
            {
                if (Debug) { Console.WriteLine("Retreave certificate : SerialNumber = [" + p_oReq.serialnumber + "]"); }
                Trace.TraceInformation("Retreave certificate : SerialNumber = [" + p_oReq.serialnumber + "]");

                X509Certificate2 myCertificate = null;
                if (!string.IsNullOrWhiteSpace(p_oReq.serialnumber))
                {
                    // The CurrentUser store is searched first and LocalMachine only when it has no
                    // match, so a certificate present in both resolves to the CurrentUser copy.
                    myCertificate = this.m_GetCert(p_oReq.serialnumber, "CurrentUser");

                    if (myCertificate == null) {
                        myCertificate = m_GetCert(p_oReq.serialnumber, "LocalMachine");
                    }
                }
                else
                {
                    // A null, empty or whitespace serial number ends up in the catch below as
                    // error 18 with this message.
                    throw new Exception("Serialnumber was empty.");
                }
                
                if (myCertificate == null)
                {
                    throw new Exception("Cannot retreave certificate.");
                }

                // The cast requires an RSA key exposed as RSACryptoServiceProvider. Any other key
                // type raises InvalidCastException, which is reported as error 18.
                RSACryptoServiceProvider publicKey = (RSACryptoServiceProvider)myCertificate.PublicKey.Key;

                // The comparison is exact and case-sensitive: only "SHA256" and "SHA1" are
                // accepted, and anything else, null included, reaches the unknown-algorithm
                // branch.
                if (p_oReq.hashalgo == "SHA256")
                {
                    SHA256Managed hasher = new SHA256Managed();
                    // The SHA256 path hashes the username's ASCII bytes, where non-ASCII
                    // characters become '?'. The SHA1 path below hashes UTF-16 little-endian
                    // bytes, so the client must sign the byte form that matches its chosen
                    // algorithm.
                    byte[] toSign = new ASCIIEncoding().GetBytes(p_oReq.username);
                    byte[] hash = hasher.ComputeHash(toSign);
                    // signedusername must be Base64; malformed text throws FormatException and
                    // becomes error 18. VerifyHash with the algorithm OID checks a PKCS#1 v1.5
                    // signature of the hash.
                    if (!publicKey.VerifyHash(hash, CryptoConfig.MapNameToOID("SHA256"), System.Convert.FromBase64String(p_oReq.signedusername)))
                    {
                        throw new Exception("invalid signing.");
                    }
                }
                else if (p_oReq.hashalgo == "SHA1")
                {
                    SHA1Managed hasher = new SHA1Managed();
                    // UnicodeEncoding produces two bytes per character, so "ab" hashes the four
                    // bytes 61 00 62 00.
                    byte[] toSign = new UnicodeEncoding().GetBytes(p_oReq.username);
                    byte[] hash = hasher.ComputeHash(toSign);
                    if (!publicKey.VerifyHash(hash, CryptoConfig.MapNameToOID("SHA1"), System.Convert.FromBase64String(p_oReq.signedusername)))
                    {
                        throw new Exception("invalid signing.");
                    }
                }
                else
                {
                    throw new Exception("Unknown hashing algorithm.");
                }

                // This reloads the calling account (m_user) so that its security level can be
                // checked. The token itself is generated later for p_oReq.username, a different
                // name.
                UMAPIUsers l_oUmapiUsers = new UMAPIUsers();
                l_oUmapiUsers.CopyWorkgroupInfos(l_oUmapiUser);
                l_oUmapiUsers.OpenSingleUser(l_oUmapiUser.Database, l_oUmapiUser, this.m_user);
                l_oUmapiUser = (UMAPIUser)l_oUmapiUsers[0];
                l_oUmapiUser.CopyWorkgroupInfos(l_oUmapiUsers);
                // The user taken from the collection receives the current web session before
                // GenerateToken is called on it.
                l_oUmapiUser.m_WebSession = this.m_websession;

                // Only a caller at administrator level can obtain tokens for other usernames;
                // anyone else gets error 18 with this message.
                if (l_oUmapiUser.SecurityLevel != UmapiEnums.UmapiSecurityLevelEnum.umapiSecuritylevelAdministrator)
                {
                    throw new Exception("You do not have enough permission.");
                }

                // The duration is in minutes and 0 turns caching off. Keys join workgroup and
                // username with a dash, so workgroup "WG1" and user "u1" give "WG1-u1".
                if (Auth.CacheGenerateTokenDuration != 0)
                {
                    if (Auth.m_GenerateTokenCache.ContainsKey($"{m_workgroup}-{p_oReq.username}"))
                    {
                        if (Debug) { Console.WriteLine($"Token was found in cache for workgroup - user [{m_workgroup}-{p_oReq.username}]."); }
                        DateTime dt = DateTime.Now;
                        DateTime dt1 = Auth.m_GenerateTokenCache[$"{m_workgroup}-{p_oReq.username}"].Item2;
                        
                        // With a duration of 30 and a token cached at 10:00, a request at 10:25
                        // (25 ≤ 30) reuses it, while one at 10:31 (31 > 30) regenerates it.
                        // Expired entries are replaced only when accessed.
                        if ((dt - dt1).TotalMinutes <= Auth.CacheGenerateTokenDuration)
                        {
                            // Even a cached token is encrypted again on every call. The false
                            // argument selects PKCS#1 v1.5 padding, which limits the plaintext to
                            // the key size in bytes minus 11, for example 245 bytes for a 2048-bit
                            // key.
                            l_oResult.cryptednewtoken = System.Convert.ToBase64String(publicKey.Encrypt(System.Text.Encoding.UTF8.GetBytes(Auth.m_GenerateTokenCache[$"{m_workgroup}-{p_oReq.username}"].Item1), false));
                        }
                        else
                        {
                            if (Debug) { Console.WriteLine("Cache of generate token was expired."); }

                            string strToken = l_oUmapiUser.GenerateToken(p_oReq.username);
                            l_oResult.cryptednewtoken = System.Convert.ToBase64String(publicKey.Encrypt(System.Text.Encoding.UTF8.GetBytes(strToken), false));
                            // The new entry is stamped with the time of this check, so the expiry
                            // window restarts from the regeneration.
                            Auth.m_GenerateTokenCache[$"{m_workgroup}-{p_oReq.username}"] = (strToken, dt);
                        }
                    }
                    else
                    {
                        if (Debug) { Console.WriteLine($"Token was found in cache for user [{p_oReq.username}]. Token was generated."); }

                        string strToken = l_oUmapiUser.GenerateToken(p_oReq.username);
                        l_oResult.cryptednewtoken = System.Convert.ToBase64String(publicKey.Encrypt(System.Text.Encoding.UTF8.GetBytes(strToken) , false));
                        Auth.m_GenerateTokenCache.Add($"{m_workgroup}-{p_oReq.username}", (strToken, DateTime.Now));
                    }
                }
                else
                {
                    if (Debug) { Console.WriteLine("No cache of generate token was activated."); }
                    // Without caching, every call produces a fresh token.
                    string strToken = l_oUmapiUser.GenerateToken(p_oReq.username);
                    l_oResult.cryptednewtoken = System.Convert.ToBase64String(publicKey.Encrypt(System.Text.Encoding.UTF8.GetBytes(strToken), false));
                }
            }
            catch (Exception p_oEx)
            {
                // Every failure inside this block uses the same number, and only the description,
                // taken from the exception message, tells them apart. cryptednewtoken stays unset
                // in that case.
                l_oResult.error.number = 18;
                l_oResult.error.description = p_oEx.Message;

                if (Debug) { Console.WriteLine("GenerateToken error : HResult = [" + p_oEx.HResult.ToString() + "] ,Message = [" + p_oEx.Message + "], StackTrace = [" + p_oEx.StackTrace + "]"); }
            }

            return l_oResult;
        }
        #endregion

        #region m_TestRedirectUrl
        /// <summary>
        /// Returns true only for an absolute URL whose host equals a RedirectWhitelistHost entry,
        /// compared case-insensitively, or, for a "*" entry, whose host equals the Referer's host.
        /// On failure it sets 403 without throwing or writing a body, so callers must stop when it
        /// returns false. An empty whitelist rejects every URL.
        /// </summary>
        private bool m_TestRedirectUrl(string p_strUrl)
        {
            if (Debug) { Console.WriteLine("Test Redirect Url [{0}].", p_strUrl); }
            Trace.TraceInformation("Test Redirect Url [{0}].", p_strUrl);

            bool l_bResult = false;
            Uri l_oUriResult;

            // Relative input such as "/SCAS/x" fails TryCreate with UriKind.Absolute and is
            // rejected immediately.
            if ( !Uri.TryCreate(p_strUrl, UriKind.Absolute, out l_oUriResult) )
            {
                string l_strMsg = "Your url is not Absolute [" + p_strUrl + "]";
                Trace.TraceInformation(l_strMsg);
                if (Debug) { Console.WriteLine(l_strMsg); }
                
                WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.Forbidden;
            }
            else
            {
                for (int l_iCpt = 0; l_iCpt < RedirectWhitelistHost.Length; l_iCpt++)
                {
                    // "*" is not a general wildcard: it accepts only a target whose host matches
                    // the Referer's host. Schemes and ports are not compared in either branch.
                    if (string.Compare(RedirectWhitelistHost[l_iCpt], "*") == 0)
                    {
                        WebHeaderCollection headers = WebOperationContext.Current.IncomingRequest.Headers;
                        if (headers.AllKeys.Contains("Referer") && !string.IsNullOrWhiteSpace(headers["Referer"]) && string.Compare((new Uri(headers["Referer"])).Host, l_oUriResult.Host, true) == 0)
                        {
                            l_bResult = true;
                            break;
                        }
                    }
                    else if (string.Compare(RedirectWhitelistHost[l_iCpt], l_oUriResult.Host, true) == 0)
                    {
                        l_bResult = true;
                        break;
                    }
                }

                if (!l_bResult)
                {
                    string l_strMsg = "you cannot redirect to url [" + p_strUrl + "]";
                    Trace.TraceInformation(l_strMsg);
                    if (Debug) { Console.WriteLine(l_strMsg); }
                    
                    // Entries are scanned in order and the first match stops the loop, so this
                    // status is set only when no entry matched.
                    WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.Forbidden;
                }
            }

            return l_bResult;
        }
        #endregion

        #region m_RedirectToLoginPage
        /// <summary>
        /// rediriger vers la page de login HTML
        /// </summary>
        /// <param name="p_strWkGrp"></param>
        /// <param name="p_strProduct"></param>
        /// <param name="p_strUrl"></param>
        /// <param name="p_strStrongAuth"></param>
        private void m_RedirectToLoginPage(string p_strWkGrp, string p_strProduct, string p_strUrl, string p_strStrongAuth, string p_strSamlV2, string p_strIsSamlOk, string p_strSageId, string p_strIsSageIdOk, string p_strSageIdRedirectHost, string p_strDescription, string p_strTwoFactorAuth, string p_strAuthorization, string p_strFcsUser, string p_strXrtLoginWebOrigin, string p_strUseXrtFederation)
        {
            // When the target URL fails the whitelist, the response keeps the 403 set there and no
            // Location header is added.
            if (! this.m_TestRedirectUrl(p_strUrl))
            {
                return;
            }

            // The ApplicationSettings section must contain websitehost, because it is read
            // unconditionally below for logging and host selection.
            System.Collections.Specialized.NameValueCollection l_oConfig = (System.Collections.Specialized.NameValueCollection)System.Configuration.ConfigurationManager.GetSection("ApplicationSettings");
            // This yields the workgroup's default host, the DEFAULT entry, or "" when neither
            // exists. The value "*" means the host is derived from p_strUrl.
            string l_strWebsitehostdefault = this.m_GeWebsitehostdefaultByWkGrp(p_strWkGrp);

            string l_strHostRedirect = "";

            if (Debug)
            {
                Console.WriteLine("websitehost : " + l_oConfig["websitehost"].ToString());
                Console.WriteLine("websitehostdefault : " + l_strWebsitehostdefault);
            }
            Trace.TraceInformation("websitehost : " + l_oConfig["websitehost"].ToString());
            Trace.TraceInformation("websitehostdefault : " + l_strWebsitehostdefault);

            // The redirect host is chosen in priority order: the SAML flag "1", then the
            // p_strIsSageIdOk flag "1", then a websitehost setting containing "*", and otherwise
            // the default host.
            if (string.Compare(p_strIsSamlOk, "1") == 0)
            {
                if (l_strWebsitehostdefault == "*")
                {
                    Uri oUrl = new Uri(p_strUrl);
                    l_strHostRedirect = oUrl.Scheme + "://" + oUrl.Host + (oUrl.Port == 80 || oUrl.Port == 443 ? "" : ":" + oUrl.Port.ToString());
                }
                else
                {
                    l_strHostRedirect = l_strWebsitehostdefault;
                }
            }
            else if (string.Compare(p_strIsSageIdOk, "1") == 0)
            {
                // The host is taken exactly as passed in p_strSageIdRedirectHost.
                l_strHostRedirect = p_strSageIdRedirectHost;
            }
            else if (l_oConfig["websitehost"].ToString().Contains("*"))
            {
                if (string.IsNullOrWhiteSpace(p_strXrtLoginWebOrigin))
                {
                    WebHeaderCollection headers = WebOperationContext.Current.IncomingRequest.Headers;
                    if (headers.AllKeys.Contains("Referer") && !string.IsNullOrWhiteSpace(headers["Referer"]))
                    {
                        Uri oUri = new Uri(headers["Referer"]);
                        // Only port 80 is dropped here, so a Referer on port 443 keeps ":443" in
                        // the derived origin.
                        l_strHostRedirect = oUri.Scheme + "://" + oUri.Host + (oUri.Port == 80 ? "" : ":" + oUri.Port.ToString());

                        // The origin derived from the Referer is whitelisted as well; on failure
                        // the method returns with the 403 already set.
                        if (! this.m_TestRedirectUrl(l_strHostRedirect))
                        {
                            return;
                        }
                    }
                    else
                    {
                        if (l_strWebsitehostdefault == "*")
                        {
                            Uri oUrl = new Uri(p_strUrl);
                            l_strHostRedirect = oUrl.Scheme + "://" + oUrl.Host + (oUrl.Port == 80 || oUrl.Port == 443 ? "" : ":" + oUrl.Port.ToString());
                        }
                        else
                        {
                            l_strHostRedirect = l_strWebsitehostdefault;
                        }
                    }
                }
                else
                {
                    // An explicit origin must also pass the whitelist before it becomes the
                    // redirect host.
                    if (! this.m_TestRedirectUrl(p_strXrtLoginWebOrigin))
                    {
                        return;
                    }

                    l_strHostRedirect = p_strXrtLoginWebOrigin;
                }
            }
            else
            {
                if (l_strWebsitehostdefault == "*")
                {
                    Uri oUrl = new Uri(p_strUrl);
                    l_strHostRedirect = oUrl.Scheme + "://" + oUrl.Host + (oUrl.Port == 80 || oUrl.Port == 443 ? "" : ":" + oUrl.Port.ToString());
                }
                else
                {
                    l_strHostRedirect = l_strWebsitehostdefault;
                }
            }

            // The JSON is built by concatenation with fixed keys, and null parameters become empty
            // strings. samlok and sageidok are appended directly, which C# also renders as "" when
            // null.
            string l_strDataBase64 = "{\"workgroup\":\"" + (p_strWkGrp == null ? "" : p_strWkGrp) + "\",\"product\":\"" + (p_strProduct == null ? "" : p_strProduct) + "\",\"url\":\"" + (p_strUrl == null ? "" : p_strUrl) + "\", \"strongauth\":\"" + (p_strStrongAuth == null ? "" : p_strStrongAuth) + "\", \"samlv2\":\"" + (p_strSamlV2 == null ? "" : p_strSamlV2) + "\", \"sageid\":\"" + (p_strSageId == null ? "" : p_strSageId) + "\", \"description\":\"" + (p_strDescription == null ? "" : p_strDescription) + "\", \"twofactorauth\":\"" + (p_strTwoFactorAuth == null ? "" : p_strTwoFactorAuth) + "\", \"authorization\":\"" + (p_strAuthorization == null ? "" : p_strAuthorization) + "\", \"fcsuser\":\"" + (p_strFcsUser == null ? "" : p_strFcsUser) + "\", \"xrtfederation\":\"" + (p_strUseXrtFederation == null ? "" : p_strUseXrtFederation) + "\",\"samlok\":\"" + p_strIsSamlOk + "\",\"sageidok\":\"" + p_strIsSageIdOk + "\"}";
            byte[] l_objDataByte = System.Text.Encoding.UTF8.GetBytes(l_strDataBase64);

            WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.Found;
            // The JSON goes through UTF-8 and Base64, and is then URL-encoded so that '+', '/' and
            // '=' survive. It is placed after "#/?data=" on the chosen host, and the 302 Found
            // status makes the client follow Location.
            WebOperationContext.Current.OutgoingResponse.Headers.Add("Location", l_strHostRedirect + "/SCAS/index.html#/?data=" + System.Net.WebUtility.UrlEncode(System.Convert.ToBase64String(l_objDataByte)));
        }
        #endregion

        #region m_HexStringToByteArray
        /// <summary>
        /// Parses two hex characters at each even index, so "0aFF" gives {0x0A, 0xFF}. An odd
        /// length makes the last Substring throw ArgumentOutOfRangeException, and non-hex
        /// characters throw FormatException.
        /// </summary>
        private byte[] m_HexStringToByteArray(string p_strHexString)
        {
           return Enumerable.Range(0, p_strHexString.Length)
                            .Where(x => x % 2 == 0)
                            .Select(x => Convert.ToByte(p_strHexString.Substring(x, 2), 16))
                            .ToArray();
        }
        #endregion

        #region m_NTUserFromEmail
        /// <summary>
        /// Looks first in the current domain with a query-by-example UserPrincipal on EmailAddress
        /// and returns the SID translated to "DOMAIN\name". Failing that, it scans every user
        /// object in each domain of the current forest. Returns "" when nothing matches.
        /// </summary>
        private string m_NTUserFromEmail(string p_strEmail)
        {
            if (Debug) { Console.WriteLine("m_NTUserFromEmail method has been called"); }

            PrincipalContext context = new PrincipalContext(ContextType.Domain);
            UserPrincipal user = new UserPrincipal(context);
            user.EmailAddress = p_strEmail;
            using (var pc = new PrincipalSearcher())
            {
                pc.QueryFilter = user;
                var result = pc.FindOne();
                if (result != null
                    && result.Sid != null)
                {
                    return result.Sid.Translate(typeof(NTAccount)).Value;
                }

                // The fallback compares each lower-cased mail attribute with p_strEmail as given,
                // so only a lower-case argument can match at this stage.
                var Domains = System.DirectoryServices.ActiveDirectory.Forest.GetCurrentForest().Domains.Cast<System.DirectoryServices.ActiveDirectory.Domain>();
                string l_strLoginName = "";
                bool l_bFound = false;
                foreach (System.DirectoryServices.ActiveDirectory.Domain D in Domains)
                {
                    if (Debug) { Console.WriteLine("DirectorySearcher : LDAP://" + D.Name); }
                    System.DirectoryServices.DirectorySearcher searcher = new System.DirectoryServices.DirectorySearcher(
                        new System.DirectoryServices.DirectoryEntry("LDAP://" + D.Name)
                    );
                    searcher.Filter = "(ObjectClass=user)";

                    foreach (System.DirectoryServices.SearchResult user1 in searcher.FindAll())
                    {
                        if (user1.Properties["mail"].Count > 0 && user1.Properties["mail"][0].ToString().ToLower().Equals(p_strEmail))
                        {
                            string l_strMail = "";
                            string l_strDisplayname = "";
                            string l_strSamaccountname = "";

                            l_strSamaccountname = user1.Properties["samaccountname"][0].ToString();
                            l_strLoginName = D.ToString().Substring(0, D.ToString().IndexOf(".")) + "\\" + l_strSamaccountname;

                            if (Debug)
                            {
                                l_strMail = user1.Properties["mail"][0].ToString();
                                // displayname is read only when Debug is on, for the log lines
                                // below.
                                l_strDisplayname = user1.Properties["displayname"][0].ToString();

                                Console.WriteLine("Email '" + l_strMail + "' was found on domain " + D.ToString());
                                Console.WriteLine("Display Name : " + l_strDisplayname);
                                Console.WriteLine("Account Name (SAM): " + l_strSamaccountname);
                                Console.WriteLine("Login Name (FCS): " + l_strLoginName);
                            }

                            // The flag breaks the outer loop once a match is found, so the first
                            // domain in forest order wins.
                            l_bFound = true;
                            break;
                        }
                    }
                    
                    if (l_bFound)
                    {
                        break;
                    }
                }

                return l_strLoginName;
            }
        }
        #endregion

        #region m_GetCert
        /// <summary>
        /// récupérer le certificat
        /// </summary>
        /// <param name="p_strSerialNumber"></param>
        /// <param name="p_strStoreLocation"></param>
        /// <returns></returns>
        private X509Certificate2 m_GetCert(string p_strSerialNumber, string p_strStoreLocation)
        {
            // Only the exact, case-sensitive string "LocalMachine" selects the machine store, and
            // any other value selects CurrentUser. Only the personal (My) store is searched.
            X509Store store = new X509Store(StoreName.My, string.Compare(p_strStoreLocation, "LocalMachine") == 0 ? StoreLocation.LocalMachine : StoreLocation.CurrentUser);
            store.Open(OpenFlags.ReadOnly);

            X509Certificate2 oCertificate = null;

            for (int l_intCpt = 0; l_intCpt < store.Certificates.Count; l_intCpt++)
            {
                // The serial number is matched case-insensitively against the certificate's hex
                // SerialNumber string, and the first match is returned. If none matches, null is
                // returned.
                if (string.Compare(store.Certificates[l_intCpt].SerialNumber, p_strSerialNumber, true) == 0)
                {
                    oCertificate = store.Certificates[l_intCpt];
                    break;
                }
            }

            return oCertificate;
        }
        #endregion

        #region m_ConvertBase64ToHex
        /// <summary>
        /// Decodes Base64 and writes each byte as two lower-case hex digits, so bytes {0x0A, 0xFF}
        /// give "0aff" and the output is twice the byte count. The capacity of 1024 is only an
        /// initial size.
        /// </summary>
        private string m_ConvertBase64ToHex(string p_strBase64Val)
        {
            byte[] ConvertBytes = System.Convert.FromBase64String(p_strBase64Val);
            StringBuilder returnval = new StringBuilder("", 1024);
            for (int cInt = 0; cInt <= ConvertBytes.Length - 1; cInt++)
            {
                string str = System.Convert.ToString((long)ConvertBytes[cInt], 16);
                // Convert.ToString with base 16 gives "a" for 10, so the padding zero keeps every
                // byte at two characters.
                if (str.Length == 1)
                {
                    returnval.Append("0");
                }

                returnval.Append(str);
            }

            return returnval.ToString();
        }
        #endregion

        #region TestCSVersion
        /// <summary>
        /// Throws unless the workgroup's stored CS model version equals ExpectedModelVersion. A
        /// matching value is cached in the static m_CsProductVersion, so later calls skip the
        /// database.
        /// </summary>
        public static void TestCSVersion(string p_strWkGrp)
        {
            bool l_bResult = false;
            Product l_oProdCs = new ProductCS();
            if (Auth.m_CsProductVersion.ContainsKey(p_strWkGrp))
            {
                if (string.Compare(Auth.m_CsProductVersion[p_strWkGrp], l_oProdCs.ExpectedModelVersion) == 0)
                {
                    l_bResult = true;
                }
            }
            else
            {
                ADODB.Connection l_oConn = new ADODB.Connection();
                try
                {
                    UMAPIUser l_oUser = new UMAPIUser();
                    l_oUser.Workgroup = p_strWkGrp;

                    string l_strQuery;
                    // In LIKE, the underscore matches any single character, so the pattern selects
                    // every APPLICATION that starts with the upper-cased prefix followed by at
                    // least one more character.
                    l_strQuery = string.Format("SELECT PROPERTIES FROM {0} WHERE APPLICATION LIKE '{1}'",
                        UMAPILib.Schema.TBL_XL_CONFIGURATION.Name, l_oProdCs.ModelPrefix.ToUpper() + "_%");

                    ADODB.Command oCmd = new ADODB.Command();
                    ADODB.Recordset l_oRs = null;
                    object l_oRecord = Type.Missing;

                    // The connection string comes from a UMAPIUser whose Workgroup has been set to
                    // this workgroup.
                    l_oConn.Open(l_oUser.ActiveConnection, "", "", -1);
                    oCmd.ActiveConnection = l_oConn;
                    oCmd.CommandText = l_strQuery;
                    l_oRs = oCmd.Execute(out l_oRecord, Type.Missing, -1);

                    if (!l_oRs.EOF)
                    {
                        // Only the first row's PROPERTIES is cached, whether or not it matches. A
                        // mismatch is removed again below.
                        Auth.m_CsProductVersion.Add(p_strWkGrp, l_oRs["PROPERTIES"]);

                        if (string.Compare(Auth.m_CsProductVersion[p_strWkGrp], l_oProdCs.ExpectedModelVersion) == 0)
                        {
                            l_bResult = true;
                        }
                    }
                    l_oRs.Close();
                    l_oRs = null;
                    l_oConn.Close();
                    l_oConn = null;
                }
                catch (Exception p_oEx)
                {
                    if (Debug) { Console.WriteLine("TestCSVersion error : HResult = [" + p_oEx.HResult.ToString() + "] ,Message = [" + p_oEx.Message + "], StackTrace = [" + p_oEx.StackTrace + "]"); }

                    // An open connection is closed before the exception is rethrown to the caller.
                    if (l_oConn != null && l_oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                    {
                        l_oConn.Close();
                    }

                    throw p_oEx;
                }
            }

            if (! l_bResult)
            {
                string l_strMsg = string.Format("Model Current Version:{0}, Expected Version:{1}", Auth.m_CsProductVersion.ContainsKey(p_strWkGrp) ? Auth.m_CsProductVersion[p_strWkGrp] : "", l_oProdCs.ExpectedModelVersion);
                // Removing the entry forces the next call to query again, so a corrected database
                // is picked up without a restart. When no row exists, the message shows an empty
                // current version.
                Auth.m_CsProductVersion.Remove(p_strWkGrp);
                if (Debug) { Console.WriteLine(l_strMsg); }
                Trace.TraceInformation(l_strMsg);

                // With ShowFriendlyMessage on, the version numbers are exposed to the client.
                // Otherwise the localized MSG_ACCESS_DENIED text for the current UI culture is
                // thrown.
                if (ShowFriendlyMessage)
                    throw new Exception(l_strMsg);
                else
                    throw new Exception(UMAPIException.resourceManager.GetString("MSG_ACCESS_DENIED", System.Threading.Thread.CurrentThread.CurrentUICulture));
            }
        }
        #endregion

        #region m_GeWebsitehostdefaultByWkGrp
        /// <summary>
        /// Looks up the workgroup's own entry first, then the "DEFAULT" entry, and returns "" when
        /// both are absent. A null or empty workgroup goes straight to "DEFAULT".
        /// </summary>
        private string m_GeWebsitehostdefaultByWkGrp(string p_strWkGrp)
        {
            string l_strResult = "";
            if (! string.IsNullOrEmpty(p_strWkGrp))
            {
                if (Auth.HashWebsitehostdefault.ContainsKey(p_strWkGrp))
                {
                    l_strResult = Auth.HashWebsitehostdefault[p_strWkGrp].ToString();
                }
                else if (Auth.HashWebsitehostdefault.ContainsKey("DEFAULT"))
                {
                    l_strResult = Auth.HashWebsitehostdefault["DEFAULT"].ToString();
                }
            }
            else if (Auth.HashWebsitehostdefault.ContainsKey("DEFAULT"))
            {
                l_strResult = Auth.HashWebsitehostdefault["DEFAULT"].ToString();
            }

            return l_strResult;
        }
        #endregion
        
        #region m_GetParentFunc
        /// <summary>
        /// Each listed code maps to the first value of its group, tested in order: 6233 gives 6230,
        /// 6395 gives 6381 and 6221 gives 6219. Codes outside every group, such as 6220 or 6378,
        /// give 0.
        /// </summary>
        private int m_GetParentFunc(int p_iFunc)
        {
            if (p_iFunc == 6219 || p_iFunc == 6221)
                return 6219;
            else if (p_iFunc >= 6230 && p_iFunc <= 6237)
                return 6230;
            else if (p_iFunc >= 6238 && p_iFunc <= 6248)
                return 6238;
            else if (p_iFunc >= 6249 && p_iFunc <= 6258)
                return 6249;
            else if (p_iFunc >= 6370 && p_iFunc <= 6377)
                return 6370;
            else if (p_iFunc >= 6320 && p_iFunc <= 6328)
                return 6320;
            else if (p_iFunc >= 6301 && p_iFunc <= 6309)
                return 6301;
            else if (p_iFunc >= 6350 && p_iFunc <= 6355)
                return 6350;
            else if (p_iFunc >= 6361 && p_iFunc <= 6363)
                return 6361;
            else if ((p_iFunc >= 6381 && p_iFunc <= 6389) || p_iFunc == 6395)
                return 6381;
            else if (p_iFunc >= 6390 && p_iFunc <= 6392)
                return 6390;
            else if (p_iFunc == 6701)
                return 6701;

            return 0;
        }
        #endregion
    }
}
