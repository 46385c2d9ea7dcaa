/*
 * Maps a file name to the full paths of every file with that name anywhere under the root
 * directory. GetUrls passes RootDirPath to GetDirectoryFiles. On first use for a directory,
 * GetDirectoryFiles walks the whole tree into a Repository and caches it under a lower-cased full
 * path. It then yields the paths stored for the lower-cased name. Each directory is scanned once,
 * so files added or removed later are not seen by this instance.
 */
using System;
using System.ComponentModel.Design;
using System.Collections.Generic;
using System.IO;

namespace ElvaRia.Library.Components.Host.Controllers
{
	internal class DirectoryRepositoryReader : IDisposable, IServiceProvider, IRepositoryReader
	{
		#region fields
		
		private bool						disposed;
		private ServiceContainer			services;
		/// <summary>
		/// Keyed by the output of FormatDirPath; entries are never removed or refreshed.
		/// </summary>
		private Dictionary<string, Repository>	repositories;
		private string						rootDirPath;
		
		#endregion
		
		
		#region constructor
		
		public DirectoryRepositoryReader( IServiceProvider parentProvider )
		{
			this.services					= new ServiceContainer( parentProvider );
			this.repositories				= new Dictionary<string, Repository>();
		}
		
		~DirectoryRepositoryReader( )
		{
			this.Dispose( false );
		}
		
		#endregion
		
		#region overrides of IDisposable
		
		public void Dispose( )
		{
			this.Dispose( true );
			GC.SuppressFinalize( this );
		}
		
		/// <summary>
		/// The disposing flag is not consulted, so a finalizer run also disposes the container. Any
		/// exception from that is swallowed and the object is still marked disposed.
		/// </summary>
		protected virtual void Dispose( bool disposing )
		{
			if( this.disposed == false )
			{
				try
				{
					this.services.Dispose( );
				}
				catch
				{
				}
				
				this.disposed	= true;
			}
		}
		
		#endregion
		
		#region overrides of IServiceProvider
		
		object IServiceProvider.GetService( Type serviceType )
		{
			if( this.services != null )
			{
				return this.services.GetService( serviceType );
			}
			
			return null;
		}
		
		#endregion
		
		#region overrides of IRepositoryReader
		
		/// <summary>
		/// GetDirectoryFiles is an iterator, so neither the scan nor the lookup runs until the
		/// result is enumerated. A name with no match yields an empty sequence.
		/// </summary>
		IEnumerable<string> IRepositoryReader.GetUrls( string name )
		{
			string	dirPath	= this.rootDirPath;
			var		urls	= this.GetDirectoryFiles( dirPath, name );
			
			return urls;
		}
		
		#endregion
		
		#region properties and indexers
		
		public string RootDirPath
		{
			get
			{
				return this.rootDirPath;
			}
			set
			{
				if( string.IsNullOrEmpty( value ) )
				{
					throw new ArgumentException( "Root directory path cannot be empty." );
				}
				
				if( this.rootDirPath != value )
				{
					// Resolves relative paths against the current directory and forces exactly one
					// trailing separator, so C:\Lib and C:\Lib\ store the same value.
					this.rootDirPath	= Path.GetFullPath( value ).TrimEnd( Path.DirectorySeparatorChar ) + Path.DirectorySeparatorChar;
				}
			}
		}
		
		#endregion
		
		#region methods
		
		/// <summary>
		/// Builds the cache key as a full path with the trailing separator removed and then
		/// lower-cased, so C:\Lib\ and c:\lib share one Repository.
		/// </summary>
		private string FormatDirPath( string path )
		{
			string value	= string.IsNullOrEmpty( path ) ? string.Empty : path.ToLower( );
			
			value			= Path.GetFullPath( value );
			value			= value.TrimEnd( Path.DirectorySeparatorChar );
			value			= value.ToLower( );
			
			return value;
		}

		private string FormatFileName( string fileName )
		{
			fileName		= fileName.ToLower( );
			
			return fileName;
		}
		
		/// <summary>
		/// Depth-first: subdirectories are added before the directory's own files, so a name's list
		/// holds deeper matches first. Example: a\x.dll and a\b\X.dll both go under key x.dll, in
		/// the order a\b\X.dll, a\x.dll.
		/// </summary>
		private void AddFilesToRepository( DirectoryInfo dirInfo, Repository repository )
		{
			DirectoryInfo[]	childDirectories	= dirInfo.GetDirectories( );
			
			foreach( var childDirectory in childDirectories )
			{
				AddFilesToRepository( childDirectory, repository );
			}
			
			FileInfo[]		files				= dirInfo.GetFiles( );
			
			foreach( var file in files )
			{
				string		formattedFileName	= FormatFileName( file.Name );
				List<string>	items	= null;
				
				if( repository.Files.ContainsKey( formattedFileName ) )
				{
					items	= repository.Files[formattedFileName];
				}
				else
				{
					items	= new List<string>();
					repository.Files.Add( formattedFileName, items );
				}
				
				items.Add( file.FullName );
			}
		}
		
		private Repository CreateRepository( string dirPath )
		{
			var repository	= new Repository( );
			repository.DirPath	= dirPath;
			var dirInfo		= new DirectoryInfo( dirPath );
			this.AddFilesToRepository( dirInfo, repository );
			
			return repository;
		}
		
		private IEnumerable<string> GetDirectoryFiles( string dirPath, string fileName )
		{
			#region 格式化参数。
			
			string formattedDirPath = this.FormatDirPath( dirPath );
			
			#endregion
			
			#region 获取包装器的缓存。
			
			var repositories	= this.repositories;
			var key				= formattedDirPath;
			Repository repository		= default( Repository );		// 当前包装器。
			
			if( repositories.ContainsKey( key ) )
			{
				repository	= repositories[key];
			}
			else
			{
				// Scans with the path as given while caching under the formatted key.
				repository	= this.CreateRepository( dirPath );
				repositories.Add(  key, repository );
			}
			
			#endregion
			
			#region 获取文件名对应的文件列表。
			
			// Lower-cased to match the keys written by AddFilesToRepository.
			fileName	= this.FormatFileName( fileName );
			
			if( repository.Files.ContainsKey( fileName ) )
			{
				var items	= repository.Files[fileName];
				
				foreach( var item in items )
				{
					yield return item;
				}
			}
			
			#endregion
		}
		
		#endregion
		
		#region sub class
		
		private class Repository
		{
			public string	DirPath
			{
				get;
				set;
			}
			
			public Dictionary<string, List<string>>	Files
			{
				get;
				set;
			}
			
			public Repository( )
			{
				this.Files		= new Dictionary<string, List<string>>( );
			}
		}
		
		#endregion
	}
}
