/*
 * Read-only lookups of categories, videos and their video or audio chapters by integer id,
 * returning one data model or an array of them.
 */
using ElvaRia.LocalCache.Manager.DataAccess.Models;

namespace ElvaRia.LocalCache.Manager.DataAccess
{
    public interface ICvdbDataReader
    {
        CategoryData GetCategory(int categoryId);
        CategoryData[] GetChildCategories(int categoryId);
        VideoData[] GetChildVideos(int categoryId);
        VideoData GetVideo(int recordId);
        ChapterData[] GetVideoChapters(int recordId);
        ChapterData[] GetAudioChapters(int recordId);
        ChapterData GetChapter(int chapterId);
    }
}
