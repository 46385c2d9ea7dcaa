/*
 * Audience adds nothing to media objects; PaginatedAudience pairs a list of them with paging info.
 */
using System.Collections.Generic;

namespace ElvaRia.Library.Api.Client.Models
{
  public class Audience : BaseMediaObject
    {
    }

  public class PaginatedAudience
  {
    public List<Audience> Data { get; set; }

    public PaginationInfo Pagination { get; set; }
  }
}
