using R_AuthProviderCommon.DTOs;
using System.Threading.Tasks;

namespace R_AuthProviderCommon.Interfaces
{
    public interface R_IAuthProvider
    {
        /// <summary>
        /// Attempt to get the token based on the method that are applied
        /// </summary>
        /// <param name="poParameter">Custom parameter based on the setup</param>
        /// <returns>Token</returns>
        Task<R_AuthTokenDTO> R_GetTokenAsync(R_RequestTokenParameterDTO poParameter);
    }
}
