/*
 * Resolves the library server to a single IPv4 address and decides whether that address belongs to
 * this machine. GetLibraryServerIpAddress picks a host name or literal from CvNetEx, and
 * GetHostIPAddress narrows the result to the first address of the wanted family. _GetHostAddresses
 * does the parse-or-lookup after demanding the DnsPermission held in the one field that both
 * constructors set.
 */
using System;
using System.Net;
using System.Net.Sockets;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Cache.Manager
{
	/// <summary>
	/// LibraryServer上で稼動するタスクトレイで呼び出されるDNSの機能が全て集合したclass
	/// </summary>
	public class CvDns
	{
		private DnsPermission m_dnpPermission;

		/// <summary>
		/// コンストラクタ
		/// </summary>
		public CvDns()
		{
			m_dnpPermission = new DnsPermission(System.Security.Permissions.PermissionState.None);
		}

		/// <summary>
		/// コンストラクタ
		/// </summary>
		/// <param name="state">DNSのパーミッション</param>
		public CvDns(System.Security.Permissions.PermissionState state)
		{
			m_dnpPermission = new DnsPermission(state);
		}

		/// <summary>
		/// CVLibraryServer上のホスト名(DNSの逆引きができない場合を考慮し"x.x.x.x"も可)のIPアドレスを返す
		/// </summary>
		/// <returns>LibraryServerのIPアドレス</returns>
		internal IPAddress GetLibraryServerIpAddress()
		{
			string				strHostIpOrHostName	= null;
			CvNetEx				hdlCvNet			= null;

			try
			{
				hdlCvNet = new CvNetEx();
				// On the server itself, this machine's own host name is resolved. Otherwise the
				// configured remote value is used, which may be a host name or an IP literal.
				if (hdlCvNet.IsLocalLibraryServer())
				{
					strHostIpOrHostName = System.Net.Dns.GetHostName();
				}
				else
				{
					strHostIpOrHostName = hdlCvNet.GetRemoteServerIP();
				}
				return GetHostIPAddress(strHostIpOrHostName);
			}
			catch (Exception e)
			{
				LoggerManager<CvLogger>.RecordMessage(e, null, "{3C639165-EE08-4e99-A3D4-7778B4816292}");
				// Returns null on any failure. GetHostIPAddress also returns null when the host
				// has no IPv4 address.
				return null;
			}
			finally
			{
				if (hdlCvNet!=null)
					hdlCvNet.Dispose();
			}
		}

		internal bool IsServerIpAddressLocal()
		{
			//変数定義のみ
			IPAddress[]	hdlAddressTarget	= null;											//処理対象となるAddress Array
			IPAddress[]	hdlIpLocalList		= null;											//DNS検索から送信されたコンピューター名からIPアドレスが属する配列

			try
			{
				// A null server address makes IsLoopback throw, and the empty catch below turns
				// that, like any other failure, into false.
				hdlAddressTarget=new IPAddress[]{ this.GetLibraryServerIpAddress() };
				hdlIpLocalList=Dns.GetHostAddresses(Dns.GetHostName());
				foreach(IPAddress singleAddress in hdlAddressTarget)
				{
					//Loopback addressが含まれてたらローカルアドレスを返す
					if(IPAddress.IsLoopback(singleAddress))
						return true;

					//AddressList内にソケットが含まれてたらローカルアドレスを返す
					foreach(IPAddress singleLocalHostBySocket in hdlIpLocalList)
					{
						// IPAddress.Equals compares both the family and the address bytes, so an
						// IPv4 server address only matches an IPv4 local address.
						if (singleAddress.Equals(singleLocalHostBySocket))
							return true;
					}//foreach(IPAddress singleLocalHostBySocket in hdlIpLocalList)
				}
			}
			catch
			{}

			//どれかと比較してローカルでない場合は
			return false;
		}

		/// <summary>
		/// ホストAdressの情報（変数型、拡大、名称等）を検索する
		/// </summary>
		/// <param name="hostAddress"></param>
		/// <returns></returns>
		private IPAddress[] _GetHostAddresses(string hostAddress)
		{
			IPAddress hostIPAddress = null;

			 // The permission check runs before the argument checks, so a denied Demand throws
			 // even for null input.
			 m_dnpPermission.Demand();
			
			if (hostAddress==null)
			{
				throw new ArgumentNullException("hostNameOrAddress");
			}

			bool blParsed;
			try
			{
				hostIPAddress = IPAddress.Parse(hostAddress);
				blParsed = true;
			}
			catch (Exception e)
			{
				Console.WriteLine( e.ToString() );
				blParsed = false;
			}
			
			if (blParsed)
			{
				// Wildcard addresses parse successfully but name no host, so they are rejected
				// instead of returned.
				if (hostIPAddress.Equals(IPAddress.Any) || hostIPAddress.Equals(IPAddress.IPv6Any))
				{
					throw new ArgumentException("net_invalid_ip_addr", "hostNameOrAddress");
				}
				
				return new IPAddress[] { hostIPAddress };
			}
			
			// Text that is not an IP literal is resolved through DNS; a lookup failure propagates
			// to GetHostIPAddress, which turns it into null.
			return Dns.GetHostEntry(hostAddress).AddressList;
		}

		/// <summary>
		/// ホストのIPアドレスを返す。IPが複数持っている際は指定されたタイプのアドレスを返す
		/// </summary>
		/// <param name="strHostName"></param>
		/// <returns></returns>
		private IPAddress GetHostIPAddress(string strHostName, AddressFamily intTargetFamilary)
		{
			IPAddress	targetIpAddress	= null;																//処理対象となるAddress Array
			try
			{
				IPAddress[] arrIpAddress = _GetHostAddresses(strHostName);
				if (arrIpAddress.Length > 0)
				{
					foreach (IPAddress singleIp in arrIpAddress) {
						if (singleIp.AddressFamily == intTargetFamilary) {
							targetIpAddress=singleIp;
							break;
						}//if (singleIp.AddressFamily == intTargetFamilary) {
					}
				}//if (arrIpAddress.Length > 0) {
				// Null when no address has the requested family.
				return targetIpAddress;
			}
			catch (Exception e)
			{
				Console.WriteLine( e.ToString() );
				return null;
			}
		}


		/// <summary>
		/// ホストのIPアドレスを返す。IPが複数持っている際はInterNetworkタイプ(IP v4)のアドレスを返す
		/// </summary>
		/// <param name="strHostName"></param>
		/// <returns></returns>
		private IPAddress GetHostIPAddress(string strHostName)
		{
			return GetHostIPAddress(strHostName, AddressFamily.InterNetwork);
		}
	}
}
