/*
 * Holds a username and password as two settable strings; nothing here validates them.
 */
namespace ElvaRia.LocalCache.Web.Models.Requests.Setup
{
    public class SetUserRequest
    {
        public string Username { get; set; }
        public string Password { get; set; }
    }
}
