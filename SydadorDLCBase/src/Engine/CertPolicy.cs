using System.Net;
using System.Security.Cryptography.X509Certificates;

namespace Sydador.DLC.Base.Engine
{
    /// <summary>
    /// Accepts the server's certificate whatever its problems.
    /// </summary>
    internal class CertPolicy : ICertificatePolicy
    {
        public bool CheckValidationResult(ServicePoint srvPoint, X509Certificate certificate, WebRequest request, int certificateProblem)
        {
            return true;
        }
    }
}
