using System;
using System.ComponentModel.Design;
using System.Linq;
using ElvaRia.Library.Components.Models.HttpWebRequests;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.Components.Host.Controllers.HttpWebRequests
{
	/// <summary>
	/// Process any command for category database data
	/// </summary>
	internal class HttpDatabaseCategorySocketHandler : HttpRequestSocketHandlerBase
	{
		string[] routes;

		#region Request Handling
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
			// One-minute sliding expiry. All three category lookups mark their results as
			// cacheable.
			return new TimeSpan (0, 1, 0);
		}

		protected override ExecutionResult ExecuteCommand (RequestSocketState state)
		{
			// get url
			string url = state.ReferenceUrl;

			// validate id
			int id = DatabaseCategoryQuery.ParseIdQuery (url);

			// check for context search
			string contextType = DatabaseCategoryQuery.ParseContextQuery (url);

			// search by context
			ExecutionResult result = null;
			// The context "childCategory" lists child categories, and "childRecord" lists child
			// videos. Any other value, including none, returns the single category.
			switch (contextType) {
			case "childCategory":
				result = GetChildCategories (state);
				break;

			case "childRecord":
				result = GetChildRecords (state);
				break;

			default:
				// get single category information
				result = GetCategory (state);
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

		public HttpDatabaseCategorySocketHandler (IServiceProvider parentProvider) : base (parentProvider)
		{
			// Default route. Assigning Routes replaces it with a formatted list.
			routes = new string[]{
				"database/category"
			};
		}

		~HttpDatabaseCategorySocketHandler()
		{
			Dispose (false);
		}

		#region Database Handling Methods
		/// <summary>
		/// Get category contents based on the url provided
		/// </summary>
		/// <param name="state"></param>
		/// <returns></returns>
		ExecutionResult GetCategory (RequestSocketState state)
		{
			// get url
			string url = state.ReferenceUrl;

			// validate id
			int id = DatabaseCategoryQuery.ParseIdQuery (url);

			// service
			ILibraryDataReader library = this.GetService<ILibraryDataReader>();

			// get category
			LibraryCategoryData rawResult = library.GetCategory (id);

			// when category not foud, error
			if (rawResult == null) {
				// A missing category becomes a 500 JSON error. Unlike record and chapter lookups,
				// the id is passed on without a positive check.
				throw new Exception (string.Format ("Category {0} was not found.", id));
			}

			// conver to database compatible result
			var result = LibraryDataConverter.ConvertToDatabaseCategoryResult (rawResult);

			// prepare response
			var response = new ExecutionResult(){
				bodyObject = result,
				bodyType = typeof(DatabaseCategoryResult),
				cacheResult = true,
				success = true
			};

			return response;
		}

		/// <summary>
		/// Get child category contents based on the url provided
		/// </summary>
		/// <param name="state"></param>
		/// <returns></returns>
		ExecutionResult GetChildCategories (RequestSocketState state)
		{
			// get url
			string url = state.ReferenceUrl;

			// validate id
			int id = DatabaseCategoryQuery.ParseIdQuery (url);

			// service
			ILibraryDataReader library = this.GetService<ILibraryDataReader>();

			// get category
			LibraryCategoryData[] rawResult = library.GetChildCategories (id);

			// conver to database compatible result
			var childCategories = LibraryDataConverter.ConvertToDatabaseCategoryResultArray (rawResult);

			// result
			var result = new DatabaseCategoryResult(){
				ChildCategories = childCategories,
				Id = id
			};

			// prepare response
			var response = new ExecutionResult(){
				bodyObject = result,
				bodyType = typeof(DatabaseCategoryResult),
				cacheResult = true,
				success = true
			};

			// Only Id and ChildCategories are filled. The other members keep their defaults in the
			// JSON.
			return response;
		}

		/// <summary>
		/// Get child record contents based on the url provided
		/// </summary>
		/// <param name="state"></param>
		/// <returns></returns>
		ExecutionResult GetChildRecords (RequestSocketState state)
		{
			// get url
			string url = state.ReferenceUrl;

			// validate id
			int id = DatabaseCategoryQuery.ParseIdQuery (url);

			// determine type
			string type = DatabaseCategoryQuery.ParseTypeQuery (url);

			// validate type
			if (string.IsNullOrEmpty (type)) {
				// A type query is required for child records, and an absent or empty one becomes a
				// 500 error.
				throw new ArgumentException ("type cannot be null or empty.");
			}

			// only accept video
			if (type != "video") {
				// The comparison is ordinal and case-sensitive, so only the exact text "video"
				// passes.
				throw new ArgumentException ("only accept video type.");
			}

			// selected video auxiliaryObjectType
			int videoObjectType = 1;

			// service
			ILibraryDataReader library = this.GetService<ILibraryDataReader> ();

			// get category
			LibraryRecordData[] rawResult = library.GetChildRecords (id);

			// conver to database compatible result
			DatabaseRecordResult[] records = LibraryDataConverter.ConvertToDatabaseResultResultArray (rawResult);
			// select only video
			records = records.Where (rr=> rr.ObjectType == videoObjectType).ToArray ();

			// prepare result
			var result = new DatabaseCategoryResult(){
				ChildRecords = records,
				Id = id
			};

			// prepare response
			var response = new ExecutionResult(){
				bodyObject = result,
				bodyType = typeof(DatabaseCategoryResult),
				cacheResult = true,
				success = true
			};

			// ChildRecords keeps only converted records whose ObjectType equals 1. Children with
			// types 1, 2 and 1 give two records, and an empty list is still a successful, cached
			// answer.
			return response;
		}
		#endregion
	}
}
