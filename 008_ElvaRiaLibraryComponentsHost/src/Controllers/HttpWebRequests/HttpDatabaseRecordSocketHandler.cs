using System;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components;
using ElvaRia.Library.Components.Models.HttpWebRequests;

namespace ElvaRia.Library.Components.Host.Controllers.HttpWebRequests
{
	/// <summary>
	/// Process any command for record database data
	/// </summary>
	internal class HttpDatabaseRecordSocketHandler : HttpRequestSocketHandlerBase
	{
		string[] routes;

		#region Request Handling
		/// <summary>
		/// Same gate as the other database handlers: GET over HTTP with an exact route match, and a
		/// null state is rejected.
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
			// One-minute sliding expiry. Only the chapters context marks its result as cacheable.
			return new TimeSpan (0, 1, 0);
		}

		protected override ExecutionResult ExecuteCommand (RequestSocketState state)
		{
			// get url
			string url = state.ReferenceUrl;

			// check for context search
			string contextType = DatabaseRecordQuery.ParseContextQuery (url);

			// search by context
			ExecutionResult result = null;
			// The context "chapters" returns the record's child chapters. Any other value,
			// including none, returns the record itself.
			switch (contextType) {
			case "chapters":
				result = GetRecordChapters (state);
				break;
			default:
				result = GetRecord (state);
				break;
			}

			return result;
		}
		#endregion

		public string[] Routes {
			set {
				if (routes != value) {
					routes = HttpWebRequestUtil.FormatRoutes (value);
				}
			}
			get {
				return routes;
			}
		}

		public HttpDatabaseRecordSocketHandler (IServiceProvider parentProvider) : base (parentProvider)
		{
			routes = new string[]{
				"database/record"
			};
		}

		~HttpDatabaseRecordSocketHandler()
		{
			Dispose (false);
		}

		#region Database Handling Methods

		/// <summary>
		/// Get record contents based on the url provided
		/// </summary>
		/// <param name="state"></param>
		/// <returns></returns>
		ExecutionResult GetRecord (RequestSocketState state)
		{
			// get url
			string url = state.ReferenceUrl;

			// get id
			int id = DatabaseRecordQuery.ParseIdQuery (url);

			// if id is invalid, throw error
			if (id <= 0) {
				// Zero and negative ids are rejected before any library access and come back as a
				// 500 JSON error.
				throw new ArgumentException ("Record ID must be greater than 0.");
			}

			// service
			ILibraryDataReader library = this.GetService<ILibraryDataReader> ();

			// get record
			LibraryRecordData rawResult = library.GetRecord (id);

			// when record not found, return error
			if (rawResult == null) {
				// A missing record is reported as a 500 error. This result is not cached, so every
				// request reads the library again.
				throw new Exception (string.Format ("Record {0} was not found.", id));
			}

			// conver to database compatible result
			var result = LibraryDataConverter.ConvertToDatabaseRecordResult (rawResult);

			// prepare response
			var response = new ExecutionResult(){
				bodyObject = result,
				bodyType = typeof(DatabaseRecordResult),
				cacheResult = false,
				success = true
			};

			return response;
		}

		/// <summary>
		/// Get record chapter infomration based on the url provided
		/// </summary>
		/// <param name="state"></param>
		/// <returns></returns>
		ExecutionResult GetRecordChapters (RequestSocketState state)
		{
			// get url
			string url = state.ReferenceUrl;

			// get id
			int id = DatabaseRecordQuery.ParseIdQuery (url);

			// validate id
			if (id <= 0) {
				// Same positive-id rule as GetRecord.
				throw new ArgumentException ("Record ID must be greater than 0.");
			}

			// get service
			ILibraryDataReader library = this.GetService<ILibraryDataReader> ();

			// get data
			LibraryChapterData[] rawResult = library.GetChildChapters (id);

			// conver to database compatible result
			var chapters = LibraryDataConverter.ConvertToDatabaseChapterResultArray (rawResult);

			// prepare result
			var result = new DatabaseRecordResult(){
				Chapters = chapters,
				Id = id
			};

			// prepare response
			var response = new ExecutionResult(){
				bodyObject = result,
				bodyType = typeof(DatabaseRecordResult),
				cacheResult = true,
				success = true
			};

			// The chapter list is returned without checking that the record exists. It is wrapped
			// in a DatabaseRecordResult that fills only Id and Chapters, and it is cached under
			// the one-minute window.
			return response;
		}
		#endregion
	}
}
