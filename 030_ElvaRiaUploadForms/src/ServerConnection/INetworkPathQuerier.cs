/*
 * Queries a network path, either directly with a returned result or through BeginQuery with start,
 * completion and abort events. IsRunning reports whether a query is still in progress.
 */
namespace ElvaRia.Upload.Forms.ServerConnection
{
    using System;
    using ElvaRia.Upload.Forms.ServerConnection.Models;

    internal interface INetworkPathQuerier : IOperationController
    {
        NetworkPathQueryResult Query(NetworkPathQueryParameter para);

        event EventHandler<NetworkPathQueryEventArgs> ProcessStarted;
        event EventHandler<NetworkPathQueryEventArgs> ProcessCompleted;
        event EventHandler<NetworkPathQueryEventArgs> ProcessAborted;

        void BeginQuery(NetworkPathQueryParameter para);
        bool IsRunning();
    }
}
