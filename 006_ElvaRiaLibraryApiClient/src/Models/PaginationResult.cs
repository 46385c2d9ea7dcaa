/*
 * Pairs one page of results of any type with its paging details and HTTP status.
 */
using System.Collections.Generic;
using System.Net;

namespace ElvaRia.Library.Api.Client.Models
{
    public class PaginationResult<T>
    {
        #region Properties

        public IEnumerable<T> Data { get; set; }

        public PaginationInfo Pagination { get; set; }

        public HttpStatusCode ResultStatus { get; set; }

        #endregion Properties
    }
}
