/*
 * Persistable method identity: assembly-qualified type, method name and ordered parameter type
 * names.
 */
using System.Collections.Generic;

namespace ElvaRia.LocalCache.JobProcessing
{
         class JobMethodData
    {
        public string TypeName { get; set; }
        public string MethodName { get; set; }
        public IEnumerable<string> ParameterTypes { get; set; }
    }
}
