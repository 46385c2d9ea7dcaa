/*
 * Pairs an error message with its exception, both readable and settable.
 */
using System;

namespace ElvaRia.Upload.Components {
    public interface IErrorInfo {
        string Message {
            get;
            set;
        }
        Exception Exception {
            get;
            set;
        }
    }
}
