/*
 * Response body that carries only a machine name string.
 */
namespace ElvaRia.LocalCache.Web.Models
{
    public class EnvironmentResponse
    {
        public string MachineName { get; set; }
    }
}
