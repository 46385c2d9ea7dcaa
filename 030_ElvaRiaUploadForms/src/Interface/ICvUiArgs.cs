/*
 * Pairs an asynchronous operation's result with an arbitrary tag object.
 */
namespace ElvaRia.Upload.Forms.Interface
{
    using System;

    internal interface ICvUiArgs
    {
        IAsyncResult AsyncResult { get; set; }
        object Tag { get; set; }
    }
}
