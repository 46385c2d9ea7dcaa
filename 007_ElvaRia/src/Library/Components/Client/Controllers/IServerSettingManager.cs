using System.Net;

namespace ElvaRia.Library.Components.Client.Controllers
{
    /// <summary>
    /// Finds the library server's command endpoint and tells whether an endpoint answers.
    /// </summary>
    public interface IServerSettingManager
    {
        bool IsConnectable(IPEndPoint endPoint);

        IPEndPoint GetServerEndPoint();
    }
}
