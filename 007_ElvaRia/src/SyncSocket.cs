using System;
using System.Text;
using System.ComponentModel.Design;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.IO;
using ElvaRia.Library.Components.Client.Controllers;

namespace ElvaRia
{
	//
	// synchrounous socket to send commands
	// command always delivered from the client to the server.
	// no data sent from the server to the client. 
	//
	internal class SyncSocket : IDisposable, IServiceProvider
	{
		#region interfaces
		#endregion interfaces

		#region properties

		/// <summary>
		/// Machine, domain and user names go into the header of every request. They default to the
		/// process environment at construction and can be overridden before a request.
		/// </summary>
		public string MachineName 
		{ 
			get { return this.machineName; } 
			set 
			{ 
				if ( this.machineName != value )
					this.machineName = value;
			} 
		}

		public string DomainName 
		{ 
			get { return this.domainName; }
			set 
			{
				if ( this.domainName != value )
					this.domainName = value;
			} 
		}

		public string UserName
		{ 
			get { return this.userName; }
			set 
			{ 
				if ( this.userName != value )
					this.userName = value;
			}
		}

		#endregion properties


		//
		// constructors
		#region methods

		public SyncSocket( IServiceProvider parentProvider )
		{
			this.services = new ServiceContainer( parentProvider );

			this.machineName = Environment.MachineName;
			this.domainName = Environment.UserDomainName;
			this.userName = Environment.UserName;
			this.storageDirPath = IoUtil.GetTypeStorageDirPath( this.GetType() );
			this.paraSepTrim = new Char [] { '|' };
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
				this.disposed = true;
			}
		}

		object IServiceProvider.GetService( Type serviceType )
		{
			if ( this.services != null )
				return this.services.GetService( serviceType );

			return null; 
		}

		/// <summary>
		/// Opens a connection and closes it at once without sending anything, so the server sees an
		/// empty connection. A failed connect returns false instead of throwing.
		/// </summary>
		public bool IsAvailable( EndPoint remoteEP )
		{
			Socket socket = null;

			try
			{
				//
				// socket communication

				//
				// create a socket.
				// one socket for one request-reply endpoint.
				// don't allow a socket to be used for another task until responsed from its answering socket.
				socket = this.CreateSocket( remoteEP );

				if ( socket != null )
					return true;

				return false;
			}
			finally
			{
				//
				// close an opened socket.
				this.CloseSocket( socket );
			}
		}

		/// <summary>
		/// Tries each IPv4 address in DNS order and returns the first that accepts a connection, or
		/// null. Each unreachable address can take up to DEFAULT_TIMEOUT, so three dead addresses
		/// may cost about 30 seconds. A failed DNS lookup throws to the caller.
		/// </summary>
		public IPAddress GetAvailableAddressByName( string hostName, int port )
		{
            var hostEntry = Dns.GetHostEntry( hostName );

            foreach ( var ipAddress in hostEntry.AddressList.Where( a => a.AddressFamily == AddressFamily.InterNetwork ) )
            {
                var endPoint = new IPEndPoint( ipAddress, port );

                bool connectable = false;
                try
                {
                    connectable = this.IsAvailable( endPoint );
                }
                catch ( Exception eachEx )
                {
                }

                if ( connectable )
                    return ipAddress;
            }

            return null;
		}

		/// <summary>
		/// The reply has no length prefix. It ends when the server closes the connection and
		/// Receive returns 0, and a receive that stalls past DEFAULT_TIMEOUT throws. The caller
		/// owns the returned stream.
		/// </summary>
		public Stream GetDataStream( EndPoint remoteEP, int commandId, string query )
		{
			//
			// read configuration to communicate.
            string machineName = this.machineName;
            string domainName = this.domainName;
            string userName = this.userName;
			byte [] data = null;

			Socket socket = null;

			try
			{
				//
				// socket communication

				//
				// create a socket.
				// one socket for one request-reply endpoint.
				// don't allow a socket to be used for another task until responsed from its answering socket.
				socket = this.CreateSocket( remoteEP );

				if ( socket == null )
					throw new WebException( "Unable connect to the remote server." );

				//
				// build a request message 
				// ( message >> stream_bytes ) ==> socket.send( stream_bytes )
				string message = this.GetRequestMessage( commandId, machineName, domainName, userName, query );
				data = this.GetRequestData( message );

				//
				// send request
				socket.Send( data );

				//
				// receive answer
				data = new byte [ DEFAULT_BUFFER_SIZE ];

				int recvSize = 0;

                MemoryStream stream = new MemoryStream();

				while (true)
				{
					recvSize = socket.Receive( data );

					if ( recvSize <= 0 )
						break;

                    stream.Write( data, 0, recvSize );
				}

                // Rewound so the caller reads the reply from its start.
                stream.Position = 0;
                return stream;
			}
			finally
			{
				//
				// close an opened socket.
				this.CloseSocket( socket );
			}
		}

        /// <summary>
        /// Same exchange as GetDataStream, but the reply goes to a new temporary file and its path
        /// is returned for the caller to use and delete. The file is created only after connecting,
        /// so a failed connect leaves no file. A failure while receiving leaves the part written so
        /// far.
        /// </summary>
        public string GetDataFile( EndPoint remoteEP, int commandId, string query )
        {
			//
			// read configuration to communicate.
            string machineName = this.machineName;
            string domainName = this.domainName;
            string userName = this.userName;
			string filePath = this.GetTempFilePath( DEFAULT_TEMPORARY_FILE_EXTENSION );
			byte [] data = null;

			Socket socket = null;

			try
			{
				//
				// socket communication

				//
				// create a socket.
				// one socket for one request-reply endpoint.
				// don't allow a socket to be used for another task until responsed from its answering socket.
				socket = this.CreateSocket( remoteEP );

				if ( socket == null )
					throw new WebException( "Unable connect to the remote server." );

				//
				// build a request message 
				// ( message >> stream_bytes ) ==> socket.send( stream_bytes )
				string message = this.GetRequestMessage( commandId, machineName, domainName, userName, query );
				data = this.GetRequestData( message );

				//
				// send request
				socket.Send( data );

				//
				// receive answer
				data = new byte [ DEFAULT_BUFFER_SIZE ];

				int recvSize = 0;

				FileStream wstream = null;

				// FileShare.None keeps other handles out until the whole reply is written.
				using ( wstream = new FileStream( filePath, FileMode.Create, FileAccess.Write, FileShare.None ) )
				{
					while (true)
					{
						recvSize = socket.Receive( data );

						if ( recvSize <= 0 )
							break;

						wstream.Write( data, 0, recvSize );
					}
				}

				return filePath;
			}
			finally
			{
				//
				// close an opened socket.
				this.CloseSocket( socket );
			}
        }

		#endregion methods

		#region private

		private string GetTempFilePath( string extension = DEFAULT_TEMPORARY_FILE_EXTENSION )
		{
			// A Guid name keeps concurrent requests from writing to the same file.
			string tempFileName = Guid.NewGuid().ToString() + extension;
            string tempFilePath = Path.Combine( this.storageDirPath, tempFileName );

			return tempFilePath;
		}

		private string GetRequestMessage( int commandId, string machineName, string domainName, string userName, string query )
		{
            string message = String.Format( "{0}|{1}\\{2}@{3}|{4}", commandId, domainName, userName, machineName, query );
			message = message.TrimEnd( this.paraSepTrim );

			return message;
		}

		private byte [] GetRequestData( string message )
		{
			// Encoding.ASCII turns any non-ASCII character in the names or the query into '?'.
			byte [] data = Encoding.ASCII.GetBytes( message );

			return data;
		}

		private Socket CreateSocket( EndPoint remoteEP )
		{
			bool connected = false;
			Socket socket = null;

			try
			{
				//
				// socket communication

				//
				// create a socket.
				// one socket for one request-reply endpoint.
				// don't allow a socket to be used for another task until responsed from its answering socket.
				socket = new Socket( AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp );
				socket.SendTimeout = DEFAULT_TIMEOUT;
				socket.ReceiveTimeout = DEFAULT_TIMEOUT;

				// Connecting asynchronously and waiting limits the connect time to
				// DEFAULT_TIMEOUT. Success is judged by Connected, not by the result of the wait.
				IAsyncResult asyncResult = socket.BeginConnect( remoteEP, null, null );
				asyncResult.AsyncWaitHandle.WaitOne( DEFAULT_TIMEOUT, true );

				connected = socket.Connected;

				if ( connected )
					return socket;

				return null;
			} 
			finally
			{
				// A socket that did not connect is closed here, so only connected sockets ever
				// leave this method.
				if ( connected == false )
				{
					//
					// close an opened socket.
					this.CloseSocket( socket );
				}
			}
		}

		private void CloseSocket( Socket socket )
		{
			// Shutdown and Close each have their own catch, so Close still runs when Shutdown
			// fails. Null is accepted.
			try
			{
				if ( socket != null )
					socket.Shutdown( SocketShutdown.Both );
			}
			catch
			{
			}

			try
			{
				if ( socket != null )
					socket.Close();
			}
			catch
			{
			}
		}

        //
        // reuse otherwise the maximum for Async is 16 simultaneously accepted in the server.
		private void CloseSocketReuse( Socket socket )
		{
			try
			{
				if ( socket != null )
					socket.Shutdown( SocketShutdown.Both );
			}
			catch
			{
			}

			try
			{
				if ( socket != null )
					socket.Disconnect( true );
			}
			catch
			{
			}
		}

		#endregion private


		//
		// fields
		#region constants

        //
        // default socket service port for the server service.
        private const int DEFAULT_SERVER_SERVICE_PORT = 9053;

        /// <summary>
        /// Milliseconds (10 s), used for the connect wait and for each Send and Receive.
        /// </summary>
        private const int DEFAULT_TIMEOUT = 10000;
        /// <summary>
        /// Size of each receive chunk, not a limit on the size of the reply.
        /// </summary>
        private const int DEFAULT_BUFFER_SIZE = 65536;
		private const string DEFAULT_TEMPORARY_FILE_EXTENSION = @".tmp";

		#endregion constants


		//
		//
		#region fields

        //
        // disposed
        private bool disposed;

        //
        // service provider
        private ServiceContainer services;

		//
		// trim char for message.
		private char [] paraSepTrim;

		//
		// local storage path
		private string storageDirPath;

		//
		// configuration for this service

        // machine name
		private string machineName;

		// domain name
		private string domainName;

		// user name
		private string userName;

		#endregion fields
	}
}
