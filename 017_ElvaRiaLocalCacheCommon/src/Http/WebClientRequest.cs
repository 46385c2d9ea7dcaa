/*
 * One HTTP request: a resource and a method, with headers and a body kept internal to this
 * assembly.
 */
using System.Collections.Generic;
using System.Net.Http;

namespace ElvaRia.LocalCache.Common.Http
{
    public class WebClientRequest
    {
        public string Resource { get; set; }
        public HttpMethod Method { get; set; }
        internal Dictionary<string, string> Headers = new Dictionary<string, string>();
        internal object Body;

        /// <summary>
        /// A repeated key overwrites the earlier value. Keys are compared case-sensitively, so keys
        /// differing only in case give two entries.
        /// </summary>
        public void AddHeader(string key, string value)
        {
            if (Headers.ContainsKey(key))
            {
                Headers[key] = value;
            }
            else
            {
                Headers.Add(key, value);
            }
        }

        /// <summary>
        /// Set Method before calling this; any method other than POST or PUT, including no method,
        /// throws.
        /// </summary>
        public void AddBody(object body)
        {
            if (Method != HttpMethod.Post && Method != HttpMethod.Put)
            {
                throw new System.Exception("Cannot add body to " + Method);
            }
            
            Body = body;
        }
    }
}
