/*
 * Response body that carries the name of the machine.
 */
namespace ElvaRia.LocalCache.Web.Models
{
    public class EnvironmentResponse
    {
        public string MachineName { get; set; }
    }
}
