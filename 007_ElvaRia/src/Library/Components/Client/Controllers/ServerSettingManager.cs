using System;
using System.ComponentModel.Design;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Management;
using Microsoft.Win32;
using ElvaRia.Upload.Components;
using ElvaRia.Components.Configuration;

namespace ElvaRia.Library.Components.Client.Controllers
{
	//
	// manage the server setting (IP and port) for client application
	//
	//
	// find the target server to be accessed.
	// for each instance, the pre-defined setting and settings saved in registry and the configuration file will be
	// considered. and find a fisrt reachable network entity for each. find that the server really works to respond to
	// a request. if one succeed, it will be used, if not, other setting will be checked.
	//
	// for a machine which has server installed and running: registry plus configuration file and local server service.
	// for a machine which has server but not installed as the service: registry plus configuration file and 'ElvaRia'
	// for a web server(player): configuration file and 'ElvaRia'
	//
	// local server service
	// 1. local configuration file
	// 2. hostname
	// 3. ElvaRia
	//
	// remote server service
	// 1. remote registory
	// 2. local configuration file
	// 3. ElvaRia
	//
	// web server (player)
	// 1. loca configuration file
	// 2. ElvaRia
	//   
	internal class ServerSettingManager : IDisposable, IServiceProvider, IServerSettingManager
	{
		//
		// retrieve the infromation of the server in the local registry.
		#region interfaces

		bool IServerSettingManager.IsConnectable( IPEndPoint endPoint )
		{
            bool flag = this.IsEndPointConnectable( endPoint );

			return flag;
		}

		/// <summary>
		/// Only an endpoint that GetAvailableServerEndPoint found reachable is cached. The
		/// configured fallback is returned without caching, so every later call probes again until
		/// a reachable server is found.
		/// </summary>
		IPEndPoint IServerSettingManager.GetServerEndPoint()
		{
			//
			// if retrieved, return
			if ( this.serverEndPointRetrieved )
				return this.serverEndPoint;

			try
			{
                ThreadSafeAccessor.AcquireAccess( ref this.dataAccessToken );

				//
				// check again. there's a wait in lock processing.
				if ( this.serverEndPointRetrieved == false ) 
				{
					IPEndPoint ep = null;

					//
					// [LOCAL] local server service?
					try
					{
						// Any exception from this lookup, such as a DNS or WMI failure, is
						// swallowed and leaves ep null.
						ep = this.GetAvailableServerEndPoint();
					} 
					catch( Exception ex )
					{
					}

					if ( ep != null )
					{
						this.serverEndPoint = ep;
                        this.serverEndPointRetrieved = true;
					} 
					else 
					{
						//
						// [REMOTE] ElvaRia
						try
						{
							// This endpoint is never tested for reachability. It is null when the
							// name does not resolve, because the DNS exception is caught below.
							ep = this.GetConfiguredServerEndPoint();
						}
						catch ( Exception ex )
						{
						}

						// Returning here still runs the finally block, so the accessor is returned
						// while serverEndPointRetrieved stays false.
						return ep;
					}
				}

				return this.serverEndPoint;
			} 
			finally
			{
                ThreadSafeAccessor.ReturnAccess( ref this.dataAccessToken );
			}
		}


		#endregion interfaces


		//
		// client software like player, manager and client classes.
		#region properties

		public InstanceTypes InstanceType { get; set; }

		#endregion properties


		//
		#region methods

		public ServerSettingManager( IServiceProvider parentProvider )
		{
			this.services = new ServiceContainer( parentProvider );

			//
			this.dataAccessToken = 0;
			this.serverEndPointRetrieved = false;

			this.InstanceType = InstanceTypes.Unknown;
		}

		~ServerSettingManager()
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
				try
				{
					// This also runs from the finalizer, so the container is disposed whether or
					// not disposing is true. Any error it throws is ignored.
					this.services.Dispose();
				}
				catch
				{
				}

				this.disposed = true;
			}
		}

		object IServiceProvider.GetService( Type serviceType )
		{
			if ( this.services != null )
				return this.services.GetService( serviceType );

			return null; 
		}

		#endregion methods

		#region private

		/// <summary>
		/// True only if a TCP connection opens within SyncSocket's timeout. The connection is
		/// closed again at once.
		/// </summary>
		private bool IsEndPointConnectable( IPEndPoint endPoint )
		{
			//
			// create a tcp socket and connect to this host and port.
			var socket = this.GetService<SyncSocket>();
			bool connectable = socket.IsAvailable( endPoint );

			return connectable;
		}

		private bool IsServerServiceInstalled()
		{
			bool ret = false;

			string scope = @"root\CIMV2";
			string queryFormat = "SELECT * FROM Win32_Service WHERE DisplayName='{0}'";
            // The match is on the service's display name, not its service name, so a service with
            // another display name makes this return false.
            string queryString = String.Format( queryFormat, ServerSettingManager.SERVER_SERVICE_NAME );

            using ( var searcher = new ManagementObjectSearcher( scope, queryString ) )
			{
				ManagementObjectCollection collection = searcher.Get();
				ret = collection.Count > 0;
			}

			return ret;
		}

		/// <summary>
		/// Used when the server service runs on this machine, so this machine's own name leads to
		/// it.
		/// </summary>
		private string GetServerHostNameOrAddressInServer()
		{
			string hostOrAddress = Dns.GetHostName();

			return hostOrAddress;
		}

		/// <summary>
		/// Opens HKLM read-only. A missing key or value returns null, and the caller then moves on
		/// to the next source.
		/// </summary>
		private string GetServerHostNameOrAddressInManager()
		{
			string hostOrAddress = null;

            using ( RegistryKey lkey = Registry.LocalMachine.OpenSubKey( ServerSettingManager.LIBRARY_KEY_NAME, false ) )
			{
				if ( lkey != null )
				{
                    object value = lkey.GetValue( ServerSettingManager.LIBRARY_REMOTE_SERVER_VALUE_NAME );
					if ( value != null )
						hostOrAddress = value.ToString();
				}
			}

			return hostOrAddress;
		}

		private string GetServerHostNameOrAddressInPlayer()
		{
            string hostOrAddress = CConfig.Player.ServerIP;

			return hostOrAddress;
		}

		/// <summary>
		/// Never returns null or empty, because failures of each source are swallowed and the
		/// default host name fills any gap. For Unknown, a WMI check chooses between this machine's
		/// name and the registry, then player configuration, chain.
		/// </summary>
		private string GetServerHostNameOrAddress()
		{
			InstanceTypes instanceType = this.InstanceType;
			string hostOrAddress = null;

			if ( instanceType == InstanceTypes.Unknown )
			{
				if ( this.IsServerServiceInstalled() )
				{
					try
					{
						//
						// default
						// when local server application service is installed.
						hostOrAddress = this.GetServerHostNameOrAddressInServer();
					}
					catch
					{
					}
				} 
				else 
				{
					try
					{
						//
						// remote server
						// if server application is installed, 
						hostOrAddress = this.GetServerHostNameOrAddressInManager();
					}
					catch
					{
					}

					if ( string.IsNullOrEmpty( hostOrAddress ) )
					{
						try
						{
							//
							// for web-server (gallery applications).
							hostOrAddress = this.GetServerHostNameOrAddressInPlayer();
						}
						catch
						{
						}
					}
				}
			} 
			else if ( instanceType == InstanceTypes.Server ) 
			{
				try
				{
					hostOrAddress = this.GetServerHostNameOrAddressInServer();
				}
				catch
				{
				}
			} 
			else if ( instanceType == InstanceTypes.Manager ) 
			{
				try
				{
					hostOrAddress = this.GetServerHostNameOrAddressInManager();
				}
				catch
				{
				}
			} 
			else if ( instanceType == InstanceTypes.Player ) 
			{
				try
				{
					hostOrAddress = this.GetServerHostNameOrAddressInPlayer();
				}
				catch
				{
				}
			}

			//
			// must be, by using IsSeverServiceInstalled method.
			// but there might be other messed case.
			if ( string.IsNullOrEmpty( hostOrAddress ) ) 
			{
                hostOrAddress = ServerSettingManager.DEFAULT_HOST_NAME;
			}

			return hostOrAddress;
		}

		//
		// local server
		// 1. local configuration file
		// 2. host name
		// 3. default host name (ElvaRia)
		private IPEndPoint GetAvailableServerEndPoint()
		{
			// Every candidate here must accept a TCP connection before it is returned. Null means
			// none did.
			string hostOrAddress = this.GetServerHostNameOrAddress();
            int port = ServerSettingManager.DEFAULT_SERVER_SERVICE_PORT;
			IPEndPoint endPoint = null;
            var socket = this.GetService<SyncSocket>();

			//
			// check whether the configured setting is an IP address.
			IPAddress ipAddress = null;

			// A literal address is tested once and is not written back through SetServerAddress.
			if ( IPAddress.TryParse( hostOrAddress, out ipAddress ) )
			{
				endPoint = new IPEndPoint( ipAddress, port );

				bool connectable = socket.IsAvailable( endPoint );
				if ( connectable )
					return endPoint;
			} 
			else 
			{
				//
				// check whether the configured setting is a host name.
				string nameOrAddress = hostOrAddress;
                // Only a name is resolved here. The first IPv4 address that accepts a connection
                // is used and, for a player, stored in its configuration, so a later lookup parses
                // it as an address and skips DNS.
                ipAddress = socket.GetAvailableAddressByName( nameOrAddress, port );
				if ( ipAddress != null )
				{
					endPoint = new IPEndPoint( ipAddress, port );
					this.SetServerAddress( ipAddress );

					return endPoint;
				}
			}

			return null;
		}

		//
		// remote server
		// 1. remote registory
		// 2. local configuration file
		// 3. ElvaRia
		// 
		// in the case of the client application which doesn't have
		// registry value to point out the remote ip address for client communication
		// (if a server application is not installed locally)
		// set its ip address directly as 'ElvaRia'.
        private IPEndPoint GetConfiguredServerEndPoint()
        {
            //
            // hostName or IpString.
            string hostOrAddress = this.GetServerHostNameOrAddress();
            int port = ServerSettingManager.DEFAULT_SERVER_SERVICE_PORT;
            IPEndPoint endPoint = null;
            var socket = this.GetService<SyncSocket>();

            //
            // check whether the configured setting is an IP address.
            IPAddress ipAddress = null;

            // A literal address is returned without any connect test.
            if ( IPAddress.TryParse( hostOrAddress, out ipAddress ) )
            {
                endPoint = new IPEndPoint( ipAddress, port );
                return endPoint;
            }

            string nameOrAddress = hostOrAddress;
            // Throws when the name cannot be resolved. GetServerEndPoint catches that and returns
            // null.
            IPHostEntry hostEntry = Dns.GetHostEntry( nameOrAddress );

            // Only IPv4 addresses are taken, matching the InterNetwork sockets that SyncSocket
            // creates.
            ipAddress = hostEntry.AddressList
                .Where( a => a.AddressFamily == AddressFamily.InterNetwork )
                .FirstOrDefault();

            if ( ipAddress != null )
            {
                endPoint = new IPEndPoint( ipAddress, port );
                return endPoint;
            }

            return null;
        }

        private void SetServerAddress( IPAddress address )
        {
            // Only the player keeps its server address in configuration. Other instance types
            // store nothing.
            if ( this.InstanceType == InstanceTypes.Player )
            {
                CConfig.Player.ServerIP = address.ToString();
            }
        }

		#endregion private


		//
		//
		#region fields

        private const int DEFAULT_SERVER_SERVICE_PORT = 9053;
		//
		// default host name, if this is unreachable or the server application is not installed, 
		// then no network entity could be checked, then use this network name to check.
        private const string DEFAULT_HOST_NAME = @"ElvaRia";
        /// <summary>
        /// Compared against the DisplayName column of Win32_Service.
        /// </summary>
        private const string SERVER_SERVICE_NAME = "ElvaRia Library Server";
        private const string LIBRARY_KEY_NAME = @"SOFTWARE\ElvaRia\ElvaRia Library";
        private const string LIBRARY_REMOTE_SERVER_VALUE_NAME = @"remoteServerIP";

        //
        // disposed
        private bool disposed;

        //
        // service provider
        private ServiceContainer services;

        //
        // access protection
        private int dataAccessToken;

        //
        // the cache for the IP End Point of the server.
        private bool serverEndPointRetrieved;
        private IPEndPoint serverEndPoint;

		#endregion fields
	}
}
