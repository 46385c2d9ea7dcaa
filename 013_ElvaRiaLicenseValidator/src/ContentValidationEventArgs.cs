/*
 * Event data that carries an exception and a sequence of content validation results to handlers.
 */
using System;
using System.Collections.Generic;

namespace ElvaRia.License.Validator
{
    public class ContentValidationEventArgs : EventArgs
    {
        public Exception Exception { get; set; }
        public IEnumerable<ContentValidationResult> Results { get; set; }
    }
}
