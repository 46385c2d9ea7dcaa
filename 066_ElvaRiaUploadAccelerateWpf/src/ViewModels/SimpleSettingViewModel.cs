/*
 * Holds two flags for the simple settings panel: whether the panel is visible and whether the
 * video upload option is enabled. Both start true instead of the bool default, and each setter
 * raises PropertyChanged only when its value changes.
 */
namespace ElvaRia.Upload.Accelerate.Wpf.ViewModels
{
    internal class SimpleSettingViewModel : LibraryViewModel
    {
        public SimpleSettingViewModel()
        {
            this.simpleSettingsVisible = true;
            this.videoUploadEnabled = true;
        }

        private bool simpleSettingsVisible;

        public bool IsSimpleSettingsPanelVisible
        {
            get { return simpleSettingsVisible; }
            set
            {
                if (simpleSettingsVisible != value)
                {
                    simpleSettingsVisible = value;
                    OnPropertyChanged("IsSimpleSettingsPanelVisible");
                }
            }
        }

        private bool videoUploadEnabled;

        public bool IsVideoUploadOptionEnabled
        {
            get { return videoUploadEnabled; }
            set
            {
                if (videoUploadEnabled != value)
                {
                    videoUploadEnabled = value;
                    OnPropertyChanged("IsVideoUploadOptionEnabled");
                }
            }
        }


    }
}
