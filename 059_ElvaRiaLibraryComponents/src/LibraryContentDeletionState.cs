/*
 * Holds the observable progress of one content-deletion run: an id, the chapter being processed, a
 * message, the record ids and the process status. Status is kept both as the enum and as its name;
 * the name is the serialized form and the enum setter keeps it in step. Changes to the chapter,
 * the message and the enum status raise PropertyChanged for listeners.
 */
using System;
using System.Collections.Concurrent;
using System.ComponentModel;
using System.Runtime.Serialization;
using System.Threading;

namespace ElvaRia.Library.Components
{
    [DataContract()]
    public class LibraryContentDeletionState : INotifyPropertyChanged
    {
        /// <summary>
        /// An instance event.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;  

        /// <summary>
        /// This method is called by the Set accessor of each property.  
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Shared by all instances in the process; Interlocked.Increment gives unique, increasing
        /// ids across threads, starting at 1.
        /// </summary>
        private static long lastId = 0;

        private int currentChapterId;
        private string processStatusName;
        private string message;
        private ProcessStatus processStatus;

        [DataMember(Name = "id")]
        public long Id { get; set; }

        [DataMember(Name = "chapterId")]
        public int CurrentChapterId
        {
            get
            {
                return currentChapterId;
            }
            set
            {
                if (currentChapterId != value)
                {
                    currentChapterId = value;
                    OnPropertyChanged("CurrentChapterId");
                }
            }
        }

        [DataMember(Name = "status")]
        public string ProcessStatusName
        {
            get
            {
                return processStatusName;
            }
            // Updates the enum through the field without raising PropertyChanged; a name that
            // fails to parse is stored while ProcessStatus keeps its old value. Numeric strings
            // parse too, so "256" gives Completed.
            set
            {
                if (processStatusName != value)
                {
                    processStatusName = value;

                    var tmpState = ProcessStatus.Unstarted;
                    if (Enum.TryParse<ProcessStatus>(value, out tmpState))
                    {
                        processStatus = tmpState;
                    }
                }
            }
        }

        [DataMember(Name = "message")]
        public string Message
        {
            get
            {
                return message;
            }
            set
            {
                if (message != value)
                {
                    message = value;
                    OnPropertyChanged("Message");
                }
            }
        }

        /// <summary>
        /// Not a data member, so it is not serialized.
        /// </summary>
        public int[] RecordIds { get; set; }

        public ProcessStatus ProcessStatus
        {
            get
            {
                return processStatus;
            }
            set
            {
                if (processStatus != value)
                {
                    processStatus = value;
                    processStatusName = value.ToString();
                    OnPropertyChanged("ProcessStatus");
                }
            }
        }

        public LibraryContentDeletionState()
        {
            this.Id = Interlocked.Increment(ref lastId);
            // processStatus already defaults to 0, which is Unstarted, so this assignment hits the
            // equality guard: no name is set and ProcessStatusName stays null until the status
            // first changes.
            this.ProcessStatus = ProcessStatus.Unstarted;
        }
    }
}
