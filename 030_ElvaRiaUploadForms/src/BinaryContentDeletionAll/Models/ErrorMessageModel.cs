/*
 * A bindable pair of a service GUID and a message text. Each setter stores the new value and
 * raises a change notification through ModelBase, but only when the value differs from the stored
 * one.
 */
using System;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models
{
    class ErrorMessageModel : ModelBase
    {
        private Guid serviceGuid;
        public Guid ServiceGuid
        {
            get { return serviceGuid; }
            set
            {
                if (serviceGuid != value)
                {
                    serviceGuid = value;
                    OnPropertyChanged("ServiceGuid");
                }
            }
        }

        private String message;

        public String Message
        {
            get { return message; }
            set
            {
                // String inequality compares contents, so assigning an equal text raises no
                // notification.
                if (message != value)
                {
                    message = value;
                    OnPropertyChanged("Message");
                }
            }
        }
    }
}
