/*
 * Wraps a single integer CrmId for the heartbeat service.
 */
namespace ElvaRia.Library.Api.Client.Models.Heartbeat_Service
{
  public class CustomerId
  {
    public int CrmId { get; set; }
  }
}
