/*
 * Gets and sets a server's name, its address, and whether remote administration is allowed.
 */
namespace ElvaRia.Upload.Forms.ServerConnection
{
    using System;

    public interface IServerSettingManager
    {
        void SetAllowRemoteAdmin(Boolean allow);
        Boolean GetAllowRemoteAdmin();

        void SetServerName(String serverName);
        String GetServerName();

        void SetServerAddress(String serverAddress);
        String GetServerAddress();
    }
}
