using System.Reflection;

namespace R_AuthProviderCommon.Helpers
{
    public static partial class R_AuthProviderLoader
    {
        /// <summary>
        /// Loads the authentication provider's assembly by its name (or by its file path).
        /// </summary>
        /// <param name="pcDllName">Assembly name, or path of the provider's dll.</param>
        /// <returns>The loaded assembly.</returns>
        public static Assembly LoadAuthProvider(string pcDllName)
        {
            if (pcDllName.EndsWith(".dll", System.StringComparison.OrdinalIgnoreCase))
                return Assembly.LoadFrom(pcDllName);
            return Assembly.Load(pcDllName);
        }
    }
}
