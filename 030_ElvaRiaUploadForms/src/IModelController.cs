/*
 * Creates, looks up and removes models keyed by an object parameter.
 */
namespace ElvaRia.Upload.Forms
{
    internal interface IModelController
    {
        ModelBase CreateModel(object parameter);
        ModelBase GetModel(object parameter);
        void RemoveModel(object parameter);
    }
}
