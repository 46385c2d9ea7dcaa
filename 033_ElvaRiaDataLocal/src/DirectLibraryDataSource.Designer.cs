namespace ElvaRia.Data.Local {
    using System.Linq;
    
    public partial class DirectLibraryDataSource {

        private void GenerateHomeStatusUpdateQueryForCategories(global::System.Collections.Generic.List<string> sqlList, int categoryId, int homeStatus)
        {
            string sql = null;
            if (homeStatus > 0)
            {
                sql = string.Format("UPDATE CV_Categories SET HomeStatus = {0} WHERE ID={1};", homeStatus, categoryId);
                // A category met again through a circular parent chain is not walked twice.
                if (sqlList.Contains(sql)) return;
                sqlList.Add(sql);

                var subCategories = from c in dsLib.CV_Categories
                                    where c.ParentID == categoryId
                                    select c;
                foreach (var item in subCategories) {
                    int subCategoryId = item.ID;
                    GenerateHomeStatusUpdateQueryForCategories(sqlList, subCategoryId, homeStatus);
                }
                GenerateHomeStatusUpdateQueryForCategoryRecords(sqlList, categoryId, homeStatus);
            }
        }

        private void UpdateCategoryRecordsPermission(int categoryId, int permission)
        {
            var videos = from cat in dsLib.CV_Categories
                    where cat.ID == categoryId
                    join v in dsLib.CV_Videos on cat.ID equals v.CategoryID
                    select v;
            foreach (var id in videos)
            {
                id.PermissionValue = permission;
                id.AcceptChanges();
            }

            var audioChapters = from cat in dsLib.CV_Categories
                                where cat.ID == categoryId
                                join v in dsLib.CV_Videos on cat.ID equals v.CategoryID
                                join c in dsLib.CV_AudioChapters on v.ID equals c.AudioID
                                select c;
            foreach (var ac in audioChapters)
            {
                ac.PermissionValue = permission;
                ac.AcceptChanges();
            }

            var imageFiles = from cat in dsLib.CV_Categories
                             where cat.ID == categoryId
                             join v in dsLib.CV_Videos on cat.ID equals v.CategoryID
                             join f in dsLib.CV_ImageFiles on v.ID equals f.ImageID
                             select f;
            foreach (var f in imageFiles) {
                f.PermissionValue = permission;
                f.AcceptChanges();
            }

            var los = from cat in dsLib.CV_Categories
                      where cat.ID == categoryId
                      join v in dsLib.CV_Videos on cat.ID equals v.CategoryID
                      join l in dsLib.CV_LearningObjectFiles on v.ID equals l.LearningObjectID
                      select l;
            foreach (var lo in los) {
                lo.PermissionValue = permission;
                lo.AcceptChanges();
            }

            var podcastEpisodes = from cat in dsLib.CV_Categories
                      where cat.ID == categoryId
                      join v in dsLib.CV_Videos on cat.ID equals v.CategoryID
                      join p in dsLib.CV_PodcastEpisodes on v.ID equals p.VideoID
                      select p;
            foreach (var episode in podcastEpisodes) {
                episode.PermissionValue = permission;
                episode.AcceptChanges();
            }

            var videoChapters = from cat in dsLib.CV_Categories
                      where cat.ID == categoryId
                      join v in dsLib.CV_Videos on cat.ID equals v.CategoryID
                      join c in dsLib.CV_VideoChapters on v.ID equals c.VideoID
                      select c;
            foreach (var chapter in videoChapters) {
                chapter.PermissionValue = permission;
                chapter.AcceptChanges();
            }
            var resources = from cat in dsLib.CV_Categories
                      where cat.ID == categoryId
                      join v in dsLib.CV_Videos on cat.ID equals v.CategoryID
                      join r in dsLib.CV_Resources on v.ID equals r.VideoID
                      select r;
            foreach (var resource in resources) {
                resource.PermissionValue = permission;
                resource.AcceptChanges();
            }
        }

        private void UpdateCategoryRecordsHomeStatus(int categoryId, int homeStatus)
        {
            var records = from cat in dsLib.CV_Categories
                      where cat.ID == categoryId
                      join v in dsLib.CV_Videos on cat.ID equals v.CategoryID
                      select v;
            foreach (var r in records) {
                if (r.HomeStatus % 2 == 0) {
                    r.HomeStatus++;
                    r.AcceptChanges();
                }
            }
        }

        private void UpdateCategoriesPermission(int categoryId, int permission, System.Collections.Generic.List<int> walked = null)
        {
            var c = dsLib.CV_Categories.FirstOrDefault(cat => cat.ID == categoryId);
            // A category met again through a circular parent chain is not walked twice.
            walked = walked ?? new System.Collections.Generic.List<int>();
            if (c != null && !walked.Contains(categoryId))
            {
                walked.Add(categoryId);
                c.PermissionValue = permission;
                c.AcceptChanges();
                var items = from cat in dsLib.CV_Categories
                            where
                                cat.ParentID == categoryId
                            select cat;
                foreach (var item in items)
                {
                    int subCategoryId = item.ID;
                    UpdateCategoriesPermission(subCategoryId, permission, walked);
                }
                UpdateCategoryRecordsPermission(categoryId, permission);
            }
        }

        private void UpdateCategoriesHomeStatus(int categoryId, int homeStatus)
        {
            var c = dsLib.CV_Categories.FirstOrDefault(cat => cat.ID == categoryId);
            if (c != null)
            {
                c.HomeStatus = homeStatus;
                c.AcceptChanges();
                var items = from cat in dsLib.CV_Categories
                            where
                                cat.ParentID == categoryId
                            select cat;
                foreach (var item in items)
                {
                    int subCategoryId = item.ID;
                    UpdateCategoriesHomeStatus(subCategoryId, homeStatus);
                }
                UpdateCategoryRecordsHomeStatus(categoryId, homeStatus);
            }
        }

    }
}
