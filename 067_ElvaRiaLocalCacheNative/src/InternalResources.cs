/*
 * Lazily loads five configuration strings from the native library into one static ConfigData and
 * exposes them through read-only static properties. The first property read runs GetConfigData,
 * which calls each native getter in turn, copies the returned BSTR into a managed string and frees
 * it. Later reads return the cached object. If loading throws, the cache is cleared and the
 * exception is rethrown, so the next read starts over.
 */
using ElvaRia.LocalCache.Native.Helper;
using ElvaRia.LocalCache.Native.Models;
using System;
using System.Runtime.InteropServices;

namespace ElvaRia.LocalCache.Native
{
    public class InternalResources
    {
        #region Internal Members

        private static ConfigData _configData = null;

        private static ConfigData GetConfigData()
        {
            if (_configData != null)
            {
                return _configData;
            }
            try
            {
                _configData = new ConfigData();

                // One pointer variable serves all five calls: each native call overwrites it
                // before it is read, and each BSTR is freed right after it is copied.
                IntPtr tmpPtr = IntPtr.Zero;
                NativeMethods.GetClientId(ref tmpPtr);
                _configData.ClientId = Marshal.PtrToStringBSTR(tmpPtr);
                Marshal.FreeBSTR(tmpPtr);

                NativeMethods.GetClientSecret(ref tmpPtr);
                _configData.ClientSecret = Marshal.PtrToStringBSTR(tmpPtr);
                Marshal.FreeBSTR(tmpPtr);

                NativeMethods.GetClientIdOnline(ref tmpPtr);
                _configData.ClientIdOnline = Marshal.PtrToStringBSTR(tmpPtr);
                Marshal.FreeBSTR(tmpPtr);

                NativeMethods.GetClientSecretOnline(ref tmpPtr);
                _configData.ClientSecretOnline = Marshal.PtrToStringBSTR(tmpPtr);
                Marshal.FreeBSTR(tmpPtr);

                NativeMethods.GetSslCertPass(ref tmpPtr);
                _configData.SslCertPassword = Marshal.PtrToStringBSTR(tmpPtr);
                Marshal.FreeBSTR(tmpPtr);
            }
            catch
            {
                _configData = null;
                throw;
            }

            return _configData;
        }
        #endregion

        #region Public Members

        /// <summary>
        /// Whichever of these properties is read first triggers the load, so any of them can throw
        /// on that read.
        /// </summary>
        public static string ClientId { get => GetConfigData().ClientId; }
        public static string ClientSecret { get => GetConfigData().ClientSecret; }
        public static string ClientIdOnline { get => GetConfigData().ClientIdOnline; }
        public static string ClientSecretOnline { get => GetConfigData().ClientSecretOnline; }
        public static string SslCertPassword { get => GetConfigData().SslCertPassword; }
        #endregion
    }
}
