/*
 * HTTP endpoints under /auth that hand sign-in results to IAuthProvider. Each action first checks
 * its body for the values it needs and answers 400 with a message when one is blank or the body is
 * null. It then forwards the values to the provider and returns an OkResponse on success. The two
 * callbacks turn the provider's NoLoginException into an invalid-code error, while the token
 * action turns any exception into a 500.
 */
using System;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Auth;
using ElvaRia.LocalCache.Common.Models.Api.Responses;
using ElvaRia.LocalCache.Common.Utils;
using ElvaRia.LocalCache.Middleware;
using ElvaRia.LocalCache.Models.Requests;
using Microsoft.AspNetCore.Cors;
using Microsoft.AspNetCore.Mvc;

namespace ElvaRia.LocalCache.Controllers
{
    [Route("auth")]
    public class AuthController : Controller
    {
        private readonly IAuthProvider _authProvider;

        public AuthController(IAuthProvider authProvider)
        {
            _authProvider = authProvider;
        }

        [EnableCors("Auth")]
        [Route("callback")]
        [HttpPost]
        public async Task<IActionResult> PostAuthCallback([FromBody] AuthCallbackRequest request)
        {
            // The request?.Code check catches a missing or unreadable body as well as a null,
            // empty or whitespace-only code.
            if (string.IsNullOrWhiteSpace(request?.Code))
            {
                return BadRequest(new ErrorCodeResponse(ErrorCode.AuthMissingCode, "Auth code is required"));
            }

            try
            {
                await _authProvider.CompleteAuthorization(request.Code).ConfigureAwait(false);

                return Ok(new OkResponse());
            }
            catch (NoLoginException)
            {
                return BadRequest(new ErrorCodeResponse(ErrorCode.AuthInvalidCode, "Auth code supplied is invalid"));
            }
        }

        [EnableCors("Auth")]
        [Route("online-callback")]
        [HttpPost]
        public async Task<IActionResult> PostOnlineAuthCallback([FromBody] AuthCallbackRequest request)
        {
            if (string.IsNullOrWhiteSpace(request?.Code))
            {
                return BadRequest(new ErrorCodeResponse(ErrorCode.AuthMissingCode, "Code is required"));
            }

            try
            {
                // The code is Base64 text that decodes to two parts joined by '|'. Both parts are
                // trimmed and passed in reverse order, so the second part becomes the first
                // argument of CompleteRefreshAuthorization.
                var plainCode = Helpers.Base64Decode(request.Code);
                var split = plainCode.Split('|');
                await _authProvider.CompleteRefreshAuthorization(split[1].Trim(), split[0].Trim()).ConfigureAwait(false);

                return Ok(new OkResponse());
            }
            catch (NoLoginException)
            {
                return BadRequest(new ErrorCodeResponse(ErrorCode.AuthInvalidCode, "Auth code supplied is invalid"));
            }
        }

        [Route("tokens")]
        [HttpPost]
        public async Task<IActionResult> Postback([FromBody] SetTokensRequest request)
        {
            if (string.IsNullOrWhiteSpace(request?.access_token))
            {
                return BadRequest(new ErrorResponse("Missing acccess token"));
            }

            if (string.IsNullOrWhiteSpace(request.refresh_token))
            {
                return BadRequest(new ErrorResponse("Missing refresh token"));
            }

            try
            {
                await _authProvider.SetTokens(request.access_token, request.refresh_token).ConfigureAwait(false);

                return Ok(new OkResponse());
            }
            catch (Exception)
            {
                return StatusCode(500, new ErrorResponse("Failed to set tokens"));
            }
        }

        /// <summary>
        /// There is no HTTP method attribute, so any verb is accepted, and the answer has an empty
        /// body.
        /// </summary>
        [Route("blank")]
        public IActionResult Blank()
        {
            return new EmptyResult();
        }
    }
}
