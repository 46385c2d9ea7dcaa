/*
 * Builds page view models for MVC controllers. Every GetViewModel overload ends in the virtual
 * GetViewModel<T>(title), which derived controllers override to fill extra fields. The overloads
 * that take an Action run that action after the override, so values set per call win. The
 * View(name) override hands views a model with an empty title.
 */
using System;
using ElvaRia.LocalCache.Web.Models;
using Microsoft.AspNetCore.Mvc;

namespace ElvaRia.LocalCache.Web.Controllers.Primitives;

public class BaseController<TViewModel> : Controller where TViewModel : BaseViewModel, new()
{
    public override ViewResult View(string viewName)
    {
        return base.View(viewName, GetViewModel(""));
    }

    protected virtual T GetViewModel<T>(string pageTitle) where T : TViewModel, new()
    {
        var model = new T();
        model.PageTitle = pageTitle;

        return model;
    }

    protected TViewModel GetViewModel(string pageTitle)
    {
        return GetViewModel<TViewModel>(pageTitle);
    }

    protected TViewModel GetViewModel(string pageTitle, Action<TViewModel> setFunc)
    {
        return GetViewModel<TViewModel>(pageTitle, setFunc);
    }

    protected T GetViewModel<T>(string pageTitle, Action<T> setFunc) where T : TViewModel, new()
    {
        var model = GetViewModel<T>(pageTitle);

        // A null setFunc throws here, after the model has already been built.
        setFunc.Invoke(model);

        return model;
    }
}
