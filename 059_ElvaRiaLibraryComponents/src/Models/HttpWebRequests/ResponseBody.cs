/*
 * Data contract for an HTTP response body with message and error strings.
 */
using System.Runtime.Serialization;

namespace ElvaRia.Library.Components.Models.HttpWebRequests
{
    [DataContract()]
    public class ResponseBody
    {
        [DataMember(Name = "message")]
        public string Message { get; set;}

        [DataMember(Name = "error")]
         public string Error { get; set;}
    }
}
