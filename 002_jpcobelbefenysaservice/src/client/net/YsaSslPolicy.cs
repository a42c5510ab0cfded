/*
 * Accepts a server certificate only when the reported problem code is zero, meaning no validation
 * error was found.
 */
using System.Net;
using System.Security.Cryptography.X509Certificates;

namespace jp.co.belbefen.ysa.service.client.net
{
    public class YsaSslPolicy : ICertificatePolicy
    {
        /// <summary>
        /// SSL
        /// </summary>
        /// <param name="srvPoint"></param>
        /// <param name="certificate"></param>
        /// <param name="request"></param>
        /// <param name="certificateProblem"></param>
        /// <returns></returns>
        public bool CheckValidationResult(ServicePoint srvPoint, X509Certificate certificate, WebRequest request, int certificateProblem)
        {
            // Any nonzero code rejects the certificate, whatever that code means.
            return certificateProblem == 0;
        }
    }
}
