using System.Linq;

namespace ElvaRia.Library.Components.Host {
	/// <summary>
	/// Static utilities that are helpful for the HTTP Web Request Handler.
	/// </summary>
	public static class HttpWebRequestUtil {
		#region Constants

		internal const string VERB_HEAD = "HEAD";
		internal const string VERB_GET = "GET";
		internal const string VERB_POST = "POST";

		internal const string CACHE_TYPE_UNIVERSAL = "cache";
		internal const string CACHE_TYPE_WMV = "wmv";
		internal const string CACHE_TYPE_MP4 = "mp4";
		internal const string CACHE_TYPE_AVI = "avi";

		internal const string CONTENT_TYPE_UNKNOW = "unknown";
		internal const string CONTENT_TYPE_WMV = "video/x-ms-wmv";
		internal const string CONTENT_TYPE_MP4 = "video/mp4";
		internal const string CONTENT_TYPE_AVI = "video/avi";
		internal const string CONTENT_TYPE_TEXT = "text/html";
		internal const string CONTENT_TYPE_JSON = "application/json";

		internal const string PROTOCOL_HTTP = "HTTP";

		internal const string RESPONSE_100_CONTINUE = "100 Continue";
		internal const string RESPONSE_200_OK = "200 OK";
		internal const string RESPONSE_206_PARTIAL = "206 Partial Content";
		internal const string RESPONSE_500_INTERNAL_SERVER_ERROR = "500 Internal Server Error";

		internal const string RESPONSE_CONNECTION_KEEP_ALIVE = "keep-alive";
		internal const string RESPONSE_CONNECTION_CLOSE = "close";

		/// <summary>
		/// The checksum group is greedy and matches underscores, so in "CV_a_b_mp4_720.cache" the
		/// fileType group is "mp4" and the checksum is "a_b". The unescaped dot matches any
		/// character.
		/// </summary>
		private const string CACHE_FILE_REGEX_PATTERN = @"CV_(?<checksum>[\w]+)_(?<fileType>\w+)_(?<resolution>\d+).(?<requestExtension>[\w]+)";

		#endregion Constants

		#region Variables & Properties

		private static string[] newLineStrings = new string[] {
			System.Environment.NewLine,
			"\r\n",
			"\r",
			"\n",
		};

		private static string[] spaceStrings = new string[] {
			" "
		};

		/// <summary>
		/// Gets the default base URL.
		/// </summary>
		private static System.Uri defaultBaseUri = GetDefaultBaseUri();

		#endregion Variables & Properties

		#region Methods

		#region RequestSocketState

		/// <summary>
		/// Gets the socket state.
		/// </summary>
		/// <param name="sender">The sender.</param>
		/// <param name="instruction">The instruction.</param>
		/// <returns></returns>
		public static RequestSocketState GetState (System.Net.Sockets.Socket sender, string instruction) {
			if (string.IsNullOrEmpty(instruction)) {
				return null;
			}

			// The empty lines are removed, including the blank line that ends the headers. This
			// means any body lines are also scanned for headers below.
			var instructionLines = instruction.Split(newLineStrings, System.StringSplitOptions.RemoveEmptyEntries);

			if (instructionLines == null || instructionLines.Length <= 0) {
				return null;
			}

			var requestInfo = instructionLines.First().Split(spaceStrings, System.StringSplitOptions.RemoveEmptyEntries);

			if (requestInfo.Length <= 0) {
				return null;
			}

			// Https Verbs
			var httpVerb = RequestSocketState.HttpVerbs.NONE;
			string verbAlias = requestInfo[0];

			// GET
			if (verbAlias == HttpWebRequestUtil.VERB_GET) {
				httpVerb = RequestSocketState.HttpVerbs.GET;
			}
			// HEAD
			else if (verbAlias == HttpWebRequestUtil.VERB_HEAD) {
				httpVerb = RequestSocketState.HttpVerbs.HEAD;
			}
			// POST
			else if (verbAlias == HttpWebRequestUtil.VERB_POST) {
				httpVerb = RequestSocketState.HttpVerbs.POST;
			}

			// Reference URL
			string referenceUrl = null;

			if (requestInfo.Length > 1) {
				referenceUrl = requestInfo[1];
			}

			// Protocol
			var protocolType = RequestSocketState.ProtocolTypes.Unknown;

			System.Version protocolVersion = null;

			if (requestInfo.Length > 2) {
				string protocolInfo = requestInfo[2];
				// The parts are split on '/', so "HTTP/1.1" must have a slash for the type and
				// version to be read. With no slash, both stay at their defaults.
				var protocolInfos = requestInfo[2].Split('/');

				if (protocolInfos.Length > 1) {
					// Http
					if (protocolInfos[0] == HttpWebRequestUtil.PROTOCOL_HTTP) {
						protocolType |= RequestSocketState.ProtocolTypes.Http;
					}

					protocolVersion = GetRequestHttpVersion(protocolInfo);
				}
			}

			// Connection configuration
			bool keepAlive = false;

			// The header name is matched case-sensitively against "Connection:". A lowercase
			// header name is ignored and keepAlive stays false.
			string connectionLine = instructionLines.FirstOrDefault(l => l.StartsWith("Connection:"));

			if (!string.IsNullOrEmpty(connectionLine)) {
				// The tokens are lowercased so that "Keep-Alive" also matches. The header name
				// token itself can never equal "keep-alive".
				var connectionInfos = connectionLine.Split(spaceStrings, System.StringSplitOptions.RemoveEmptyEntries).Select(p => p.ToLower()).ToArray();

				// Connection keep-alive
				if (connectionInfos.Contains(RESPONSE_CONNECTION_KEEP_ALIVE)) {
					keepAlive = true;
				}
			}

			// Range
			bool ranged = false;
			long? rangeEnd = null;
			long? rangeStart = null;

			// This is case-sensitive for the same reason as Connection. Only the first Range line
			// is used.
			string rangeLine = instructionLines.FirstOrDefault(l => l.StartsWith("Range:"));

			if (!string.IsNullOrEmpty(rangeLine)) {
				ranged = GetRequestContentRange(rangeLine, out rangeStart, out rangeEnd);
			}

			var state = new RequestSocketState {
				HttpVerb = httpVerb,
				InitialData = new RequestSocketState.RawData {
					Instruction = instruction,
					Sender = sender,
				},
				KeepAlive = keepAlive,
				ProtocolType = protocolType,
				ProtocolTypeVersion = protocolVersion,
				Ranged = ranged,
				RangeEnd = rangeEnd,
				RangeStart = rangeStart,
				ReferenceUrl = referenceUrl,
			};

			// return data
			return state;
		}

		#endregion RequestSocketState

		/// <summary>
		/// Gets the content of the server header.
		/// </summary>
		/// <returns></returns>
		internal static string GetServerHeaderContent () {
			// GetEntryAssembly is null when the process is not started from a managed executable
			// (a test runner); this assembly stands in for it there.
			var assembly = System.Reflection.Assembly.GetEntryAssembly() ?? System.Reflection.Assembly.GetExecutingAssembly();
			string assemblyLocation = assembly.Location;

			// add file version
			var versionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(assemblyLocation);
			string fileName = System.IO.Path.GetFileNameWithoutExtension(assemblyLocation);

			var serverHeaderContent = string.Format("ElvaRia-{0}/{1}", fileName, versionInfo.FileVersion);

			// return data
			return serverHeaderContent;
		}

		/// <summary>
		/// Determines whether the specified reference URL is in route.
		/// </summary>
		/// <param name="state">The state.</param>
		/// <param name="routes">The routes.</param>
		/// <returns></returns>
		internal static bool IsReferenceUrlInRouteExact (RequestSocketState state, string[] routes) {
			string referenceUrl = state.ReferenceUrl;

			// GetDirectoryName drops the last segment, so "/binary/delete/x.mp4" gives
			// "binary/delete". That value is compared with the route exactly, after lowercasing.
			string dirUrl = System.IO.Path.GetDirectoryName(referenceUrl);
			dirUrl = dirUrl.Replace('\\', '/');
			dirUrl = TrimPathSeparator(dirUrl);

			// The routes must already be lowercased and trimmed, for example by FormatRoutes, or
			// they will never equal dirUrl.
			var matching = routes.Where(r => r == dirUrl).FirstOrDefault();

			if (matching != null) {
				return true;
			}

			return false;
		}

		/// <summary>
		/// Determines whether the specified reference URL is in route.
		/// </summary>
		/// <param name="state">The state.</param>
		/// <param name="routes">The routes.</param>
		/// <returns></returns>
		internal static bool IsReferenceUrlInRoute (RequestSocketState state, string[] routes) {
			string referenceUrl = state.ReferenceUrl;

			string dirUrl = System.IO.Path.GetDirectoryName(referenceUrl);
			dirUrl = dirUrl.Replace('\\', '/');
			dirUrl = TrimPathSeparator(dirUrl);

			foreach (string r in routes) {
				// The route is put into the pattern unescaped and followed by \b, so "binary" also
				// matches "binary/package" and "binary-x", but not "binaryx".
				System.Text.RegularExpressions.Regex match = new System.Text.RegularExpressions.Regex(string.Format(@"^{0}\b", r));
				if (match.IsMatch(dirUrl)) {
					return true;
				}
			}
			return false;
		}

		internal static string[] FormatRoutes (string[] routes) {
			if (routes == null) {
				return new string[] { };
			}

			// Duplicates are dropped after trimming and lowercasing, so "/Media/" and "media"
			// become one entry.
			string[] formattedRoutes = routes.Select(r => TrimPathSeparator(r)).Distinct().OrderBy(r => r).ToArray();

			// return data
			return formattedRoutes;
		}

		/// <summary>
		/// Gets the HTTP version from the target instruction.
		/// </summary>
		/// <param name="instruction">The instruction.</param>
		/// <returns></returns>
		internal static System.Version GetRequestHttpVersion (string instruction) {
			// default version
			var httpVersion = System.Net.HttpVersion.Version10;

			string httpVersionPattern = @"HTTP/(?<version>[\w.]+)";
			var httpVersionRegex = new System.Text.RegularExpressions.Regex(httpVersionPattern);
			var match = httpVersionRegex.Match(instruction);

			if (match.Success) {
				string versionString = match.Groups["version"].Value;

				if (!string.IsNullOrEmpty(versionString)) {
					// If TryParse fails, it sets httpVersion to null. A bad version such as
					// "HTTP/x" therefore returns null, not 1.0.
					System.Version.TryParse(versionString, out httpVersion);
				}
			}

			// return data
			return httpVersion;
		}

		/// <summary>
		/// Gets the request content range.
		/// </summary>
		/// <param name="requestHeader">The request header.</param>
		/// <param name="startPoint">The start point.</param>
		/// <param name="endPoint">The end point.</param>
		/// <returns></returns>
		internal static bool GetRequestContentRange (string requestHeader, out long? startPoint, out long? endPoint) {
			// Only the first "bytes=start-end" pair is read, so a suffix range such as
			// "bytes=-500" or any later pair does not match. A request with a suffix range is then
			// served as non-ranged.
			string rangePattern = @"Range: bytes=(?<startPoint>\d+)-(?<endPoint>[\d]*)";
			var rangeRegex = new System.Text.RegularExpressions.Regex(rangePattern);
			var match = rangeRegex.Match(requestHeader);

			// The -1 values are only left when the header does not match. A matched header always
			// sets a value or null, and a value too large for a long becomes null.
			startPoint = -1;
			endPoint = -1;

			if (match.Success) {
				string startPointGroup = match.Groups["startPoint"].Value;
				long startPointParsedLong = 0;
				string endPointGroup = match.Groups["endPoint"].Value;
				long endPointParsedLong = 0;

				if (string.IsNullOrEmpty(startPointGroup)) {
					startPoint = null;
				}
				else if (long.TryParse(startPointGroup, out startPointParsedLong)) {
					startPoint = startPointParsedLong;
				}
				else {
					startPoint = null;
				}

				if (string.IsNullOrEmpty(endPointGroup)) {
					endPoint = null;
				}
				else if (long.TryParse(endPointGroup, out endPointParsedLong)) {
					endPoint = endPointParsedLong;
				}
				else {
					endPoint = null;
				}
				return true;
			}
			// return false --- non-partial request
			return false;
		}

		/// <summary>
		/// Gets the name of the file.
		/// </summary>
		/// <param name="referenceUrl">The reference URL.</param>
		/// <returns></returns>
		internal static string GetFileName (string referenceUrl) {
			// The reference URL is resolved against the host base so that an absolute path or a
			// full URL both give just the last path segment without a query string.
			var referenceUrlObj = new System.Uri(defaultBaseUri, referenceUrl);
			string referenceUrlObjAbsolute = referenceUrlObj.AbsolutePath;

			string fileName = System.IO.Path.GetFileName(referenceUrlObjAbsolute);

			// return data
			return fileName;
		}

		/// <summary>
		/// Gets the type of the content.
		/// </summary>
		/// <param name="fileName">Name of the file.</param>
		/// <returns></returns>
		internal static string GetContentType (string fileName) {
			string extension = System.IO.Path.GetExtension(fileName).TrimStart('.').ToLower();

			string contentType;

			// mime type
			switch (extension) {
				case CACHE_TYPE_UNIVERSAL: {
						string cacheType = GetCacheFileType(fileName);

						if (cacheType == CACHE_TYPE_WMV) {
							contentType = HttpWebRequestUtil.CONTENT_TYPE_WMV;
							break;
						}

						// Any other cache type is sent as "video/" plus the lowercased type, for
						// example "video/mp4". It is not checked against the known types.
						contentType = string.Format("video/{0}", cacheType);
						break;
					}

				case CACHE_TYPE_WMV: {
						contentType = HttpWebRequestUtil.CONTENT_TYPE_WMV;
						break;
					}

				case CACHE_TYPE_MP4: {
						contentType = HttpWebRequestUtil.CONTENT_TYPE_MP4;
						break;
					}

				case CACHE_TYPE_AVI: {
						contentType = HttpWebRequestUtil.CONTENT_TYPE_AVI;
						break;
					}

				default: {
						contentType = HttpWebRequestUtil.CONTENT_TYPE_UNKNOW;
						break;
					}
			}

			// return data
			return contentType;
		}

		/// <summary>
		/// Gets the file not found response header.
		/// </summary>
		/// <param name="state">The state.</param>
		/// <param name="serverHeaderContent">The server header content.</param>
		/// <returns></returns>
		internal static string GetFileNotFoundResponseHeader (RequestSocketState state, string serverHeaderContent) {
			// 404 - Not Found
			string text = string.Format("HTTP/1.0 404 Not Found{0}Server: {1}{0}Connection: {2}{0}Content-Type: {3}{0}{0}",
				"\r\n", // RFC 2616 specified the response header requires double CRLF at the end to specify end of response header.
				serverHeaderContent,
				RESPONSE_CONNECTION_CLOSE,
				CONTENT_TYPE_TEXT
			);

			// return data
			return text;
		}

		/// <summary>
		/// Formats the range.
		/// </summary>
		/// <param name="length">The length.</param>
		/// <param name="ranged">if set to <c>true</c> [ranged].</param>
		/// <param name="rangeStart">The range start.</param>
		/// <param name="rangeEnd">The range end.</param>
		/// <param name="startPosition">The start position.</param>
		/// <param name="rangeLength">Length of the range.</param>
		internal static void FormatRange (long length, bool ranged, long? rangeStart, long? rangeEnd, out long startPosition, out long rangeLength) {
			startPosition = 0;
			rangeLength = length;

			if (ranged) {
				if (!rangeStart.HasValue) {
					startPosition = 0;
				}
				else if (rangeStart.Value >= 0) {
					startPosition = rangeStart.Value;
				}
				else {
					startPosition = 0;
				}

				if (!rangeEnd.HasValue) {
					rangeLength = length - startPosition;
					return;
				}
				else if (rangeEnd.Value > 0) {
					// An end past the data is capped at length - start, which is checked here
					// before the range is used.
					rangeLength = rangeEnd.Value - startPosition + 1; //((e.g. start = 0, end = 3 --- total length = 4 bytes)
					// invalid query. request exceed the available buffer length.
					if (startPosition + rangeLength > length) {
						rangeLength = length - startPosition;
						return;
					}
				}
				else {
					rangeLength = length - startPosition;
					return;
				}
			}
			else {
				startPosition = 0;
				rangeLength = length;
				return;
			}
		}

		/// <summary>
		/// Gets the default base URI.
		/// </summary>
		/// <returns></returns>
		private static System.Uri GetDefaultBaseUri () {
			// request ipv4 address; a host without one takes the loopback address (only the paths of
			// URLs resolved against this base are used).
			string baseUriString = ElvaRia.Upload.Components.Net.HostInfoManager.GetDefaultLocalHostUrl();

			var baseUriObj = new System.Uri(baseUriString);

			return baseUriObj;
		}

		/// <summary>
		/// Trims the path separator.
		/// </summary>
		/// <param name="path">The path.</param>
		/// <returns></returns>
		private static string TrimPathSeparator (string path) {
			string trimmed = path;

			if (!string.IsNullOrEmpty(path)) {
				// Both separators are trimmed and the result is lowercased, so routes compare
				// without regard to case.
				trimmed = path.Trim(System.IO.Path.AltDirectorySeparatorChar).Trim(System.IO.Path.DirectorySeparatorChar).ToLower();
			}

			// return data
			return trimmed;
		}

		/// <summary>
		/// check if all cache file the same file type.
		/// </summary>
		/// <param name="fileName">Name of the file.</param>
		/// <returns></returns>
		private static string GetCacheFileType (string fileName) {
			string cacheType = null;

			string cacheFileTypePattern = CACHE_FILE_REGEX_PATTERN;
			var cacheFileTypeRegex = new System.Text.RegularExpressions.Regex(cacheFileTypePattern);
			var cacheTypeMatch = cacheFileTypeRegex.Match(fileName);

			if (cacheTypeMatch.Success) {
				cacheType = cacheTypeMatch.Groups["fileType"].Value;
			}

			// A name that does not match the pattern falls back to WMV, so any ".cache" file gets
			// a media type.
			if (string.IsNullOrEmpty(cacheType)) {
				cacheType = CACHE_TYPE_WMV;
			}
			else {
				cacheType = cacheType.ToLower();
			}

			return cacheType;
		}

		#endregion Methods
	}
}
