/*
 * Keeps a named set of strings, each with a valid flag, in memory as a StringListXml and mirrors
 * it to an XML file named after the list's Guid in this type's storage directory. The constructor
 * builds the file path, then loads the file or starts an empty list. Every public read or change
 * holds the access token through ThreadSafeAccessor, and each change rewrites the whole file
 * through Save. IsExpired compares the list's creation time plus ValidPeriod with the current UTC
 * time.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Xml.Serialization;
using System.Security.Cryptography;
using ElvaRia.Upload.Components;
using ElvaRia.Library.Components.Client.Models;

namespace ElvaRia.Library.Components.Client.Controllers
{
	//
	//
	internal class StringList : IDisposable
	{
		#region properties and event

		/// <summary>
		/// Setting Name also renames the in-memory list, but nothing is saved until the next Add,
		/// Remove, Initialize or Reset.
		/// </summary>
		public string Name 
		{ 
			get
			{
				return this.name;
			}
			set
			{
				if ( this.name != value )
				{
					this.name = value;
					this.list.Name = this.name;
				}
			}
		}

		public TimeSpan ValidPeriod
		{
			get
			{
				return this.validPeriod;
			}
			set
			{
				if ( this.validPeriod != value )
				{
					this.validPeriod = value;
				}
			}
		}

		/// <summary>
		/// Loading in the constructor runs while this is still false, so a bad file there is
		/// deleted and replaced, never rethrown.
		/// </summary>
		public Boolean ThrowException { get; set; }

		#endregion properties and event

		//
		// constructors
		#region methods

		public StringList( Guid id )
		{
			//
			//
			this.accessToken = 0;

			this.ThrowException = false;

			// One day expressed in 100-nanosecond ticks.
			this.ValidPeriod = new TimeSpan( DEFAULT_EXPIRE_PERIOD );
            this.storageDirPath = IoUtil.GetTypeStorageDirPath( this.GetType() );

			//
			//
			this.SetListId( id );
			// Must follow SetListId, because Load reads the file path it sets.
			this.Load();
		}

		~StringList()
		{
			this.Dispose( false );
		}

		public void Dispose()
		{
			this.Dispose( true );
			GC.SuppressFinalize( this );
		}

		protected virtual void Dispose( bool disposing )
		{
			if ( this.disposed == false )
			{
				if ( disposing )
				{
					//
					// Dispose managed 
				}

				//
				// Cleanup unmanaged

				this.disposed = true;
			}
		}

		/// <summary>
		/// Replaces every item, gives all of them the same creation time and resets TimeCreated,
		/// which restarts the expiry period.
		/// </summary>
		public void Initialize( Dictionary<String, Boolean> list )
		{
			try
			{
				ThreadSafeAccessor.AcquireAccess( ref this.accessToken );

				DateTime now = DateTime.UtcNow;

				//
				//
				this.list = this.CreateNewList();
				this.list.Items = list.Select( n => new StringListXml.StringListItemXml() { CreationTime = now, Value = n.Key, Valid = n.Value } ).ToList();
				this.list.TimeCreated = now;

				this.Save();
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess( ref this.accessToken );
			}
		}

		/// <summary>
		/// An existing value is left as it is, even if its valid flag differs, and then nothing is
		/// saved.
		/// </summary>
		public void Add( String value, Boolean valid )
		{
			try
			{
				ThreadSafeAccessor.AcquireAccess( ref this.accessToken );

				StringListXml.StringListItemXml item = this.GetItemByValue( value );
				if ( item == null )
				{
					DateTime now = DateTime.UtcNow;
					this.list.Items.Add( new StringListXml.StringListItemXml() { CreationTime = now, Value = value, Valid = valid } );
					this.list.TimeModified = now;

					this.Save();
				}
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess( ref this.accessToken );
			}
		}

		/// <summary>
		/// Only the first item with a matching value is removed.
		/// </summary>
		public void Remove( String value )
		{
			try
			{
				ThreadSafeAccessor.AcquireAccess( ref this.accessToken );

				StringListXml.StringListItemXml item = this.GetItemByValue( value );
				if ( item != null )
				{
					DateTime now = DateTime.UtcNow;
					this.list.Items.Remove( item );
					this.list.TimeModified = now;

					this.Save();
				}
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess( ref this.accessToken );
			}
		}

		public Boolean Contains( String value )
		{
			try
			{
				ThreadSafeAccessor.AcquireAccess( ref this.accessToken );

				StringListXml.StringListItemXml item = this.GetItemByValue( value );

				return ( item != null );
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess( ref this.accessToken );
			}
		}

		/// <summary>
		/// Example: created at 10:00 UTC with the one-day default, this returns true from just
		/// after 10:00 the next day.
		/// </summary>
		public Boolean IsExpired()
		{
			try
			{
				ThreadSafeAccessor.AcquireAccess( ref this.accessToken );

				return DateTime.UtcNow > ( this.list.TimeCreated + this.validPeriod );
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess( ref this.accessToken );
			}
		}

		/// <summary>
		/// Keeps the id and current name but drops every item, then overwrites the file.
		/// </summary>
		public void Reset()
		{
			try
			{
				ThreadSafeAccessor.AcquireAccess( ref this.accessToken );

				this.list = this.CreateNewList();
				this.Save();
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess( ref this.accessToken );
			}
		}

		/// <summary>
		/// Returns a new dictionary, so callers can change it without touching the stored list.
		/// </summary>
		public Dictionary<String, Boolean> GetValues()
		{
			try
			{
				ThreadSafeAccessor.AcquireAccess( ref this.accessToken );

				Dictionary<String, Boolean> values = this.list.Items.ToDictionary( i => i.Value, i => i.Valid );

				return values;
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess( ref this.accessToken );
			}
		}

		#endregion methods

		#region private

		private StringListXml CreateNewList()
		{
			return new StringListXml() { Id = this.id, Name = this.name };
		}

		/// <summary>
		/// Uses ordinal string equality, so matching is case-sensitive; callers must hold the
		/// access token.
		/// </summary>
		private StringListXml.StringListItemXml GetItemByValue( String value )
		{
			StringListXml.StringListItemXml item = this.list.Items.FirstOrDefault( i => i.Value == value );

			return item;
		}

		/// <summary>
		/// Creates the storage directory on first use so that later Save calls can create the file.
		/// </summary>
		private void SetListId( Guid id )
		{
			String fileName = id.ToString() + LIST_FILE_EXTENSION;
			String dirPath = this.storageDirPath;
			if ( Directory.Exists( dirPath ) == false )
				Directory.CreateDirectory( dirPath );

			this.storageFilePath = Path.Combine( dirPath, fileName );
			this.id = id;
		}

		/// <summary>
		/// FileShare.ReadWrite lets the file be read while another handle has it open for writing.
		/// </summary>
		private void Load()
		{
			//
			// 
			String filePath = this.storageFilePath;

			if ( File.Exists( filePath ) )
			{
				try
				{
					using ( FileStream stream = new FileStream( filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite ) )
					{
						XmlSerializer serializer = new XmlSerializer( typeof( StringListXml ) );
						this.list = (StringListXml)serializer.Deserialize( stream );
					}
				}
				catch
				{
					// A file that cannot be deserialized is removed, so the next Save starts from
					// a clean file.
					IoUtil.DeleteFile( filePath );

					if ( this.ThrowException )
						throw;

					//
					// in unserialization, exception could be happened. message is 
					// {"There is an error in XML document (2, 12884901890)."}
				}
			}

			//
			// if unable to load, it's ok to set it as null.
			if ( this.list == null )
				this.list = this.CreateNewList();
		}

		/// <summary>
		/// FileMode.Create truncates the old content; when ThrowException is false a failed write
		/// is ignored and memory and file can differ.
		/// </summary>
		private void Save()
		{
			String filePath = this.storageFilePath;

			try
			{
				using ( FileStream stream = new FileStream( filePath, FileMode.Create, FileAccess.ReadWrite, FileShare.None ) )
				{
					XmlSerializer serializer = new XmlSerializer( typeof( StringListXml ) );
					serializer.Serialize( stream, this.list );
				}
			}
			catch
			{
				if ( this.ThrowException )
					throw;
			}
		}

		#endregion private

		#region constants

		/// <summary>
		/// The long cast keeps the product from overflowing int: 86,400 × 10,000,000 =
		/// 864,000,000,000.
		/// </summary>
		private const long DEFAULT_EXPIRE_PERIOD = 24 * 3600 * (long)10000000; // 1 day
		private const String LIST_FILE_EXTENSION = ".xml";
		#endregion constants

		#region fields

        private bool disposed;

		//
		// access protection
		private String storageDirPath;
		/// <summary>
		/// Shared token passed by reference to ThreadSafeAccessor; every public method acquires and
		/// returns it around its work.
		/// </summary>
		private int accessToken;

		// 
		// items information
		private StringListXml list;
		
		//
		// storage information
		private Guid id;
		private String storageFilePath;

		//
		// information
		private String name;
		private TimeSpan validPeriod;

		#endregion fields
	}
}
