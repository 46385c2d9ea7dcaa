/*
 * Holds five values, each behind a property that stores the new value and calls OnPropertyChanged
 * with the property's own name only when the value differs from the stored one, so reassigning an
 * unchanged value raises no notification.
 */
using ElvaRia.Upload.Forms.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    internal class MainModel : ModelBase
    {
        private long lastStateId;
        private int currentChapterId;
        private string processMessage;
        private ProcessStatus processStatus;
        private CategoryModel rootCategoryModel;

        #region Properties

        /// <summary>
        /// The constructor starts this at -1 rather than the default 0, so a first assignment of 0
        /// still counts as a change and notifies.
        /// </summary>
        public long LastStateId
        {
            get { return lastStateId; }
            set
            {
                if (lastStateId != value)
                {
                    lastStateId = value;
                    OnPropertyChanged("LastStateId");
                }
            }
        }

        public int CurrentChapterId
        {
            get { return currentChapterId; }
            set
            {
                if (currentChapterId != value)
                {
                    currentChapterId = value;
                    OnPropertyChanged("CurrentChapterId");
                }
            }
        }

        public string ProcessMessage
        {
            get { return processMessage; }
            set
            {
                // String inequality compares contents, so assigning an equal string from a
                // different instance raises nothing, and null over null stays silent too.
                if (processMessage != value)
                {
                    processMessage = value;
                    OnPropertyChanged("ProcessMessage");
                }
            }
        }

        public ProcessStatus ProcessStatus
        {
            get { return processStatus; }
            set
            {
                if (processStatus != value)
                {
                    processStatus = value;
                    OnPropertyChanged("ProcessStatus");
                }
            }
        }

        public CategoryModel RootCategoryModel
        {
            get { return rootCategoryModel; }
            set
            {
                // Casting both sides to object forces a reference comparison, so an equal but
                // distinct CategoryModel instance replaces the field and notifies, while
                // reassigning the same instance does not.
                if ((object)rootCategoryModel != (object)value)
                {
                    rootCategoryModel = value;
                    OnPropertyChanged("RootCategoryModel");
                }
            }
        }

        #endregion

        public MainModel()
        {
            // Writes the field directly, bypassing the setter, so construction raises no
            // notification.
            lastStateId = -1;
        }
    }
}
