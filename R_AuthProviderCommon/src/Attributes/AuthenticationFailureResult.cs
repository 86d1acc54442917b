/*
 * Turns an authentication failure into a 401 Unauthorized response that carries the given reason
 * phrase and is linked to the failing request. HMACAuthenticationAttribute puts it in the
 * context's ErrorResult, and TokenAuthorizationAttribute runs it directly when an unexpected
 * exception is caught.
 */
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;

namespace R_AuthProviderCommon.Attributes
{
    public class AuthenticationFailureResult : IHttpActionResult
    {
        public string ReasonPhrase { get; }
        public HttpRequestMessage Request { get; }

        public AuthenticationFailureResult(string reasonPhrase, HttpRequestMessage request)
        {
            ReasonPhrase = reasonPhrase;
            Request = request;
        }

        public Task<HttpResponseMessage> ExecuteAsync(CancellationToken cancellationToken)
        {
            return Task.FromResult(new HttpResponseMessage(HttpStatusCode.Unauthorized)
            {
                RequestMessage = Request,
                ReasonPhrase = ReasonPhrase
            });
        }
    }
}
