/*
 * Creates, fetches or removes a view model chosen by an untyped parameter whose shape each
 * controller defines.
 */
using ElvaRia.LocalCache.Manager.ViewModels;

namespace ElvaRia.LocalCache.Manager.Interfaces
{
    public interface IViewModelController
    {
        ViewModelBase CreateViewModel(object parameter);

        ViewModelBase GetViewModel(object parameter);

        void RemoveViewModel(object parameter);
    }
}
