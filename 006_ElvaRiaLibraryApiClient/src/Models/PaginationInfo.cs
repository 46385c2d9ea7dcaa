/*
 * Paging details set by whoever fills them; nothing here checks them or derives TotalPages from
 * TotalItems and PageSize.
 */
using System;

namespace ElvaRia.Library.Api.Client.Models
{
    public sealed class PaginationInfo
    {
        #region Constructors

        public PaginationInfo()
        {
        }

        #endregion Constructors

        #region Public Properties

        public Int32 Page { get; set; }
        public Int64 TotalItems { get; set; }
        public Int32 PageSize { get; set; }
        public Int32 TotalPages { get; set; }
        #endregion Public Properties
    }
}
