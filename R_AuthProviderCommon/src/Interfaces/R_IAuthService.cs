/*
 * Supplies the client secret that HMACAuthenticationAttribute uses to check a client ID's
 * signature.
 */
namespace R_AuthProviderCommon.Interfaces
{
    public interface R_IAuthService
    {
        string GetClientSecret(string pcClientId);
    }
}
