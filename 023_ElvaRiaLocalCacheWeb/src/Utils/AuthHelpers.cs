/*
 * Signs a user in with the Cookies scheme registered in ServiceExtensions. The principal carries
 * only the username, as its Name claim.
 */
using System.Collections.Generic;
using System.Security.Claims;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Http;

namespace ElvaRia.LocalCache.Web.Utils
{
    public static class AuthHelpers
    {
        public static Task SignIn(HttpContext httpContext, string username)
        {
            ClaimsIdentity identity = new ClaimsIdentity(new List<Claim>
            {
                new Claim(ClaimTypes.Name, username)
            }, "login");

            return httpContext.SignInAsync("Cookies", new ClaimsPrincipal(identity));
        }
    }
}
