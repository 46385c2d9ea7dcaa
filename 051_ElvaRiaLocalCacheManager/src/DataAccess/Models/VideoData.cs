/*
 * A video record; ParentId is its category, TrackingCode is null without a home URL, and
 * CvdbDataReader leaves Chapters unset.
 */
namespace ElvaRia.LocalCache.Manager.DataAccess.Models
{
    public class VideoData : BaseData
    {
        public int ObjectType { get; set; }
        public string TrackingCode { get; set; }

        public ChapterData[] Chapters { get; set; }
    }
}
