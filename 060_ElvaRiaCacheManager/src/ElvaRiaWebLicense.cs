/*
 * Checks a licence name and key, first against an online validator and, if that does not answer
 * exactly 200, by an offline rule. The offline rule needs a key of at least 20 characters in three
 * parts. Characters 0–11 must equal the first twelve digits of the character codes of the Base64
 * of the reversed name. Characters 12–13 must be the name's length as two digits. Characters 14–19
 * hold an expiry date in rotated digits, decoded with ShiftNumber and Reverse. Validate and
 * ValidateOnlineOnly read the name, key, password and proxy from fields.
 */
using System;
using System.Net;
using System.IO;
using System.Text;

namespace ElvaRia.Cache.Manager 
{
	/// <summary>
	/// LibraryServerで使用されるウェブライセンスを管理するクラス
	/// </summary>
	public class ElvaRiaWebLicense
	{
		private IWebProxy	m_iwpProxy			= null;
		private string		m_strLicenseName	= string.Empty;
		private	string		m_strLicenseKey		= string.Empty;
		private string		m_strPassword		= string.Empty;

		/// <summary>
		/// コンストラクタ
		/// </summary>
		public ElvaRiaWebLicense()
		{
		}

		/// <summary>
		/// コンストラクタ
		/// </summary>
		/// <param name="strLicenseName">File name of license</param>
		/// <param name="strLicenseKey">File key of license</param>
		/// <param name="strPassword">Password for this objcet</param>
		public ElvaRiaWebLicense( string strLicenseName, string strLicenseKey, string strPassword )
		{
			m_strLicenseName	= strLicenseName;
			m_strLicenseKey		= strLicenseKey;
			m_strPassword		= strPassword;
		}

		/// <summary>
		/// ライセンス名とキーをウェブ経由で妥当性を調べ、ウェブ経由できない場合はローカルで
		/// </summary>
		/// <returns></returns>
		public bool Validate()
		{
			// まずウェブ経由で調べる
			if( verifyLicenseKeyOnline( m_strLicenseName, m_strLicenseKey, m_strPassword, m_iwpProxy ) )
			{
				// Any online answer other than 200, including a timeout or network error, falls
				// through to the offline check, so a key that passes the offline rule is enough on
				// its own.
				return true;
			}

			// ウェブ上で応答がなかったらローカルで調べる
			return VerifyLicenseKey( m_strLicenseName, m_strLicenseKey );
		}

		/// <summary>
		/// ライセンス名とキーをウェブ経由で妥当性を調べ、ウェブ経由でのみ認証
		/// </summary>
		/// <returns></returns>
		public bool ValidateOnlineOnly()
		{
			return verifyLicenseKeyOnline( m_strLicenseName, m_strLicenseKey, m_strPassword, m_iwpProxy );
		}

		/// <summary>
		/// ウェブ経由でライセンス名とキーの妥当性を調べる
		/// </summary>
		/// <param name="licenceName"></param>
		/// <param name="licenceKey"></param>
		/// <returns></returns>
		private bool verifyLicenseKeyOnline( string licenceName, string licenceKey, string checker, IWebProxy iwpProxy )
		{
			if( licenceName == null ) licenceName = String.Empty;
			if( licenceKey == null ) licenceKey = String.Empty;
			if( checker == null ) checker = String.Empty;

			string result;
 			string url = String.Format( "http://licence.videolibrary.example/central/services/wireless_licence_validator.php?check={0}&name={1}&key={2}", checker, licenceName, licenceKey );
			// Only the part before '?' is printed, which keeps the name, key and check value out
			// of the console output.
			string logUrl = url.Substring( 0, url.IndexOf( '?' ) );
			Console.WriteLine("> url: " + logUrl );
			try
			{
				WebRequest request = WebRequest.Create( url );
				// The wait for a response is limited to 10 seconds.
				request.Timeout	= 10000;			// 10seconds
				request.Proxy	= iwpProxy;			// Proxy

				WebResponse response	= request.GetResponse();
				StreamReader reader		= new StreamReader( response.GetResponseStream() );
				// Only the first line of the body is read, and it must be exactly 200.
				result					= reader.ReadLine();
				Console.WriteLine("> result: " + result );
				reader.Close();
				reader = null;
				
				// 帰ってきた結果が 200 だったら
				if( result == "200" )
				{
					return true;
				}
				else
				{
					return false;
				}

			} catch {
				// Any failure counts as not valid, including DNS errors, timeouts and the
				// WebException that GetResponse raises for an error HTTP status.
				Console.WriteLine( "> Failed connecting to: " + logUrl );
				return false;
			}

		}

		/// <summary>
		/// ローカルでライセンス名とキーの妥当性を調べる
		/// </summary>
		/// <param name="licenceName"></param>
		/// <param name="licenceKey"></param>
		/// <returns></returns>
		public bool VerifyLicenseKey( string licenceName, string licenceKey )
		{
			// A null or empty name, or a key under 20 characters, fails at once, which keeps the
			// fixed Substring offsets below in range.
			if ( licenceName == null || licenceName.Equals(string.Empty) ) return false;
			if ( licenceKey == null || licenceKey.Equals(string.Empty) || licenceKey.Length <20) return false;
			
			licenceName.Trim();
			string inputSubkey	= licenceKey.Substring(0,12);

			string inputChecksum = licenceKey.Substring(12,2);
			Console.WriteLine( "> inputChecksum: "+ inputChecksum );

			// length of the user name, formatted as 2 digits
			string checksum		= String.Format( "{0:00}", licenceName.Length ); 
			Console.WriteLine( "> checksum: "+ checksum );
			if ( !inputChecksum.Equals( checksum ) )
				return false;

			string reverseName	= Reverse( licenceName );
			Console.WriteLine( "> reverseName: "+ reverseName );
			string base64		= EncodeBase64( reverseName );

			// Decimal character codes
			string dec = "";
			// Each Base64 character appends its decimal code, for example 'Q' adds "81" and 'a'
			// adds "97", so one character adds two or three digits.
			for(int i=0; i<base64.Length; i++)
				dec += (int)base64[i];

			string subkey = dec.Substring(0,12);

			if ( !inputSubkey.Equals( subkey ) )
				return false;

			// Expiry is read from characters 14–19, and a date that cannot be decoded counts as
			// expired.
			if ( HasLicenceExpired(licenceKey) )
				return false;

			return true;
		}

		/// <summary>
		/// ウェブライセンスの有効期限を文字列で返す
		/// </summary>
		/// <param name="licenceKey"></param>
		/// <returns></returns>
		public string GetWirelessLicenceExpiryDate(string licenceKey)
		{
			if (licenceKey == null || licenceKey.Equals(string.Empty) || licenceKey.Length <20) return String.Empty;

			// Each of the six digits is rotated back i+1 places; for example, an encoded 0 at
			// index 4 moves back five places to 5. A non-digit becomes 0 before it is rotated.
			string encDate = licenceKey.Substring(14,6);
			Console.WriteLine( "> encDate: "+ encDate );

			string tempDate = "";
			for(int i=0;i<encDate.Length;i++)
			{
				int shift = ( i + 1 ) * -1;
				int n;
				try
				{
					n = Int32.Parse(encDate[i].ToString());
				}
				catch(Exception e)
				{
					Console.WriteLine(e.ToString());
					n=0;
				}
				tempDate = tempDate + ShiftNumber(n,shift);
			}

			// The rotated digits are reversed and read in pairs as year, month and day, with 20
			// put before the year. The resulting string is not checked for being a valid date.
			string deflate = Reverse(tempDate);
			string year = deflate.Substring(0,2);
			string month = deflate.Substring(2,2);
			string date = deflate.Substring(4, 2);
			string dateString = String.Format( "20{0}-{1}-{2}", year, month, date );

			Console.WriteLine( "> date: "+ dateString );
			return dateString;
		}

		/// <summary>
		/// ウェブライセンスの有効期限をDatetime型で返す
		/// </summary>
		/// <param name="licenceKey"></param>
		/// <returns></returns>
		public DateTime GetWirelessLicenceExpiryDate2(string licenceKey)
		{
			// Returns a date one year back for a short key or an unparsable date, so callers
			// comparing with today treat both as expired.
			if (licenceKey == null || licenceKey.Equals(string.Empty) || licenceKey.Length <20) return DateTime.Now.AddYears(-1);

			string encDate = licenceKey.Substring(14,6);
			Console.WriteLine( "> encDate: "+ encDate );

			string tempDate = "";
			for(int i=0;i<encDate.Length;i++)
			{
				int shift = ( i + 1 ) * -1;
				int n;
				try
				{
					n = Int32.Parse(encDate[i].ToString());
				}
				catch(Exception e)
				{
					Console.WriteLine(e.ToString());
					n=0;
				}
				tempDate = tempDate + ShiftNumber(n,shift);
			}

			string deflate = Reverse(tempDate);
			string year = deflate.Substring(0,2);
			string month = deflate.Substring(2,2);
			string date = deflate.Substring(4, 2);
			string dateString = String.Format( "20{0}-{1}-{2}", year, month, date );

			Console.WriteLine( "> date: "+ dateString );

			DateTime dt = DateTime.Now;
			bool blParse;
			try
			{
				// A month or day such as 00 or 13 makes Parse throw, which leads to the
				// one-year-back fallback.
				dt = DateTime.Parse(dateString);
				blParse = true;
			}
			catch(Exception ex)
			{
				Console.WriteLine(ex.Message);
				blParse = false;
			}

			if(blParse)
				return dt;
			else
				return DateTime.Now.AddYears(-1);
		}

		/// <summary>
		/// ウェブライセンスが切れていたらTrue返す
		/// </summary>
		/// <param name="strLicence"></param>
		/// <returns></returns>
		public bool HasLicenceExpired(string strLicence)
		{
			try
			{
				// Parsed dates carry midnight, so a key whose expiry is today compares equal to
				// DateTime.Today and is still valid; only earlier days count as expired.
				if(GetWirelessLicenceExpiryDate2(strLicence).CompareTo(DateTime.Today) < 0)
					return true;
				else
					return false;
			}
			catch(Exception e)
			{
				Console.WriteLine( e.Message );
				return true;
			}
		}

		/// <summary>
		/// 数字を循環してずらす
		/// </summary>
		/// <param name="number"></param>
		/// <param name="position"></param>
		/// <returns></returns>
		public int ShiftNumber( int number, int position )
		{
			// Rotates a single digit around 0–9 one step at a time, forward for a positive
			// position and backward for a negative one; for example, ShiftNumber(8, 3) gives 1 and
			// ShiftNumber(2, -3) gives 9.
			int returnValue = 0;
			if ( position == 0 )
			{
				returnValue = number;
			}
			else if( position > 0 )
			{
				for( int i = 0; i < position; i++ )
				{
					number++;
					number %= 10;
				}
				returnValue = number;
			}
			else if( position < 0 )
			{
				for( int i = 0; i > position; i-- )
				{
					number--;

					// The backward wrap happens only on reaching -1, so the input is expected to
					// be 0–9; a larger starting number counts down without wrapping.
					if( number == -1 )
					{
						number = 9;
					}
				}
				returnValue = number;
			}
			return returnValue;
		}

		/// <summary>
		/// ライセンスの文字間に入っているハイフンを削除する
		/// </summary>
		/// <param name="key"></param>
		/// <returns></returns>
		public string RemoveDash( string key )
		{
			string target = key.Replace("-", "");

			return target;
		}

		/// <summary>
		/// 複数バイト文字をBase64エンコードし文字列を返す
		/// </summary>
		/// <param name="str"></param>
		/// <returns></returns>
		public string EncodeBase64( string str )
		{
			// The name's UTF-8 bytes are encoded, so a non-ASCII name yields more Base64
			// characters than its length suggests.
			byte[] byt = Encoding.UTF8.GetBytes(str);
			return Convert.ToBase64String(byt);
		}

		/// <summary>
		/// Base64文字列をデコードし複数バイト文字を返す
		/// </summary>
		/// <param name="str"></param>
		/// <returns></returns>
		public string DecodeBase64( string str )
		{
			byte[] byt = Convert.FromBase64String(str);
			return Encoding.UTF8.GetString(byt);
		}

		/// <summary>
		/// 文字を逆さにした文字列を返す
		/// </summary>
		/// <param name="input"></param>
		/// <returns></returns>
		public string Reverse( string input )
		{
			char [] reverseChars = input.ToCharArray();
			// Reverses UTF-16 code units, so a character outside the basic plane has its two
			// surrogate halves swapped.
			Array.Reverse(reverseChars);
			string reverseString = new string(reverseChars);
			return reverseString;
		}

		/// <summary>
		/// Web通信で使用するプロキシー設定
		/// </summary>
		public IWebProxy Proxy
		{
			// Null, the default, makes the online check connect without a proxy.
			set{ m_iwpProxy = value; }
			get{ return m_iwpProxy;}
		}

		/// <summary>
		/// 認証するユーザ名
		/// </summary>
		public string LicenseName
		{
			set{ m_strLicenseName = value; }
			get{ return m_strLicenseName;}
		}

		/// <summary>
		/// 認証するユーザの認証キー
		/// </summary>
		public string LicenseKey
		{
			set{ m_strLicenseKey = value; }
			get{ return m_strLicenseKey;}
		}

		/// <summary>
		/// 認証キー
		/// </summary>
		public string Password
		{
			// Sent as the check query parameter of the online request; the offline check does not
			// use it.
			set{ m_strPassword = value; }
			get{ return m_strPassword;}
		}
	}
}
