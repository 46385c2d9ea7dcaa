/*
 * Holds an error message text as a bindable model. Setting Message stores the new text and raises
 * a change notification through ModelBase's OnPropertyChanged, but only when the text differs from
 * the current one.
 */
namespace ElvaRia.LocalCache.Manager.Models
{
    #region Import


    #endregion Import

    #region Definition

    /// <summary>
    /// Error message.
    /// </summary>
    internal class ErrorMessage : ModelBase
    {
        #region Fields

        private string _message;

        #endregion Fields

        #region Properties

        /// <summary>
        /// Error message text.
        /// </summary>
        public string Message
        {
            get { return _message; }
            set
            {
                if (_message != value)
                {
                    _message = value;
                    // The name string must match the property name exactly, or bindings on Message
                    // will not pick up the change.
                    OnPropertyChanged("Message");
                }
            }
        }

        #endregion Properties
    }

    #endregion Definition
}
