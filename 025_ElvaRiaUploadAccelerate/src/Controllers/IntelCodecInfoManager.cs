/*
 * Reports whether the H.264 encoder's hardware library is enabled by reading a numeric value under
 * the current user's registry hive. The 64-bit lookup is tried first; the 32-bit lookup is used
 * only when the 64-bit one gives no answer. A missing key, a missing value or a non-numeric value
 * from both lookups reads as false.
 */
using System;
using System.ComponentModel.Design;
using ElvaRia.Upload.Accelerate.Extensions;
using Microsoft.Win32;

namespace ElvaRia.Upload.Accelerate.Controllers
{
    class IntelCodecInfoManager : IDisposable, IServiceProvider, ElvaRia.Upload.Accelerate.ICodecInfoManager
    {
        /// <summary>
        /// Subkey opened under HKEY_CURRENT_USER; the value named on the next line holds a number
        /// where anything above 0 means enabled.
        /// </summary>
        const string INTEL_MEDIA_SDK_H264_ENCODER_KEY = @"Software\Intel\Media SDK Sample Filters\H264 Encoder";
        const string INTEL_MEDIA_SDK_H264_ENCODER_IsHWMfxLib = "IsHWMfxLib";

        bool disposed;
        ServiceContainer services;

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposed)
                return;

            try
            {
                services.Dispose();
            }
            catch
            {
            }

            disposed = true;
        }

        #endregion

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
                return services.GetService(serviceType);

            return null;
        }

        #endregion

        #region ICodecInfoManager Members

        /// <summary>
        /// Read-only in practice: each get reads the registry again, with no caching, and any set
        /// throws.
        /// </summary>
        bool ICodecInfoManager.HardwareAccelerationEnabled
        {
            get
            {
                return IsHardwareAccelerationEnabled();
            }

            set
            {
                throw new Exception("unable to set hardware acceleration option externally.");
            }
        }

        #endregion

        public IntelCodecInfoManager(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
        }

        ~IntelCodecInfoManager()
        {
            Dispose(false);
        }

        /// <summary>
        /// A definite answer from the 64-bit read wins, even when it is false. For example, a
        /// 64-bit value of 0 returns false without reading the 32-bit value; the 32-bit read
        /// decides only when the 64-bit read returns null.
        /// </summary>
        bool IsHardwareAccelerationEnabled()
        {
            bool? isHardwareAccelerationEnabledInHive64 = IsHardwareAccelerationEnabledInHive64();

            if (isHardwareAccelerationEnabledInHive64.HasValue)
                return isHardwareAccelerationEnabledInHive64.Value;

            bool? isHardwareAccelerationEnabledInHive32 = IsHardwareAccelerationEnabledInHive32();
            return (isHardwareAccelerationEnabledInHive32.HasValue && isHardwareAccelerationEnabledInHive32.Value);
        }

        /// <summary>
        /// Returns null rather than false when the key or value is absent or unparseable, so the
        /// caller can tell "not set" from "disabled". For example, "1" gives true, "0" or "-1"
        /// gives false, and "yes" gives null.
        /// </summary>
        bool? IsHardwareAccelerationEnabledInHive32()
        {
            using (RegistryKey rKey = Registry.CurrentUser.OpenSubKey(INTEL_MEDIA_SDK_H264_ENCODER_KEY))
            {
                if (rKey == null)
                    return null;

                object regKeyIsHWMfxLib = rKey.GetRegKey32(INTEL_MEDIA_SDK_H264_ENCODER_IsHWMfxLib);

                if (regKeyIsHWMfxLib == null)
                    return null;

                int isHWMfxLib = 0;

                if (!int.TryParse(regKeyIsHWMfxLib.ToString(), out isHWMfxLib))
                    return null;

                return isHWMfxLib > 0;
            }
        }

        /// <summary>
        /// Same parsing as the 32-bit variant, but reads the value through GetRegKey64.
        /// </summary>
        bool? IsHardwareAccelerationEnabledInHive64()
        {
            using (RegistryKey rKey = Registry.CurrentUser.OpenSubKey(INTEL_MEDIA_SDK_H264_ENCODER_KEY))
            {
                if (rKey == null)
                    return null;

                object regKeyIsHWMfxLib = rKey.GetRegKey64(INTEL_MEDIA_SDK_H264_ENCODER_IsHWMfxLib);

                if (regKeyIsHWMfxLib == null)
                    return null;

                int isHWMfxLib = 0;

                if (!int.TryParse(regKeyIsHWMfxLib.ToString(), out isHWMfxLib))
                    return null;

                return isHWMfxLib > 0;
            }
        }
    }
}
