/*
 * Model carrying a service Guid and a message text, each raising PropertyChanged through ModelBase
 * only when its value changes.
 */
using System;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models
{
    internal class NotificationMessageModel : ModelBase
    {
        public NotificationMessageModel()
        {
        }

        public Guid ServiceGuid
        {
            get
            {
                return this.serviceGuid;
            }
            set
            {
                // Guid != compares by value, so assigning an equal Guid raises no event.
                if (this.serviceGuid != value)
                {
                    this.serviceGuid = value;
                    this.OnPropertyChanged("ServiceGuid");
                }
            }
        }

        public string Message
        {
            get
            {
                return this.message;
            }
            set
            {
                // The same applies to the message: an equal string counts as no change.
                if (this.message != value)
                {
                    this.message = value;
                    this.OnPropertyChanged("Message");
                }
            }
        }

        private Guid serviceGuid;
        private string message;
    }
}
