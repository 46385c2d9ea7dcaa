/*
 * Exception that carries the numeric WMI result code and its text when a service change fails.
 */
using System;

namespace ElvaRia.Upload.Components.Controller.WindowsService
{
    public class WindowsServiceException : Exception
    {
        public int ErrorCode { get; set; }
        public string ErrorMessage { get; set; }
    }
}
