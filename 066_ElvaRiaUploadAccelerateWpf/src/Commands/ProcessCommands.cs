/*
 * Creates two routed UI commands once, in the static constructor, and hands out the same instances
 * through read-only properties, so every command binding and command source refers to one shared
 * object per command.
 */
namespace ElvaRia.Upload.Accelerate.Wpf.Commands {
    using System.Windows.Input;

    internal static class ProcessCommands {
        #region Static Fields

        /// <summary>
        /// The synchronize records.
        /// </summary>
        private static RoutedUICommand synchronizeRecords;
        private static RoutedUICommand syncAndCancelRecords;

        #endregion

        #region Constructors and Destructors

        /// <summary>
        /// Initializes static members of the <see cref="ProcessCommands"/> class.
        /// </summary>
        static ProcessCommands() {
            synchronizeRecords = new RoutedUICommand("Synchronise", "SynchronizeRecords", typeof(ProcessCommands));
            // Both commands carry the display text "Synchronise" and differ only in their name, so
            // a UI that shows just the text cannot tell them apart.
            syncAndCancelRecords = new RoutedUICommand("Synchronise", "SynchronizeAndCancelRecords", typeof(ProcessCommands));
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Gets the synchronize records.
        /// </summary>
        public static RoutedUICommand SynchronizeRecords {
            get {
                return synchronizeRecords;
            }
        }

        public static RoutedUICommand SynchronizeAndCancelRecords
        {
            get
            {
                return syncAndCancelRecords;
            }
        }
        #endregion
    }
}
