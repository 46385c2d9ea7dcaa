/*
 * A category node; CvdbDataReader fills only the base fields and leaves Children and Records null.
 */
namespace ElvaRia.LocalCache.Manager.DataAccess.Models
{
    public class CategoryData : BaseData
    {
        public CategoryData[] Children { get; set; }
        public VideoData[] Records { get; set; }
    }
}
