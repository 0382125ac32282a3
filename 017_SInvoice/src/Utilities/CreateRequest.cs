/*
 * Builds short codes and sends HTTP requests for the invoice service, plus UTF-8 Base64 helpers.
 * EINVEncode writes a non-negative number in base 33 over the alphabet table. Both request methods
 * write an optional body, call InitiateSSLTrust and return the reply text, while refMsg gets that
 * text prefixed "OK:" or an error prefixed "ERR:". The TLS version and certificate callback they
 * set are process-wide ServicePointManager settings, so they apply to every later HttpWebRequest
 * in the process.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace SInvoice.Utilities
{
    public class CreateRequest
    {
        /// <summary>
        /// These 33 symbols are the digits of EINVEncode (no letter O, no 0 or 1), so reordering
        /// the table changes every code produced.
        /// </summary>
        private static string[] alphabetArray = new string[] {
                "A", "B", "C", "D", "E", "F", "G", "H", "I", "J",
                "K", "L", "M", "N", "P", "Q", "R", "S", "T", "U",
                "V", "W", "X", "Y", "Z", "2", "3", "4", "5", "6",
                "7", "8", "9"
        };

        /// <summary>
        /// Digits come out least significant first: 34 gives 34 % 33 = 1 ("B"), then 1 ("B"), so
        /// "BB"; 33 gives "A" then "B", so "AB". Negative input yields "" and zero yields "A".
        /// </summary>
        public static string EINVEncode(long inp)
        {
            if (inp < 0)
                return "";

            int d = alphabetArray.Length;
            string encode = "";
            if (inp == 0)
            {
                return alphabetArray[0];
            }
            while (inp > 0)
            {
                int key = Convert.ToInt32(inp % d);
                inp = inp / d;
                encode += alphabetArray[key];
            }
            return encode;
        }

        /// <summary>
        /// Posts JSON with timeOut in milliseconds and no authorization header. An exception while
        /// reading an error body escapes to the caller, because a throw inside a catch is not
        /// handled by the sibling catch below.
        /// </summary>
        public static string webRequestgetToken(string pzUrl, string pzData, int timeOut, ref string refMsg)
        {
            string pzResult = string.Empty;

            try
            {
             
               
                HttpWebRequest req = (HttpWebRequest)WebRequest.Create(pzUrl);

                req.ContentType = "application/json";
                req.Method = "POST";
                req.Timeout = timeOut;
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12; // Fix lỗi request cần TLS 1.2 với server.

                if (!string.IsNullOrEmpty(pzData))
                {
                    using (var streamWriter = new StreamWriter(req.GetRequestStream()))
                    {
                        string json = pzData;
                        streamWriter.Write(json);
                        streamWriter.Flush();
                        streamWriter.Close();
                    }
                }

                // Swaps in the certificate callback on every call, before GetResponse fetches the
                // reply.
                InitiateSSLTrust();

              
                HttpWebResponse resp = (HttpWebResponse)req.GetResponse();
                using (StreamReader sr = new StreamReader(resp.GetResponseStream()))
                {
                    pzResult = sr.ReadToEnd();
                }

                refMsg = "OK:" + pzResult;
            }
            catch (WebException ex)
            {
                // An HTTP error body comes back as if it were a success, with "OK:" in refMsg, so
                // callers must read the body to tell them apart. If ex.Response is null both get
                // "ERR:" plus the message.
                if (ex.Response == null)
                {
                    refMsg = "ERR:" + ex.Message;
                    return "ERR:" + ex.Message;
                }
                try
                {
                    using (WebResponse response = ex.Response)
                    {
                        HttpWebResponse httpResponse = (HttpWebResponse)response;
                        using (Stream data = response.GetResponseStream())
                        {
                            using (StreamReader sr = new StreamReader(data))
                            {
                                pzResult = sr.ReadToEnd();
                            }
                        }

                    }
                    refMsg = "OK:" + pzResult;
                }
                catch (Exception ex1)
                {
                    throw ex1;
                }
            }
            catch (Exception ex)
            {
                // Non-HTTP failures, such as a malformed URL, return the same "ERR:" text stored
                // in refMsg.
                refMsg = "ERR:" + ex.Message;
                pzResult = "ERR:" + ex.Message;
            }

            return pzResult;
        }

        /* PzMethod POST|GET|PUT|DELETE|... */
        public static string webRequest(string pzUrl, string pzData, string pzAuthorization, string pzMethod,
            string pzContentType, int timeOut, ref string refMsg, VIETTEL_SERVICE_VERSION serviceVersion = VIETTEL_SERVICE_VERSION.V1)
        {
            // V1 turns every HTTP error into an exception for the caller, while other versions
            // return the error body as if it were a success.
            string pzResult = string.Empty;

            try
            {
                HttpWebRequest req = (HttpWebRequest)WebRequest.Create(pzUrl);

                req.ContentType = pzContentType;
                req.Method = pzMethod;
                req.Timeout = timeOut;

                // V2 sends pzAuthorization verbatim as the Cookie header; otherwise it follows
                // "Basic " unchanged and the connection is not kept alive. Headers are set before
                // GetRequestStream because HttpWebRequest rejects header changes once the body
                // stream is open.
                if (serviceVersion == VIETTEL_SERVICE_VERSION.V2)
                {
                    req.Headers.Add("Cookie", pzAuthorization);
                }
                else
                {
                    req.Headers.Add("Authorization", "Basic " + pzAuthorization);
                    req.KeepAlive = false;
                }
               
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12; // Fix lỗi request cần TLS 1.2 với server.
              
                if (!string.IsNullOrEmpty(pzData))
                {
                    using (var streamWriter = new StreamWriter(req.GetRequestStream()))
                    {
                        string json = pzData;
                        streamWriter.Write(json);
                        streamWriter.Flush();
                        streamWriter.Close();
                    }
                }

                InitiateSSLTrust();

                HttpWebResponse resp = (HttpWebResponse)req.GetResponse();
                using (StreamReader sr = new StreamReader(resp.GetResponseStream()))
                {
                    pzResult = sr.ReadToEnd();                   
                }

                refMsg = "OK:" + pzResult;
            }
            catch (WebException ex)
            {
                // This rethrow is not caught by the general catch below, so V1 callers receive
                // HTTP and network failures as exceptions with refMsg left as they passed it.
                if (serviceVersion == VIETTEL_SERVICE_VERSION.V1)
                    throw ex;

                if (ex.Response == null)
                {
                    refMsg = "ERR:" + ex.Message;
                    return "ERR:" + ex.Message;
                }
                try
                {
                    using (WebResponse response = ex.Response)
                    {
                        HttpWebResponse httpResponse = (HttpWebResponse)response;                        
                        using (Stream data = response.GetResponseStream())
                        {
                            using (StreamReader sr = new StreamReader(data))
                            {
                                pzResult = sr.ReadToEnd();                             
                            }
                        }

                    }
                    refMsg = "OK:" + pzResult;
                }
                catch (Exception ex1)
                {
                    throw ex1;
                }
            }
            catch (Exception ex)
            {
                refMsg = "ERR:" + ex.Message;
                pzResult = "ERR:" + ex.Message;
            }

            return pzResult;
        }

        /// <summary>
        /// The callback is global to the process, so it governs every later HTTPS request, not only
        /// the ones made here.
        /// </summary>
        public static void InitiateSSLTrust()
        {
            try
            {
                // Accept only server certificates that pass standard validation
                ServicePointManager.ServerCertificateValidationCallback =
                    new RemoteCertificateValidationCallback(
                        (object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors) =>
                        { return sslPolicyErrors == SslPolicyErrors.None; }
                    );
            }
            catch (Exception ex)
            {
                // A failure is only written to the console and does not stop the caller's request.
                System.Console.WriteLine(ex.Message);
            }
        }
        /* Decode */
        public static string Base64Encode(string plainText)
        {
            // Text becomes UTF-8 bytes first, so "é" is two bytes and encodes as "w6k="; null
            // input throws.
            var plainTextBytes = UTF8Encoding.UTF8.GetBytes(plainText);
            return System.Convert.ToBase64String(plainTextBytes);
        }
        public static string Base64Decode(string base64EncodedData)
        {
            // Invalid Base64 throws FormatException; reading the bytes as UTF-8 reverses
            // Base64Encode.
            var base64EncodedBytes = System.Convert.FromBase64String(base64EncodedData);
            return System.Text.Encoding.UTF8.GetString(base64EncodedBytes);
        }
    }
}
