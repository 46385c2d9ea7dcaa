/*
 * Pairs a single result of any type with its HTTP status.
 */
using System.Net;

namespace ElvaRia.Library.Api.Client.Models
{
  public class MasterObject<T>
  {
    public T Data { get; set; }

    public HttpStatusCode ResultStatus { get; set; }
  }
}
