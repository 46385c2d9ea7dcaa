/*
 * Keeps a bounded list of distinct integers that callers fill and later drain in insertion order,
 * plus a one-shot flag that requests a full enumeration. The list is guarded by accessToken and
 * the flag by the separate enumerateAllAccessToken, both through ThreadSafeAccessor, so flag calls
 * never wait on list work. The Async variants queue the add on the thread pool and return at once,
 * so the numbers may not yet be counted or poppable when the call returns.
 */
using System;
using System.ComponentModel.Design;
using System.Collections.Generic;
using System.Threading;
using System.Linq;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.Components.Host.Controllers
{
	internal class DistinctNumberEnumerationManager : IDisposable, IServiceProvider, IEnumerationManager
	{
		#region fields
		
		private bool					disposed;
		
		private ServiceContainer		services;
		
		/// <summary>
		/// Default is 2^20; adds stop once the list reaches it.
		/// </summary>
		private int						capacity;
		
		private int						accessToken;
		
		private List<int>				distinctNumbers;
		
		private int						enumerateAllAccessToken;
		
		/// <summary>
		/// Holds 1 while a full enumeration has been requested and not yet consumed, otherwise 0.
		/// </summary>
		private int						enumerateAllToken;
		
		#endregion
		
		
		#region constructors
		
		public DistinctNumberEnumerationManager( IServiceProvider parentProvider )
		{
			this.services					= new ServiceContainer( parentProvider );
			
			this.accessToken				= 0;
			this.capacity					= 1048576;
			this.distinctNumbers			= new List<int>( );
			this.enumerateAllAccessToken	= 0;
			this.enumerateAllToken			= 0;
		}
		
		~DistinctNumberEnumerationManager( )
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
		
		#region overrides of IEnumerationManager
		
		int IEnumerationManager.NumberCount
		{
			get
			{
				ThreadSafeAccessor.AcquireAccess( ref this.accessToken );
				
				try
				{
					return this.distinctNumbers.Count;
				}
				finally
				{
					ThreadSafeAccessor.ReturnAccess( ref this.accessToken );
				}
			}
		}
		
		void IEnumerationManager.Add( int number )
		{
			this.AddNumber( number );
		}
		
		void IEnumerationManager.AddAsync( int number )
		{
			this.AddNumberAsync( number );
		}
		
		void IEnumerationManager.AddRange( IEnumerable<int> numbers )
		{
			// Materialised on the caller's thread, as in AddRangeAsync before queueing, so later
			// changes to the source are not seen.
			var numberList	= numbers.ToList( );
			
			this.AddNumberRange( numberList );
		}
		
		void IEnumerationManager.AddRangeAsync( IEnumerable<int> numbers )
		{
			var numberList	= numbers.ToList( );
			
			this.AddNumberRangeAsync( numberList );
		}
		
		List<int> IEnumerationManager.Pop( int count )
		{
			ThreadSafeAccessor.AcquireAccess( ref this.accessToken );
			
			try
			{
				var result	= this.PopNumbers( count );
				
				return result;
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess( ref this.accessToken );
			}
		}
		
		/// <summary>
		/// Repeated calls before a pop collapse into a single request.
		/// </summary>
		void IEnumerationManager.AddEnumerateAllToken( )
		{
			ThreadSafeAccessor.AcquireAccess( ref this.enumerateAllAccessToken );
			
			try
			{
				this.enumerateAllToken	= 1;
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess( ref this.enumerateAllAccessToken );
			}
		}
		
		/// <summary>
		/// Returns true at most once per request, because the flag is reset under the same lock
		/// that reads it.
		/// </summary>
		bool IEnumerationManager.PopEnumerateAllToken( )
		{
			ThreadSafeAccessor.AcquireAccess( ref this.enumerateAllAccessToken );
			
			try
			{
				if( this.enumerateAllToken == 1 )
				{
					this.enumerateAllToken	= 0;
					
					return true;
				}
				
				return false;
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess( ref this.enumerateAllAccessToken );
			}
		}
		
		#endregion
		
		#region properties and indexers
		
		public int Capacity
		{
			get
			{
				return this.capacity;
			}
			// Not locked. Lowering it below the current count removes nothing; it only blocks
			// further adds.
			set
			{
				if( this.capacity != value )
				{
					this.capacity	= value;
				}
			}
		}
		
		#endregion
		
		#region methods
		
		private void AddNumber( int number )
		{
			ThreadSafeAccessor.AcquireAccess( ref this.accessToken );
			
			try
			{
				var distinctNumbers	= this.distinctNumbers;
				
				// Exceptions from the list are swallowed, so a failed add is silent. The outer
				// finally still releases the lock.
				try
				{
					if( distinctNumbers.Count >= this.capacity )
					{
						return;
					}
					
					// List.Contains is a linear scan, so each add costs time in proportion to the
					// stored count.
					if( distinctNumbers.Contains( number ) )
					{
						return;
					}
					
					distinctNumbers.Add( number );
				}
				catch
				{
				}
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess( ref this.accessToken );
			}
		}
		
		private void AddNumberAsync( int number )
		{
			ThreadPool.QueueUserWorkItem( state =>
			{
				this.AddNumber( number );
			} );
		}
		
		private void AddNumberRange( List<int> numbers )
		{
			ThreadSafeAccessor.AcquireAccess( ref this.accessToken );
			
			try
			{
				var distinctNumbers	= this.distinctNumbers;
				
				try
				{
					// Duplicates in the input are dropped first, and capacity is checked before
					// each number. Example: with capacity 3, [1,2] stored and input [5,5,6], the
					// code adds 5, then stops and leaves 6 out.
					foreach( var number in numbers.Distinct( ) )
					{
						if( distinctNumbers.Count >= this.capacity )
						{
							break;
						}
						
						if( distinctNumbers.Contains( number ) == false )
						{
							distinctNumbers.Add( number );
						}
					}
				}
				catch
				{
				}
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess( ref this.accessToken );
			}
		}
		
		private void AddNumberRangeAsync( List<int> numbers )
		{
			ThreadPool.QueueUserWorkItem( state =>
			{
				this.AddNumberRange( numbers );
			} );
		}
		
		/// <summary>
		/// The caller must hold accessToken. Numbers are taken from the front, oldest first.
		/// Example: with five stored, Pop(3) returns the first three and leaves two, while Pop(10)
		/// returns all five and empties the list.
		/// </summary>
		private List<int> PopNumbers( int count )
		{
			var distinctNumbers	= this.distinctNumbers;
			List<int> result	= null;
			
			if( distinctNumbers.Count < count )
			{
				result	= distinctNumbers.ToList( );
				distinctNumbers.Clear( );
			}
			else
			{
				result	= distinctNumbers.Take( count ).ToList( );
				distinctNumbers.RemoveRange( 0, count );
			}
			
			return result;
		}
		
		#endregion
	}
}
