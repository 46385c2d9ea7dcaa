using ElvaRia.LocalCache.Manager.Models;

namespace ElvaRia.LocalCache.Manager.Interfaces
{
    /// <summary>
    /// Decides, per library model, how its tree node is shown. IsCheckable is three-state: true and
    /// false set the checkbox, and null leaves it undetermined. A caller binding it should
    /// therefore accept a nullable value, not a plain bool.
    /// </summary>
    interface ILibraryTreeNodeDisplayController
    {
        /// <summary>
        /// Returns true if the node is checkable, false if the node is NOT checkable, and null if the node has an undetremined checkbox state.
        /// </summary>
        /// <param name="model">The model for library objects that are binded to library tree nodes.</param>
        /// <returns>True if the node is checkable, false if the node is NOT checkable, and null if the node has an undetremined checkbox state.</returns>
        bool? IsCheckable(LibraryBaseData model);

        /// <summary>
        /// Returns how the library tree nodes are enabled.
        /// </summary>
        /// <param name="model">The model for library objects that are binded to library tree nodes.</param>
        /// <returns>True if the library tree nodes shall be enabled.</returns>
        bool IsEnabled(LibraryBaseData model);

        /// <summary>
        /// Returns how the library tree nodes shall be displayed.
        /// </summary>
        /// <param name="model">The model for library objects that are binded to library tree nodes.</param>
        /// <returns>True if the library tree nodes shall be visible.</returns>
        bool IsVisible(LibraryBaseData model);

        /// <summary>
        /// Returns how the details of library tree nodes shall be displayed.
        /// </summary>
        /// <param name="model">The model for library objects that are binded to library tree nodes.</param>
        /// <returns>True if the library tree nodes' details shall be visible.</returns>
        bool AreDetailsVisible(LibraryBaseData model);
    }
}
