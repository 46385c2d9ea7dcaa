/*
 * Authorization filter that redirects requests to /setup while the application state says setup is
 * required, and lets them through otherwise.
 */
using System;
using ElvaRia.LocalCache.Common.Application;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Filters;

namespace ElvaRia.LocalCache.Web
{
    public class SetupRequiredAttribute : Attribute, IAuthorizationFilter
    {
        private readonly IApplicationState _applicationState;

        public SetupRequiredAttribute(IApplicationState applicationState)
        {
            _applicationState = applicationState;
        }
        
        
        public void OnAuthorization(AuthorizationFilterContext context)
        {
            if (_applicationState.RequiresSetup)
            {
                // Setting Result short-circuits the pipeline, so the action never runs.
                context.Result = new RedirectResult("/setup");
            }
        }
    }
}
