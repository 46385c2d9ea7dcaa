using ElvaRia.Library.Api.Client.Models.Heartbeat_Service;

namespace ElvaRia.Library.Api.Client.Interfaces
{
    public interface IHeartbeatApiClient
    {
        void SendHeartbeat(CustomerId crmid);

        void SendDiagnosticsData(DiagnosticsData diagnosticsdata);
    }
}
