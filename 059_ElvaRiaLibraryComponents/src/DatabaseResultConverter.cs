/*
 * Maps database result objects to the library model, one object or one array at a time. Each
 * single-item method copies scalar fields, and each array method loops over its input calling the
 * matching single-item method. Only the chapter mapping changes a value: the stored integer file
 * status is ANDed with a mask built once in the static constructor from every LibraryFileStatus
 * member, so bits no member names are dropped. Nested arrays such as child categories, records and
 * chapters are not converted.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElvaRia.Library.Components
{
    public static class DatabaseResultConverter
    {
        /// <summary>
        /// Bitwise OR of every defined LibraryFileStatus member, used to drop stored
        /// bits that no member defines.
        /// </summary>
        private static int allFileStatusVal;

        /// <summary>
        /// Runs once, before the first conversion, so allFileStatusVal is ready when
        /// ConvertToLibraryChapterData masks with it; an exception here would make every later use
        /// of the class fail with TypeInitializationException.
        /// </summary>
        static DatabaseResultConverter()
        {
            LibraryFileStatus allFileStatus = GetAllFileStatus();
            allFileStatusVal = (int)allFileStatus;
        }

        /// <summary>
        /// Convert DatabaseCategoryResult to LibraryCategoryData
        /// </summary>
        /// <param name="categoryResult"></param>
        /// <returns></returns>
        public static LibraryCategoryData ConvertToLibraryCategoryData(DatabaseCategoryResult categoryResult)
        {
            // Copies Id, ParentId and Title only; ChildCategories and ChildRecords are not
            // converted, so Children and Records stay null. A null argument throws
            // NullReferenceException.
            int id = categoryResult.Id;
            int parentId = categoryResult.ParentId;
            string title = categoryResult.Title;

            var result = new LibraryCategoryData
            {
                Id = id, 
                ParentId = parentId,
                Title = title
            };
            return result;
        }

        /// <summary>
        /// Convert DatabaseCategoryResult array to LibraryCategoryData array
        /// </summary>
        /// <param name="categoryResults"></param>
        /// <returns></returns>
        public static LibraryCategoryData[] ConvertToLibraryCategoryDataArray(DatabaseCategoryResult[] categoryResults)
        {
            // Returns an empty array, never null, when the input is null or empty; a null element
            // inside the array still throws in ConvertToLibraryCategoryData. Output order matches
            // input order.
            List<LibraryCategoryData> result = new List<LibraryCategoryData>();

            if (categoryResults != null && categoryResults.Length > 0)
            {
                foreach (var categoryResult in categoryResults)
                {
                    var item = ConvertToLibraryCategoryData(categoryResult);
                    result.Add(item);
                }
            }

            return result.ToArray();
        }

        /// <summary>
        /// Convert DatabaseRecordResult to LibraryRecordData
        /// </summary>
        /// <param name="recordResult"></param>
        /// <returns></returns>
        public static LibraryRecordData ConvertToLibraryRecordData(DatabaseRecordResult recordResult)
        {
            // Chapters is not carried over, so the result's Chapters stays null.
            int id = recordResult.Id;
            int parentId = recordResult.ParentId;
            string title = recordResult.Title;
            int objectType = recordResult.ObjectType;
            string trackingCode = recordResult.TrackingCode;

            var result = new LibraryRecordData
            {
                Id = id,
                ObjectType = objectType,
                ParentId = parentId,
                Title = title,
                TrackingCode = trackingCode
            };
            return result;
        }

        /// <summary>
        /// Convert DatabaseRecordResult array to LibraryRecordData array
        /// </summary>
        /// <param name="recordResults"></param>
        /// <returns></returns>
        public static LibraryRecordData[] ConvertToLibraryRecordDataArray(
            DatabaseRecordResult[] recordResults)
        {
            // Same contract as the category array method: null or empty input gives an empty
            // array, and order is kept.
            List<LibraryRecordData> result = new List<LibraryRecordData>();

            if (recordResults != null && recordResults.Length > 0)
            {
                foreach (var recordResult in recordResults)
                {
                    var item = ConvertToLibraryRecordData(recordResult);
                    result.Add(item);
                }
            }

            return result.ToArray();
        }


        /// <summary>
        /// Convert DatabaseChapterResult to LibraryChapterData
        /// </summary>
        /// <param name="chapterResult"></param>
        /// <returns></returns>
        public static LibraryChapterData ConvertToLibraryChapterData(DatabaseChapterResult chapterResult)
        {
            // ApproximateSize has no database counterpart here and stays 0.
            string checksum = chapterResult.Checksum;
            string fileExt = chapterResult.FileExtension;
            // Read as a signed int; a negative stored value keeps its low 28 bits after masking,
            // so -1 becomes 0x0FFFFFFF, every defined flag set.
            int fileStatus = chapterResult.FileStatus;
            int id = chapterResult.Id;
            int parentId = chapterResult.ParentId;
            string title = chapterResult.Title;

            // Undefined status bits are masked off: a stored 0x10000005 becomes 0x05,
            // BinaryDeleteRequired | BinaryExists.
            var result = new LibraryChapterData
            {
                Checksum = checksum,
                FileExtension = fileExt,
                FileStatus = (LibraryFileStatus)(fileStatus & allFileStatusVal),
                Id = id,
                ParentId = parentId,
                Title = title
            };
            return result;
        }

        /// <summary>
        /// Convert DatabaseChapterResult array to LibraryChapterData array
        /// </summary>
        /// <param name="chapterResults"></param>
        /// <returns></returns>
        public static LibraryChapterData[] ConvertToLibraryChapterDataArray(
            DatabaseChapterResult[] chapterResults)
        {
            List<LibraryChapterData> result = new List<LibraryChapterData>();

            if (chapterResults != null && chapterResults.Length > 0)
            {
                foreach (var chapterResult in chapterResults)
                {
                    var item = ConvertToLibraryChapterData(chapterResult);
                    result.Add(item);
                }
            }

            return result.ToArray();
        }

        /// <summary>
        /// Enum.GetValues returns every member, aliases included, and ORing a duplicate value
        /// changes nothing. The members cover each bit from 0x01 to 0x8000000, so the result is
        /// 0x0FFFFFFF, and a stored 0x30000004 masks to 0x04, BinaryExists.
        /// </summary>
        private static LibraryFileStatus GetAllFileStatus()
        {
            LibraryFileStatus result = LibraryFileStatus.Unknown;

            var allFileStatus = Enum.GetValues(typeof (LibraryFileStatus))
                .Cast<LibraryFileStatus>()
                .ToList();

            foreach (var fileStatus in allFileStatus)
            {
                result |= fileStatus;
            }

            return result;
        }

    }
}
