/*
 * Exposes an error message text that can be read and written.
 */
namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    using System;

    internal interface IErrorMessageDisplayer
    {
        String Message { get; set; }
    }
}
