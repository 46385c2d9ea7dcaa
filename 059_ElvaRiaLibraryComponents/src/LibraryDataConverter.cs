/*
 * Maps library model objects back to database result objects, the reverse of
 * DatabaseResultConverter. Each single-item method copies scalar fields, and each array method
 * loops over its input calling the single-item method. Nested arrays are not converted, and the
 * chapter file status passes through as its raw integer with no masking.
 */
using System.Collections.Generic;
using System.Linq;

namespace ElvaRia.Library.Components
{
    public static class LibraryDataConverter
    {
        public static DatabaseCategoryResult ConvertToDatabaseCategoryResult(
            LibraryCategoryData category)
        {

            // Copies Id, ParentId and Title only; Children and Records are dropped, so
            // ChildCategories and ChildRecords stay null. A null category throws
            // NullReferenceException.
            int id = category.Id;
            int parentId = category.ParentId;
            string title = category.Title;

            var result = new DatabaseCategoryResult
            {
                Id = id,
                ParentId = parentId,
                Title = title,
            };

            return result;
        }

        public static DatabaseCategoryResult[] ConvertToDatabaseCategoryResultArray(
            LibraryCategoryData[] categories)
        {
            // A null or empty input yields an empty array, never null; a null element throws in
            // the single-item method.
            List<DatabaseCategoryResult> result = new List<DatabaseCategoryResult>();

            if (categories != null && categories.Length > 0)
            {
                foreach (var category in categories)
                {
                    var item = ConvertToDatabaseCategoryResult(category);
                    result.Add(item);
                }
            }

            return result.ToArray();
        }

        public static DatabaseRecordResult ConvertToDatabaseRecordResult(
            LibraryRecordData record)
        {

            // Chapters is not mapped, so the result's Chapters stays null.
            int id = record.Id;
            int parentId = record.ParentId;
            string title = record.Title;
            int objectType = record.ObjectType;
            string trackingCode = record.TrackingCode;

            var result = new DatabaseRecordResult
            {
                Id = id,
                ObjectType =objectType,
                ParentId = parentId,
                Title = title,
                TrackingCode = trackingCode
            };

            return result;
        }

        public static DatabaseRecordResult[] ConvertToDatabaseResultResultArray(
            LibraryRecordData[] records)
        {
            // Same contract as the category array: an empty array for null or empty input, with
            // order preserved.
            List<DatabaseRecordResult> result = new List<DatabaseRecordResult>();

            if (records != null && records.Length > 0)
            {
                foreach (var record in records)
                {
                    var item = ConvertToDatabaseRecordResult(record);
                    result.Add(item);
                }
            }

            return result.ToArray();
        }

        public static DatabaseChapterResult ConvertToDatabaseChapterResult(
            LibraryChapterData chapter)
        {
            string checksum = chapter.Checksum;
            string fileExt = chapter.FileExtension;
            // The enum's integer value is copied as is; bits outside the defined members survive
            // here, while DatabaseResultConverter strips them when reading back.
            int fileStatus = (int)chapter.FileStatus;
            int id = chapter.Id;
            int parentId = chapter.ParentId;
            // ApproximateSize has no field in DatabaseChapterResult and is lost.
            string title = chapter.Title;

            var result = new DatabaseChapterResult
            {
                Checksum = checksum,
                FileExtension = fileExt,
                FileStatus = fileStatus,
                Id = id,
                ParentId = parentId,
                Title = title
            };

            return result;
        }

        public static DatabaseChapterResult[] ConvertToDatabaseChapterResultArray(
             LibraryChapterData[] chapters)
        {
            List<DatabaseChapterResult> result = new List<DatabaseChapterResult>();

            if (chapters != null && chapters.Length > 0)
            {
                foreach (var chapter in chapters)
                {
                    var item = ConvertToDatabaseChapterResult(chapter);
                    result.Add(item);
                }
            }

            return result.ToArray();
        }
    }
}
