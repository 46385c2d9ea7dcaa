/*
 * Holds the hardware acceleration flag and its status text for binding. Each setter raises
 * PropertyChanged only when the value actually changes, so repeated identical updates from the
 * controller cause no notifications.
 */
namespace ElvaRia.Upload.Accelerate.Wpf.ViewModels
{
    internal class CodecInfoViewModel : LibraryViewModel
    {
        private bool hardwareAccelerationInUse;

        public bool HardwareAccelerationInUse
        {
            get { return hardwareAccelerationInUse; }
            set
            {
                if (hardwareAccelerationInUse != value)
                {
                    hardwareAccelerationInUse = value;
                    OnPropertyChanged("HardwareAccelerationInUse");
                }
            }
        }

        private string hardwareAccelerationInUseText;
        public string HardwareAccelerationInUseText
        {
            get { return hardwareAccelerationInUseText; }
            set
            {
                // Strings compare by value, so assigning equal text raises nothing.
                if (hardwareAccelerationInUseText != value)
                {
                    hardwareAccelerationInUseText = value;
                    OnPropertyChanged("HardwareAccelerationInUseText");
                }
            }
        }
    }
}
