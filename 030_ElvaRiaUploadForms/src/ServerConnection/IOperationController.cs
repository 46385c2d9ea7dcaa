namespace ElvaRia.Upload.Forms.ServerConnection
{
    /// <summary>
    /// A controller running background operations (the queriers) that the model sync monitor
    /// watches for start, completion and abort.
    /// </summary>
    internal interface IOperationController
    {
    }
}
