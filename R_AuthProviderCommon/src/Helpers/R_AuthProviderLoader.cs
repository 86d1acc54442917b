using R_AuthProviderCommon.DTOs;
using R_AuthProviderCommon.Interfaces;
using System;
using System.Linq;
using System.Net.Http;
using System.Reflection;

namespace R_AuthProviderCommon.Helpers
{
    public static partial class R_AuthProviderLoader
    {
        /// <summary>
        /// Reflection, creates an instance of the authentication provider from the assembly.
        /// </summary>
        /// <param name="poAssembly">The assembly to create an instance from.</param>
        /// <param name="poConfig">The configuration for the authentication provider.</param>
        /// <param name="poHttpClient">The HttpClient for making requests.</param>
        /// <returns> An instance of the authentication provider. </returns>
        /// <exception cref="InvalidOperationException"> Thrown when no implementation of the interface is found or when the instance cannot be created. </exception>
        public static R_IAuthProvider InstantiateAuthProvider(Assembly poAssembly, R_AuthProviderConfig poConfig, HttpClient poHttpClient)
        {
            try
            {
                // Check if type is implementing R_IAuthProvider
                Type interfaceType = typeof(R_IAuthProvider);
                var implementationType = poAssembly.GetTypes()
                    .FirstOrDefault(t => interfaceType.IsAssignableFrom(t) && !t.IsInterface && !t.IsAbstract);

                if (implementationType == null)
                {
                    throw new InvalidOperationException("No implementation of R_IAuthProvider found in the assembly.");
                }

                // Create an instance of the found implementation
                var instance = Activator.CreateInstance(implementationType, poConfig, poHttpClient);
                if (instance == null || !(instance is R_IAuthProvider))
                {
                    throw new InvalidOperationException($"Failed to create an instance of {implementationType.FullName}.");
                }

                return (R_IAuthProvider)instance;
            }
            catch (Exception ex)
            {
                throw new Exception($"Error in InstantiateAuthProvider: {ex.Message}", ex);
            }
        }

        public static R_IAuthProvider LoadAndInstantiateAuthProvider(string pcDllName, R_AuthProviderConfig poConfig, HttpClient poHttpClient)
        {
            var loAssembly = LoadAuthProvider(pcDllName);
            return InstantiateAuthProvider(loAssembly, poConfig, poHttpClient);
        }
    }
}
