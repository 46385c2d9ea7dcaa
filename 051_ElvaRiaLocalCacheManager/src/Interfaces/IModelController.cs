using ElvaRia.LocalCache.Manager.Models;

namespace ElvaRia.LocalCache.Manager.Interfaces
{
    /// <summary>
    /// By its contract GetModel creates the model on a miss, so callers need not call CreateModel
    /// first. What the parameter object holds is up to each implementation.
    /// </summary>
    interface IModelController
    {
        /// <summary>
        /// Create a model with given parameters.
        /// </summary>
        /// <param name="parameter">The parameters needed to create a model.</param>
        /// <returns>The created model.</returns>
        ModelBase CreateModel(object parameter);

        /// <summary>
        /// Returns the model with given parameters. If model does not exist, it will return a new model after creating it.
        /// </summary>
        /// <param name="parameter">The parameters needed to get the assic model.</param>
        /// <returns>The associated model.</returns>
        ModelBase GetModel(object parameter);

        /// <summary>
        /// Removes the model with given parameter.
        /// </summary>
        /// <param name="parameter">The parameters needed to get the assic model.</param>
        void RemoveModel(object parameter);
    }
}
