/*
 * Minimal IDisplayer whose Message is an auto-property that only keeps the last assigned value.
 */
namespace ElvaRia.Upload.Components {
    /// <summary>
    /// Empty object
    /// </summary>
    class EmptyIDisplayer : IDisplayer {

        #region IDisplayer Members

        string IDisplayer.Message {
            get; set;
        }

        #endregion
    }
}
