/*
 * A bindable status entry that pairs a LibraryFileStatus with a three-state validity flag and a
 * message. Each setter stores the value and raises a change notification under the property's
 * name, but only when the value differs from the stored one.
 */
using ElvaRia.Library.Components;

using System;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models
{
    class LibraryChapterFileStatusModel : LibraryDataModel
    {
        private LibraryFileStatus libraryFileStatus;
        public LibraryFileStatus LibraryFileStatus
        {
            get { return libraryFileStatus; }
            set
            {
                if (libraryFileStatus != value)
                {
                    libraryFileStatus = value;
                    OnPropertyChanged("LibraryFileStatus");
                }
            }
        }

        /// <summary>
        /// Null is a third state besides true and false, and a change between null and false still
        /// raises a notification.
        /// </summary>
        private Boolean? statusValid;
        public Boolean? StatusValid
        {
            get { return statusValid; }
            set
            {
                if (statusValid != value)
                {
                    statusValid = value;
                    OnPropertyChanged("StatusValid");
                }
            }
        }

        private String message;

        public String Message
        {
            get { return message; }
            set
            {
                if (message != value)
                {
                    message = value;
                    OnPropertyChanged("Message");
                }
            }
        }
    }
}
