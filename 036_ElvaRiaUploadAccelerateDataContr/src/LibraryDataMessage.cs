using System;
using System.ServiceModel;
using System.IO;

namespace ElvaRia.Upload.Accelerate.DataContracts
{
	/// <summary>
	/// A message accompanying exchange of library media data, such as videos, caption etc. which includes media data
	/// itself, and its metadata info. It is suggested to use the "using" statement when using this class as it implements
	/// IDisposable. When the class object is disposed, it attempts to immediately release media data (Stream) and its associated 
	/// system resources. If you use the "using" statement, the object which it disposes, also releases unmanaged resources.
	/// </summary>
	[MessageContract]
	public class LibraryDataMessage : IDisposable
	{
		/// <summary>
		/// Set once the stream has been released, so repeated Dispose calls do nothing after the
		/// first.
		/// </summary>
		private bool disposed = false;

		/// <summary>Identifier of the database entry this message refers to, usually in tbl_content_chapter table.</summary>
		[MessageHeaderAttribute]
		public int ID { get; set; }
		/// <summary>Length of the file stream transferred.</summary>
		[MessageHeaderAttribute]
		public long Length { get; set; }
		/// <summary>Extension of the data file, such as .wmv, .mp4 etc.</summary>
		[MessageHeaderAttribute]
		public string Extension { get; set; }
		/// <summary>Resolution of the video e.g. wmv 300 or mp4 480.</summary>
		[MessageHeaderAttribute]
		public string Resolution { get; set; }
		/// <summary>MD5 checksum of the data file.</summary>
		[MessageHeaderAttribute]
		public Guid Checksum { get; set; }
		/// <summary>True if the stream of data is encrypted.</summary>
		[MessageHeaderAttribute]
		public bool Encrypted { get; set; }
		/// <summary>Media data.</summary>
		[MessageBodyMember]
		public Stream DataStream { get; set; }


		/// <summary>
		/// Provides the ability to explicitly release the underlying Stream and other resources that support deletion
		/// of media files. This is implementation of .NET recommended pattern to clean up unmanaged resources.
		/// </summary>
		public void Dispose()
		{
			// The explicit call passes true; the flag is passed on but not read, as the stream is
			// released either way.
			Dispose(true);
			// The class declares no finalizer, so this only matters for a derived class that adds
			// one.
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Releases the underlying Stream and other resources that support deletion of media files. This is implementation 
		/// of .NET recommended pattern to clean up unmanaged resources.
		/// </summary>
		/// <param name="disposing">True if the managed and unmanaged resources are to be released. False if only unmanaged resources 
		/// are to be released.</param>
		protected virtual void Dispose(bool disposing)
		{
			// Guards against a second release when Dispose is called more than once, for instance
			// by nested using blocks.
			if (!disposed)
			{
			   // Release the underlying media stream so it can be deleted.
				try { ReleaseDataHandles(); }
				catch { }
				// The flag is set even if releasing the stream threw, because the empty catch
				// swallows the error; a failed release is not retried.
				disposed = true;
			}
		}

		/// <summary>Attempts to release the data stream and all of its unmanaged resources. This is required to provide the ability
		/// to dispose of the file and delete the library folders.</summary>
		private void ReleaseDataHandles()
		{
		    if (this.DataStream != null)
		    {
		        // Close and Dispose both release the handle on a Stream; calling both is harmless,
		        // and the handle must be freed before the media file can be deleted.
		        this.DataStream.Close();
                this.DataStream.Dispose();
                // Clearing the reference stops later code from reading a closed stream and lets a
                // second release skip this block.
                this.DataStream = null;
		    }
		}

	}
}
