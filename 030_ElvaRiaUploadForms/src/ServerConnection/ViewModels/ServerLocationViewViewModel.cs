/*
 * Holds the text and input state for a server-location view: a title, a label and a nested
 * input-with-validation view model for each of the server name and the server address. Each setter
 * stores the value and calls OnPropertyChanged with the property's name only when the new value
 * differs, so assigning the same value again raises nothing.
 */
using ElvaRia.Upload.Forms.ServerConnection.Models;
using System;

namespace ElvaRia.Upload.Forms.ServerConnection.ViewModels
{
    class ServerLocationViewViewModel : ViewModelBase
    {
        #region Title
        private String title;
        public String Title
        {
            get { return title; }
            set
            {
                // String != compares contents, so assigning an equal but separate string (say
                // "Server" again) raises no notification, and null over null counts as no change.
                if (title != value)
                {
                    title = value;
                    // The name passed must match the property name exactly; renaming the property
                    // without updating this string leaves the notification naming the old
                    // property.
                    OnPropertyChanged("Title");
                }
            }
        }
        #endregion

        #region ServerNameTitle
        private String serverNameTitle;
        public String ServerNameTitle
        {
            get { return serverNameTitle; }
            set
            {
                if (serverNameTitle != value)
                {
                    serverNameTitle = value;
                    OnPropertyChanged("ServerNameTitle");
                }
            }
        }
        #endregion

        #region ServerNameViewViewModel;
        private InputWithValidationViewViewModel serverNameViewViewModel;
        public InputWithValidationViewViewModel ServerNameViewViewModel
        {
            get { return serverNameViewViewModel; }
            set
            {
                // Replacing the nested view model notifies listeners that the property now holds a
                // different object; changes made inside the nested model are not reported through
                // this property.
                if (serverNameViewViewModel != value)
                {
                    serverNameViewViewModel = value;
                    OnPropertyChanged("ServerNameViewViewModel");
                }
            }
        }
        #endregion

        #region ServerAddressTitle
        private String serverAddressTitle;
        public String ServerAddressTitle
        {
            get { return serverAddressTitle; }
            set
            {
                if (serverAddressTitle != value)
                {
                    serverAddressTitle = value;
                    OnPropertyChanged("ServerAddressTitle");
                }
            }
        }
        #endregion

        #region ServerAddressViewViewModel;
        private InputWithValidationViewViewModel serverAddressViewViewModel;
        public InputWithValidationViewViewModel ServerAddressViewViewModel
        {
            get { return serverAddressViewViewModel; }
            set
            {
                if (serverAddressViewViewModel != value)
                {
                    serverAddressViewViewModel = value;
                    OnPropertyChanged("ServerAddressViewViewModel");
                }
            }
        }
        #endregion
    }
}
