/*
 * Deletes a chapter's binary file from disk when asked to remove a chapter; database rows are not
 * touched here. The file path is built from BinaryDirPath, a fixed "Files\" subfolder, the chapter
 * Id and its FileExtension. If no such file exists, nothing happens.
 */
using System;
using ElvaRia.Upload.Components;
using ElvaRiaPackageUtil;
using System.ComponentModel.Design;

namespace ElvaRia.Library.Components.Host.Controllers
{
    [CLSCompliant(false)]
    internal class LibraryDataRemover : IDisposable, IServiceProvider, ILibraryDataRemover
    {
        private bool disposed = false;
        private ServiceContainer services;
        /// <summary>
        /// Always stored with exactly one trailing directory separator once set, so the path in
        /// DeleteChapterBinaryFile can simply be concatenated.
        /// </summary>
        private string binaryDirPath;

        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                // Free other state (managed objects).
#pragma warning disable 168, UnusedVariable
                try
                {
                    services.Dispose();
                }
                catch { }
#pragma warning restore 168, UnusedVariable

                this.disposed = true;
            }
        }

        #endregion

        #region IServiceProvider

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }
            else
            {
                return null;
            }
        }

        #endregion

        #region ILibraryDataRemover Members

        void ILibraryDataRemover.RemoveChapter(LibraryChapterData chapter)
        {
            this.DeleteChapterBinaryFile(chapter);
        }

        #endregion

        public string BinaryDirPath
        {
            get
            {
                return this.binaryDirPath;
            }
            set
            {
                if (string.IsNullOrEmpty(value))
                {
                    // A null or empty value is rejected and the stored path is left unchanged.
                    throw new ArgumentException("Binary directory path cannot be empty.");
                }
                if (this.binaryDirPath != value)
                {
                    // Trailing separators are trimmed before one is appended. For example,
                    // "D:\lib" and "D:\lib\\" both become "D:\lib\".
                    this.binaryDirPath = value.TrimEnd(System.IO.Path.DirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar;
                }
            }
        }

        public LibraryDataRemover(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
        }

        ~LibraryDataRemover()
        {
            this.Dispose(false);
        }

        private void DeleteChapterBinaryFile(LibraryChapterData chapter)
        {
            var sourceDirPath = this.binaryDirPath;
            var libraryDataReader = this.GetService<ILibraryDataReader>();
            var chapterId = chapter.Id;
            var fileExtension = chapter.FileExtension;
            // For example, BinaryDirPath "D:\lib\", Id 42 and FileExtension ".mp4" give
            // "D:\lib\Files\42.mp4". The extension is appended as is, so it must carry its own
            // dot. If BinaryDirPath was never set, the format inserts nothing for it and the path
            // becomes relative ("Files\42.mp4").
            var targetFilePath = string.Format("{0}{1}{2}{3}", sourceDirPath, "Files\\", chapterId, fileExtension);
            // The existence check turns an already-missing file into a no-op. Errors from the
            // delete itself, such as a locked file, propagate to the caller.
            if (System.IO.File.Exists(targetFilePath))
            {
                System.IO.File.Delete(targetFilePath);
            }
        }
    }
}
