/*
 * Data contract for a category row, named category on the wire, that nests child categories
 * recursively alongside child records; each member maps to a lowercase camel-case key.
 */
using System.Runtime.Serialization;

namespace ElvaRia.Library.Components
{
    [DataContract(Name = "category")]
    public class DatabaseCategoryResult
    {
        [DataMember(Name = "parentId")]
        public int ParentId { get; set; }

        [DataMember(Name = "id")]
        public int Id { get; set; }

        [DataMember(Name = "title")]
        public string Title { get; set; }

        [DataMember(Name = "categories")]
        public DatabaseCategoryResult[] ChildCategories { get; set; }

        [DataMember(Name = "records")]
        public DatabaseRecordResult[] ChildRecords { get; set; }
    }
}
