/*
 * Event data for product validation, carrying the customer, the per-product results and any
 * exception raised.
 */
namespace ElvaRia.License.Validator
{
    using System;
    using System.Collections.Generic;

    public class ProductValidationEventArgs : EventArgs
    {
        public Exception Exception { get; set; }

        public CustomInfo CustomerInfo { get; set; }

        public IEnumerable<ProductValidationResult> Results { get; set; }
    }
}
