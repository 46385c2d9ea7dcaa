/*
 * Fills a ClkPackage from the in-memory ElvaRiaVideo tables for one record id. LoadRecordInfo is
 * the only public entry: it first copies the matching CV_Videos row, then attaches the category
 * chain, cover image and series, the one child list that fits Package_Type, then resources and
 * tags, and last the cached data. Each child loader filters rows by the record id, sorts them,
 * turns them into objects through CvdbReader, links each back to the package, builds a file path
 * under binaryDirPath and numbers them from 1. Category loading walks parent ids recursively,
 * sharing one dictionary per call so that a repeated id stops the walk.
 */
namespace ElvaRia.Data.Local
{
    using ElvaRia.Data.Local;
    using ElvaRiaPackageUtil;
    using System;
    using System.Collections.Generic;
    using System.Linq;

    internal static class ElvaRiaVideosExtension
    {
        #region Category Related Methods

        /// <summary>
        /// Starts each category walk with a fresh child-to-parent dictionary, so ids seen in one
        /// call never affect another call.
        /// </summary>
        private static T GetCategoryInfo<T>(ElvaRiaVideo dsLib,
            int id)
            where T : ICvCategory, new()
        {
            var childParentPair = new Dictionary<int, int>();

            var category = GetLinkedCategoryInfo<T>(dsLib, id, childParentPair);

            return category;
        }

        /// <summary>
        /// Walks up the chain recursively through child-to-parent ids. A parent already read in
        /// this chain (a cycle in the ids) ends the walk with a placeholder.
        /// </summary>
        private static T GetLinkedCategoryInfo<T>(ElvaRiaVideo dsLib,
            int categoryId, Dictionary<int, int> childParentPair)
            where T : ICvCategory, new()
        {
            var category = default(T);

            category = GetSingleCategoryInfo<T>(dsLib, categoryId, childParentPair);

            // Parent linking runs only when the read produced a category; a null result is
            // returned as it is.
            if (category != null && childParentPair != null)
            {
                var parentId = 0;
                // The dictionary is read after GetSingleCategoryInfo has passed it to
                // TransformCategoryInfo, and this file never writes to it; an id with no entry is
                // treated as having parent 0.
                if (childParentPair.ContainsKey(categoryId))
                    parentId = childParentPair[categoryId];
                ICvCategory parentCategory = default(T);
                // Recurse only for a real parent id that is not yet a key, because a key means
                // that category was already read in this chain. For example, if reading 5 and then
                // 3 stores the pairs 5→3 and 3→5, the walk does not go back to 5, and 3 gets a
                // placeholder parent with ID 5 instead of looping.
                if (parentId > 0 && !childParentPair.ContainsKey(parentId))
                {
                    parentCategory = GetLinkedCategoryInfo<T>(dsLib, parentId, childParentPair);
                }

                // A placeholder that carries only the parent id stands in when there is no parent
                // (id 0), when the id repeats, or when the recursive read returned null. So every
                // non-null category returned here has a non-null Parent, even a root.
                if (parentCategory == null)
                {
                    var parent = new T();
                    parent.ID = parentId;
                    parentCategory = parent;
                }
                category.Parent = parentCategory;
            }

            return category;
        }

        private static T GetSingleCategoryInfo<T>(ElvaRiaVideo dsLib,
            int categoryId, Dictionary<int, int> childParentPair)
            where T : ICvCategory, new()
        {
            // FirstOrDefault gives null when no row has the id, and that null row is still handed
            // to TransformCategoryInfo together with the shared dictionary.
            var foundRow = dsLib.CV_Categories.FirstOrDefault(c => c.ID == categoryId);
            return CvdbReader.TransformCategoryInfo<T>(foundRow, null, childParentPair);
        }

        #endregion

        #region Single Record Info Locale Load Related

        public static void LoadRecordInfo(this ElvaRiaVideo dsLib, string binaryDirPath, string localCacheDirPath,
            int id, ClkPackage clkPkg)
        {
            // Main info goes first because the CategoryID, CoverImageFileName, SeriesID and
            // Package_Type checks below read clkPkg after this load. If no CV_Videos row has the
            // id, nothing is copied and those checks use whatever values clkPkg already held.
            LoadRecordMainInfo(dsLib, binaryDirPath, id, clkPkg);

            // An id of zero or less means no category or series, and an empty cover name means no
            // cover; in those cases the matching properties are left untouched.
            if (clkPkg.CategoryID > 0)
                clkPkg.Category = GetCategoryInfo<CvCategory>(dsLib, clkPkg.CategoryID);
            if (!string.IsNullOrEmpty(clkPkg.CoverImageFileName))
                clkPkg.CoverImage = GetCoverImageFileInfo(binaryDirPath, clkPkg.CoverImageFileName);
            if (clkPkg.SeriesID > 0)
                clkPkg.Series = GetSeriesInfoById(dsLib, clkPkg.SeriesID);

            // Only one child list is loaded, chosen by package type; Web_Resource and any type not
            // listed here load none.
            switch (clkPkg.Package_Type)
            {
                case ClkPackage.ObjectType.AuidoCollection:
                    LoadAuidoCollectionInfo(dsLib, binaryDirPath, id, clkPkg);
                    break;
                case ClkPackage.ObjectType.ImageCollection:
                    LoadImageCollectionInfo(dsLib, binaryDirPath, id, clkPkg);
                    break;
                case ClkPackage.ObjectType.LearningObject:
                    LoadLearningObjectInfo(dsLib, binaryDirPath, id, clkPkg);
                    break;
                case ClkPackage.ObjectType.Podcast:
                    LoadPodcastEpisodeInfo(dsLib, id, clkPkg);
                    break;
                case ClkPackage.ObjectType.Video_SingleFile:
                    LoadVideoChapterInfo(dsLib, binaryDirPath, id, clkPkg);
                    break;
                case ClkPackage.ObjectType.Web_Resource:
                    break;
            }

            // Resources and tags load for every package type, after the type-specific list.
            LoadResourceInfo(dsLib, binaryDirPath, id, clkPkg);
            LoadTagInfo(dsLib, id, clkPkg);

            // Cached data is filled last, after all the lists above are in place, and only when
            // the package asks for it.
            if (clkPkg.ContentCacheRequired)
                LoadCachedDataInfo(binaryDirPath, localCacheDirPath, clkPkg);
        }

        private static void LoadRecordMainInfo(ElvaRiaVideo dsLib, string binaryDirPath,
            int id, ICvdbRecord record)
        {
            var targetRow = dsLib.CV_Videos.FirstOrDefault(r => r.ID == id);
            if (targetRow == null)
                return;

            CvdbReader.LoadCvDbRecordMainInfo(targetRow, record);
        }

        private static ClkPackage.AttachedFile GetCoverImageFileInfo(string binaryDirPath,
            string fileName)
        {
            var cover = new ClkPackage.AttachedFile();
            if (!string.IsNullOrEmpty(fileName))
            {
                try
                {
                    // binaryDirPath is joined by plain concatenation, so it must end with a
                    // separator. For example, C:\lib\ and a.jpg give C:\lib\CoverImages\a.jpg with
                    // Title a. If building the path throws, the exception is swallowed and the
                    // cover keeps only the fields already set.
                    cover.Path = string.Format("{0}{1}{2}",
                    binaryDirPath, @"CoverImages\", fileName);
                    cover.Title = System.IO.Path.GetFileNameWithoutExtension(fileName);
                }
                catch
                {
                }
            }
            return cover;
        }

        private static CvSeries GetSeriesInfoById(ElvaRiaVideo dsLib, int id)
        {
            // Returns null when no CV_Series row has the id, which leaves clkPkg.Series null.
            var targetRow = dsLib.CV_Series.FirstOrDefault(s => s.ID == id);
            if (targetRow != null)
                return CvdbReader.TransformSeriesInfo<CvSeries>(targetRow);
            return null;
        }

        private static void LoadAuidoCollectionInfo(ElvaRiaVideo dsLib,
            string binaryDirPath, int id, ClkPackage clkPkg)
        {
            // Sorting by ChapterNumber and then by ID gives a fixed order when chapter numbers
            // tie.
            var linkageRows = from audioRow in dsLib.CV_AudioChapters
                              where audioRow.AudioID == id
                              orderby audioRow.ChapterNumber ascending, audioRow.ID
                              select audioRow;
            // Clearing first means a reload replaces the list instead of appending to it.
            clkPkg.Audios.Clear();
            // Number counts only rows that transform to non-null, so it runs 1, 2, 3 with no gaps
            // even when a row is skipped. It does not depend on ChapterNumber.
            int audioNo = 1;
            foreach (var row in linkageRows)
            {
                var audio = CvdbReader.TransformAudioChapterInfo<ClkPackage.Audio>(row);
                if (audio != null)
                {
                    audio.Record = clkPkg;
                    // The file name is the item ID plus its Extension under binaryDirPath\Audio\;
                    // for example, ID 42 with .mp3 under C:\lib\ gives C:\lib\Audio\42.mp3.
                    audio.Path = string.Format(@"{0}{1}{2}{3}", binaryDirPath, @"Audio\",
                        audio.ID, audio.Extension);
                    audio.Number = audioNo++;
                    clkPkg.Audios.Add(audio);
                }
            }
        }

        private static void LoadImageCollectionInfo(ElvaRiaVideo dsLib,
            string binaryDirPath, int id, ClkPackage clkPkg)
        {
            // Images follow the audio pattern: rows are filtered by ImageID and ordered by
            // ImageNumber with ID breaking ties, then numbered from 1, with paths under Images\.
            var linkageRows = from imageRow in dsLib.CV_ImageFiles
                              where imageRow.ImageID == id
                              orderby imageRow.ImageNumber, imageRow.ID
                              select imageRow;
            clkPkg.Images.Clear();
            int imageNo = 1;
            foreach (var row in linkageRows)
            {
                var image = CvdbReader.TransformImageCollectionInfo<ClkPackage.Image>(row);
                if (image != null)
                {
                    image.Record = clkPkg;
                    image.Path = string.Format(@"{0}{1}{2}{3}", binaryDirPath, @"Images\",
                        image.ID, image.Extension);
                    image.Number = imageNo++;
                    clkPkg.Images.Add(image);
                }
            }
        }

        private static void LoadLearningObjectInfo(ElvaRiaVideo dsLib,
            string binaryDirPath, int id, ClkPackage clkPkg)
        {
            // Learning object rows are ordered by ID alone, and their paths go under
            // LearningObjects\.
            var linkageRows = from learningObjectRow in dsLib.CV_LearningObjectFiles
                              where learningObjectRow.LearningObjectID == id
                              orderby learningObjectRow.ID
                              select learningObjectRow;
            clkPkg.LearningObjects.Clear();
            int lernObjNo = 1;
            foreach (var row in linkageRows)
            {
                var lernObj = CvdbReader.TransformLearningObjectInfo<ClkPackage.LearningObject>(row);
                if (lernObj != null)
                {
                    lernObj.Record = clkPkg;
                    lernObj.Path = string.Format(@"{0}{1}{2}{3}", binaryDirPath, @"LearningObjects\",
                        lernObj.ID, lernObj.Extension);
                    lernObj.Number = lernObjNo++;
                    clkPkg.LearningObjects.Add(lernObj);
                }
            }
        }

        private static void LoadPodcastEpisodeInfo(ElvaRiaVideo dsLib,
            int id, ClkPackage clkPkg)
        {
            // Episodes are ordered by ID, numbered from 1 and get no file path.
            var linkageRows = from episodeRow in dsLib.CV_PodcastEpisodes
                              where episodeRow.VideoID == id
                              orderby episodeRow.ID
                              select episodeRow;
            int episodeNo = 1;
            foreach (var row in linkageRows)
            {
                var episode = CvdbReader.TransformPodcastEpisodeInfo<ClkPackage.PodcastEpisode>(row);
                if (episode != null)
                {
                    episode.Record = clkPkg;
                    episode.Number = episodeNo++;
                    clkPkg.PodcastEpisodes.Add(episode);
                }
            }
        }

        private static void LoadVideoChapterInfo(ElvaRiaVideo dsLib,
            string binaryDirPath, int id, ClkPackage clkPkg)
        {
            var linkageRows = from videoRow in dsLib.CV_VideoChapters
                              where videoRow.VideoID == id
                              orderby videoRow.ChapterNumber, videoRow.ID
                              select videoRow;
            clkPkg.Chapters.Clear();
            int chapterNo = 1;
            foreach (var row in linkageRows)
            {
                var chapter = CvdbReader.TransformVideoChapterInfo<ClkPackage.Chapter>(row);
                if (chapter != null)
                {
                    chapter.Record = clkPkg;
                    var path = string.Format(@"{0}{1}{2}{3}", binaryDirPath, @"Files\",
                    chapter.ID, chapter.Extension);
                    chapter.Path = path;
                    chapter.Number = chapterNo++;
                    // Subtitle info is requested only for chapters flagged as having one, after
                    // Path and Number are set, with the whole chapter passed in.
                    if (chapter.SubtitleAvailable)
                        chapter.SubtitleFile = CvdbReader.GetChapterSubtitleInfo(binaryDirPath, chapter);
                    clkPkg.Chapters.Add(chapter);
                }
            }
        }

        private static void LoadResourceInfo(ElvaRiaVideo dsLib,
            string binaryDirPath, int id, ClkPackage clkPkg)
        {
            // Resources are ordered by ResourceOrder with ID breaking ties, and their files sit
            // under Resources\.
            var linkageRows = from resourceRow in dsLib.CV_Resources
                              where resourceRow.VideoID == id
                              orderby resourceRow.ResourceOrder, resourceRow.ID
                              select resourceRow;
            clkPkg.Resources.Clear();
            int resourceNo = 1;
            foreach (var row in linkageRows)
            {
                var resource = CvdbReader.TransformResourceInfo<ClkPackage.Resource>(row);
                if (resource != null)
                {
                    resource.Record = clkPkg;
                    resource.Path = string.Format(@"{0}{1}{2}{3}", binaryDirPath, @"Resources\",
                        resource.ID, resource.Extension);
                    resource.Number = resourceNo++;
                    clkPkg.Resources.Add(resource);
                }
            }
        }

        private static void LoadTagInfo(ElvaRiaVideo dsLib,
            int id, ClkPackage clkPkg)
        {
            // The inner join through CV_TagMaps drops tags that have no map row for this id, and a
            // tag mapped twice to the id appears twice. Results are sorted by TagTitle.
            var targetTags = from tagRow in dsLib.CV_Tags
                             join mapRow in dsLib.CV_TagMaps on tagRow.ID equals mapRow.TagID
                             where mapRow.VideoID == id
                             orderby tagRow.TagTitle
                             select tagRow;
            clkPkg.Tags.Clear();
            foreach (var tagRow in targetTags)
            {
                var tag = CvdbReader.TransformTagInfo<CvTag>(tagRow);
                // Null transforms are skipped, and tags are not linked back to the package.
                if (tag != null)
                    clkPkg.Tags.Add(tag);
            }
        }

        private static void LoadCachedDataInfo(string binaryDirPath, string localCacheDirPath, ClkPackage clkPkg)
        {
            // The object initializer sets LocalCacheDataPath before FillCachedData runs, and the
            // using block disposes the reader afterwards, even if filling throws.
            using (var cacheReader = new ElvaRiaPackageUtil.CvCache.CvdbCacheReader(binaryDirPath)
            { LocalCacheDataPath = localCacheDirPath })
            {
                cacheReader.FillCachedData(clkPkg);
            }
        }

        #endregion
    }
}
