/*
 * Selects the token flow: the parameterless constructor asks for client credentials, and the other
 * marks a refresh with the given token and optional user data, which R_AuthProviderBase checks is
 * non-blank.
 */
namespace R_AuthProviderCommon.DTOs
{
    public class R_RequestTokenParameterDTO
    {
        public bool WithRefreshToken { get; }
        public string RefreshToken { get; }
        public object UserParameter { get; }

        public R_RequestTokenParameterDTO()
        {
            WithRefreshToken = false;
            RefreshToken = "";
        }

        public R_RequestTokenParameterDTO(string refreshToken, object userParameter = null)
        {
            WithRefreshToken = true;
            RefreshToken = refreshToken;
            UserParameter = userParameter;
        }
    }
}
