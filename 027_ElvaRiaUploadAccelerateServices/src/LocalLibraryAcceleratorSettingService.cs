/*
 * Reports two feature switches to WCF clients from an ISimpleSettingManager that is resolved from
 * ServerServiceProvider.Services on each call.
 */
using System;
using System.ServiceModel;

using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.Services
{
    /// <summary>
    /// There is a single instance with concurrent calls, and the class holds no state of its own.
    /// </summary>
    [ServiceBehavior(
         InstanceContextMode = InstanceContextMode.Single,
         ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class LocalLibraryAcceleratorSettingService :
        IAcceleratorSettingService
    {
        #region Public Methods

        bool IAcceleratorSettingService.IsSimpleSettingEnabled()
        {
            var serviceProvider = ServerServiceProvider.Services;
            try
            {
                var manager =
                    serviceProvider.GetService<ISimpleSettingManager>();
                bool isEnabled = manager.IsSimpleSettingEnabled();

                return isEnabled;
            }
            catch (Exception ex)
            {
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, null,
                    "{1EB89B15-4D9D-4FBF-BAFA-E2A96507764C}");
                // Any exception is logged and reported as false, so an error reads the same as a
                // disabled setting.
                return false;
            }
        }

        bool IAcceleratorSettingService.IsVideoUploadEnabled()
        {
            var serviceProvider = ServerServiceProvider.Services;
            try
            {
                var manager =
                    serviceProvider.GetService<ISimpleSettingManager>();
                bool isEnabled = manager.IsVideoUploadEnabled();

                return isEnabled;
            }
            catch (Exception ex)
            {
                var logger = serviceProvider.GetService<ILogWriter>();
                logger.WriteError(ex, null,
                    "{D97B7705-0C4F-447D-A48F-77EDF56769F8}");
                // This uses the same fallback as IsSimpleSettingEnabled: the error is logged, then
                // false is returned.
                return false;
            }
        }

        #endregion
    }
}
