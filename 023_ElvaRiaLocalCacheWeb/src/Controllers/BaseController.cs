using ElvaRia.LocalCache.Web.Models;
using Microsoft.AspNetCore.Mvc;
using System;

namespace ElvaRia.LocalCache.Web.Controllers
{
    /// <inheritdoc />
    /// <summary>
    /// Provides methods for instantiating the view model.
    /// </summary>
    public class BaseController<TViewModel> : Controller
        where TViewModel : BaseViewModel, new()
    {
        /// <inheritdoc />
        /// <summary>
        /// Injects the view model into the provided view before rendering.
        /// </summary>
        public override ViewResult View(string viewName)
        {
            // Always renders with a fresh view model whose title is empty, so views shown through
            // this overload never get a caller-set title or values.
            return View(viewName, GetViewModel(""));
        }

        /// <summary>
        /// Gets the view model.
        /// </summary>
        protected virtual T GetViewModel<T>(string pageTitle) where T : TViewModel, new()
        {
            var viewModel = new T();

            viewModel.PageTitle = pageTitle;

            return viewModel;
        }

        /// <summary>
        /// Gets the view model.
        /// </summary>
        protected TViewModel GetViewModel(string pageTitle)
        {
            return GetViewModel<TViewModel>(pageTitle);
        }

        /// <summary>
        /// Gets the view model.
        /// </summary>
        protected TViewModel GetViewModel(string pageTitle, Action<TViewModel> setFunc)
        {
            return GetViewModel<TViewModel>(pageTitle, setFunc);
        }

        protected T GetViewModel<T>(string pageTitle, Action<T> setFunc)
            where T : TViewModel, new()
        {
            var viewModel = GetViewModel<T>(pageTitle);
            // Runs after PageTitle is assigned, so the callback can read or overwrite the title. A
            // null callback throws here.
            setFunc(viewModel);
            return viewModel;
        }
    }
}
