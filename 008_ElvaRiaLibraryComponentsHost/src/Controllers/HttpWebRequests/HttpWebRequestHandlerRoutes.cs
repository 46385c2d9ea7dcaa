namespace ElvaRia.Library.Components.Host.Controllers.HttpWebRequests {
	internal class HttpWebRequestHandlerRoutes {
		/// <summary>
		/// The root url path for handling all request for binary files.
		/// </summary>
		public const string BINARY = "binary";

		/// <summary>
		/// The url path for api for binary deletion.
		/// </summary>
		public const string BINARY_DELETION = "binary/delete";

		/// <summary>
		/// The url path for api for binary package.
		/// </summary>
		public const string PACKAGE = "binary/package";

		/// <summary>
		/// These are the route keys for database API requests, grouped by the kind of entry.
		/// </summary>
		public const string DATABASE = "database";
		public const string DATABASE_CATEGORY = "database/category";
		public const string DATABASE_RECORD = "database/record";
		public const string DATABASE_CHAPTER = "database/chapter";

		/// <summary>
		/// This is the route for the locally cached media files served to the player.
		/// </summary>
		public const string LOCAL_CACHE = "media";
	}
}
