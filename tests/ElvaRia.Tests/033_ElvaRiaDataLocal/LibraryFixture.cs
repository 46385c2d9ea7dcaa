using System;
using System.Reflection;
using ElvaRiaPackageUtil;

namespace ElvaRia.Tests.DataLocal
{
    /// <summary>
    /// Fills a data source's own ElvaRiaVideo cache in memory, as the Jet loads would (rows accepted),
    /// and reaches the private cache step that follows a Jet write (Jet does not run here).
    /// </summary>
    internal static class LibraryFixture
    {
        public static void Category(ElvaRiaVideo ds, int id, int parentId, string title, int permission)
        {
            var row = ds.CV_Categories.NewCV_CategoriesRow();
            row.ID = id;
            row.ParentID = parentId;
            row.CategoryTitle = title;
            row.PermissionValue = permission;
            ds.CV_Categories.AddCV_CategoriesRow(row);
        }

        /// <summary>
        /// LocationRef stays 0: no record made here passes the content-licence rule.
        /// </summary>
        public static ElvaRiaVideo.CV_VideosRow Record(ElvaRiaVideo ds, int id, int categoryId, int objectType, string title, int homeStatus)
        {
            var row = ds.CV_Videos.NewCV_VideosRow();
            row.ID = id;
            row.CategoryID = categoryId;
            row.ObjectTypeID = objectType;
            row.VideoTitle = title;
            row.HomeStatus = homeStatus;
            ds.CV_Videos.AddCV_VideosRow(row);
            return row;
        }

        public static ElvaRiaVideo.CV_VideoChaptersRow Chapter(ElvaRiaVideo ds, int id, int videoId, int number, int subtitle, string checksum)
        {
            var row = ds.CV_VideoChapters.NewCV_VideoChaptersRow();
            row.ID = id;
            row.VideoID = videoId;
            row.ChapterNumber = number;
            row.ChapterTitle = "Chapter " + id;
            row.FileExtension = ".mp4";
            row.SubtitleAvailable = subtitle;
            row.Checksum = checksum;
            ds.CV_VideoChapters.AddCV_VideoChaptersRow(row);
            return row;
        }

        /// <summary>
        /// Calls a non-public member of the part and rethrows what it throws.
        /// </summary>
        public static object Call(Type type, object target, string method, params object[] args)
        {
            MethodInfo info = null;
            foreach (MethodInfo candidate in type.GetMethods(BindingFlags.Instance | BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.Public))
                if (candidate.Name == method && candidate.GetParameters().Length == args.Length)
                    info = candidate;
            try
            {
                return info.Invoke(target, args);
            }
            catch (TargetInvocationException ex)
            {
                throw ex.InnerException;
            }
        }
    }
}
