/*
 * Queries server status, either directly with a returned result or through BeginQuery with start,
 * abort and completion events. IsRunning reports whether a query is still in progress.
 */
namespace ElvaRia.Upload.Forms.ServerConnection
{
    using System;
    using ElvaRia.Upload.Forms.ServerConnection.Models;

    internal interface IServerStatusQuerier : IOperationController
    {
        ServerStatusQueryResult Query(ServerStatusQueryParameter para);

        event EventHandler<ServerStatusQueryEventArgs> ProcessStarted;
        event EventHandler<ServerStatusQueryEventArgs> ProcessAborted;
        event EventHandler<ServerStatusQueryEventArgs> ProcessCompleted;

        void BeginQuery(ServerStatusQueryParameter para);
        bool IsRunning();
    }
}
