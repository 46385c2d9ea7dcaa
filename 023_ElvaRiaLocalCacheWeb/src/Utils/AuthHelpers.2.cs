/*
 * Signs a user in with the cookie scheme, using a principal whose only claim is the user name.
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
            var claims = new List<Claim>
            {
                new Claim(ClaimTypes.Name, username)
            };
            // A non-empty authentication type is what makes this identity count as authenticated.
            var claimsIdentity = new ClaimsIdentity(claims, "login");

            var principal = new ClaimsPrincipal(claimsIdentity);
            // "Cookies" is the scheme registered in ServiceExtensions.
            return httpContext.SignInAsync("Cookies", principal);
        }
    }
}
