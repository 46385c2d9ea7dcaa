/*
 * Declares the Cdecl entry points of the LocalCacheNative library: a size query and a buffer fill
 * for certificate data, plus five getters that each return a string pointer through a ref
 * argument, which InternalResources reads as a BSTR and then frees.
 */
using System;
using System.Runtime.InteropServices;

namespace ElvaRia.LocalCache.Native.Helper
{
    public static class NativeMethods
    {
        //Cert
        [DllImport("LocalCacheNative", EntryPoint = "GetSslDataSize", CallingConvention = CallingConvention.Cdecl)]
        public static extern UInt64 GetSslDataSize();

        /// <summary>
        /// The byte array is marshaled as a pointer to its first element without its length, so
        /// this call gives the native side no size for the buffer.
        /// </summary>
        [DllImport("LocalCacheNative", EntryPoint = "GetSslData", CallingConvention = CallingConvention.Cdecl)]
        public static extern void GetSslData(byte[] buffer);

        //ClientId
        [DllImport("LocalCacheNative", EntryPoint = "GetClientId", CallingConvention = CallingConvention.Cdecl)]
        public static extern void GetClientId(ref IntPtr value);

        //ClientSecret
        [DllImport("LocalCacheNative", EntryPoint = "GetClientSecret", CallingConvention = CallingConvention.Cdecl)]
        public static extern void GetClientSecret(ref IntPtr value);

        //ClientIdOnline
        [DllImport("LocalCacheNative", EntryPoint = "GetClientIdOnline", CallingConvention = CallingConvention.Cdecl)]
        public static extern void GetClientIdOnline(ref IntPtr value);

        //ClientSecretOnline
        [DllImport("LocalCacheNative", EntryPoint = "GetClientSecretOnline", CallingConvention = CallingConvention.Cdecl)]
        public static extern void GetClientSecretOnline(ref IntPtr value);

        //SslCertPass
        [DllImport("LocalCacheNative", EntryPoint = "GetSslCertPass", CallingConvention = CallingConvention.Cdecl)]
        public static extern void GetSslCertPass(ref IntPtr value);
    }
}
