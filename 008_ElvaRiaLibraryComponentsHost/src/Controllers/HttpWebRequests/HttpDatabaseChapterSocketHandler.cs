using System;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components;
using ElvaRia.Library.Components.Models.HttpWebRequests;

namespace ElvaRia.Library.Components.Host.Controllers.HttpWebRequests
{
	/// <summary>
	/// Process any command for chapter database data
	/// </summary>
	internal class HttpDatabaseChapterSocketHandler : HttpRequestSocketHandlerBase
	{
		string[] routes;

		#region Request Handling
		/// <summary>
		/// Accepts only a non-null state for a GET over HTTP whose reference URL exactly matches a
		/// configured route. Anything else returns false instead of throwing.
		/// </summary>
		protected override bool CanHandleRequest (RequestSocketState state)
		{
			// validate request
			if (state == null) return false;

			// only accept GET request only
			if (state.HttpVerb != RequestSocketState.HttpVerbs.GET) return false;

			// only accept http request only
			if (state.ProtocolType != RequestSocketState.ProtocolTypes.Http) return false;

			// route doesn't match
			if (!HttpWebRequestUtil.IsReferenceUrlInRouteExact (state, routes)) {
				return false;
			}

			return true;
		}

		protected override TimeSpan GetCacheSlidingExpiryTime ()
		{
			// Ten-second sliding expiry. It applies only to results flagged cacheResult, and
			// GetChapter leaves that flag false.
			return new TimeSpan (0, 0, 10);
		}

		protected override ExecutionResult ExecuteCommand (RequestSocketState state)
		{
			// get url
			string url = state.ReferenceUrl;

			// check for context search
			string contextType = DatabaseChapterQuery.ParseContextQuery (url);

			// search for single chapter
			ExecutionResult result = null;
			{
				// search for chapter
				result = GetChapter (state);
			}
			return result;
		}
		#endregion

		public string[] Routes {
			set {
				if (routes != value) {
					// Assigned routes are passed through FormatRoutes, and assigning the same
					// array instance is ignored. The constructor default is stored as written.
					routes = HttpWebRequestUtil.FormatRoutes (value);
				}
			}
			get {
				return routes;
			}
		}

		public HttpDatabaseChapterSocketHandler (IServiceProvider parentProvider) : base (parentProvider)
		{
			routes = new string[]{
				"database/chapter"
			};
		}

		~HttpDatabaseChapterSocketHandler()
		{
			Dispose (false);
		}

		#region Database Handling Methods

		/// <summary>
		/// Get chapter contents based on the url provided
		/// </summary>
		/// <param name="state"></param>
		/// <returns></returns>
		ExecutionResult GetChapter (RequestSocketState state)
		{
			// get url
			string url = state.ReferenceUrl;

			// get id
			int id = DatabaseRecordQuery.ParseIdQuery (url);

			// if id is invalid, throw error
			if (id <= 0) {
				// Zero and negative ids are rejected before the library is queried. The base
				// handler sends the exception back as a 500 JSON error.
				throw new ArgumentException ("Chapter ID must be greater than 0.");
			}

			// service
			ILibraryDataReader library = this.GetService<ILibraryDataReader> ();

			// get chapter
			LibraryChapterData rawResult = library.GetChapter (id);

			// when chapter not found, return error
			if (rawResult == null) {
				// The base handler maps every exception to 500, so a missing chapter is reported
				// as a 500 error.
				throw new Exception (string.Format ("Chapter {0} was not found.", id));
			}

			// conver to database compatible result
			var result = LibraryDataConverter.ConvertToDatabaseChapterResult (rawResult);

			// prepare response
			var response = new ExecutionResult(){
				bodyObject = result,
				bodyType = typeof(DatabaseChapterResult),
				cacheResult = false,
				success = true
			};

			return response;
		}
		#endregion
	}
}
