/*
 * Tag adds nothing to media objects; PaginatedTag pairs a list of them with paging info.
 */
using System.Collections.Generic;

namespace ElvaRia.Library.Api.Client.Models
{
  public class Tag : BaseMediaObject
    {
    }

  public class PaginatedTag
  {
    public List<Tag> Data { get; set; }

    public PaginationInfo Pagination { get; set; }
  }
}
