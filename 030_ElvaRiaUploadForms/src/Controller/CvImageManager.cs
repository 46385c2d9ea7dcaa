/*
 * Abstract base for image managers that create a cover image or a chapter thumbnail on request and
 * report whether it exists. It supplies only the dispose pattern, which forces a garbage
 * collection on first disposal and ignores later calls.
 */
using System;
using ElvaRiaPackageUtil;

namespace ElvaRia.Upload.Forms.Controller
{
    abstract class CvImageManager : IDisposable
    {
        //====================================================================//
        // Class/object properties
        //====================================================================//
        private bool blDisposed;

        internal bool Disposed
        {
            get
            {
                return this.blDisposed;
            }
        }


        //====================================================================//
        // Constructor and Destructor
        //====================================================================//
        internal CvImageManager()
        {
            this.blDisposed = false;
        }


        //====================================================================//
        // Dispose Methods
        //====================================================================//
        protected virtual void Dispose(bool blDisposing)
        {
            if (!this.blDisposed)
            {
                GC.Collect();
            }

            this.blDisposed = true;
        }
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }


        //====================================================================//
        // Abstarct methods
        //====================================================================//
        internal abstract bool TryToCreateCoverImage(object lpVarIdentity, string lpStrImageFilePath);
        /// <summary>
        /// The identity is untyped, so each subclass decides its meaning; CvLocalImageManager reads
        /// it as an integer record id for covers and as a checksum string for thumbnails. Both
        /// methods return true when the image is available.
        /// </summary>
        internal abstract bool TryToCreateThumbnail(object lpVarIdentity, string lpStrSrcVideoFilePath);
    }
}
