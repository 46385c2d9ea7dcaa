/*
 * Publisher settings: whether the server is local, and the binary, database and local cache paths.
 * It also handles network share creation requests, which raise an event, and signals configuration
 * changes.
 */
namespace ElvaRia.Upload.Forms.ServerConnection
{
    using System;
    using ElvaRia.Upload.Forms.ServerConnection.Models;

    public interface IPublisherSettingManager
    {
        event EventHandler<PublisherSettingEventArgs> NetworkShareCreationRequested;
        event EventHandler PublisherConfigurationChanged;

        bool RequestCreateNetworkShare(
              string localDirPath, string sharedDirPath);

        void SignalPublisherConfigurationChanged();

        bool IsLocalServer();
        string GetBinaryDirPath();
        string GetDatabaseFilePath();
        string GetLocalCacheDirPath();
    }
}
