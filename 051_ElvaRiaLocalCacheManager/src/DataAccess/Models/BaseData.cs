/*
 * Holds the id, parent id and title shared by every library data object.
 */
using System.Xml.Serialization;

namespace ElvaRia.LocalCache.Manager.DataAccess.Models
{
    public class BaseData
    {
        public int ParentId { get; set; }
        public int Id { get; set; }
        public string Title { get; set; }
    }
}
