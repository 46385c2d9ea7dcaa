/*
 * Creates, looks up and removes view models keyed by an object parameter.
 */
namespace ElvaRia.Upload.Forms
{
    internal interface IViewModelController
    {
        ViewModelBase CreateViewModel(object parameter);
        ViewModelBase GetViewModel(object parameter);
        void RemoveViewModel(object parameter);
    }
}
