/*
 * Gates endpoints on whether first-run setup is still pending, reading
 * IApplicationState.RequiresSetup on each check. Once setup is done, only an authenticated user
 * meets the requirement; while setup is pending, the AllowAccess flag on SetupRequirement alone
 * decides.
 */
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Application;
using Microsoft.AspNetCore.Authorization;

namespace ElvaRia.LocalCache.Authorization
{
    public class RequiresSetupAuthorizationHandler : AuthorizationHandler<SetupRequirement>
    {
        private readonly IApplicationState _applicationState;

        public RequiresSetupAuthorizationHandler(IApplicationState applicationState)
        {
            _applicationState = applicationState;
        }

        protected override Task HandleRequirementAsync(AuthorizationHandlerContext context, SetupRequirement requirement)
        {
            if (!_applicationState.RequiresSetup)
            {
                // There is no Fail here, so an anonymous user leaves the requirement unmet and the
                // policy is denied unless another handler succeeds it.
                if (context.User.Identity.IsAuthenticated)
                {
                    context.Succeed(requirement);
                }

                return Task.CompletedTask;
            }

            if (requirement.AllowAccess)
            {
                context.Succeed(requirement);
            }
            else
            {
                // Fail() denies the policy even if another handler succeeds this requirement.
                context.Fail();
            }

            return Task.CompletedTask;
        }
    }

    public class SetupRequirement : IAuthorizationRequirement
    {
        public SetupRequirement(bool allowAccess)
        {
            AllowAccess = allowAccess;
        }

        public bool AllowAccess { get; set; }
    }
}
