using System;
using System.ComponentModel.Design;
using System.Runtime.Serialization.Json;
using System.Security.Principal;
using System.IO;
using System.Net.Sockets;
using System.Text;
using ElvaRia.Library.Components.Models.HttpWebRequests;

namespace ElvaRia.Library.Components.Host.Controllers.HttpWebRequests
{
	/// <summary>
	/// Socket that execute any commands that server received from client
	/// </summary>
	internal abstract class HttpRequestSocketHandlerBase : IDisposable, IServiceProvider, IRequestSocketHandler
	{
		bool disposed;
		ServiceContainer services;

		string serverHeaderContent;
		ElvaRia.Upload.Components.Controller.Database.TemporaryList<ResponseData> cachedResponse;

		/// <summary>
		/// Determine if this socket can handle the request
		/// </summary>
		/// <param name="state">Request information</param>
		/// <returns></returns>
		protected abstract bool CanHandleRequest(RequestSocketState state);

		/// <summary>
		/// Execute specific http request
		/// </summary>
		/// <param name="state">http request informaiton</param>
		/// <returns>whether the command was executed successfully</returns>
		protected abstract ExecutionResult ExecuteCommand(RequestSocketState state);

		#region IDisposable & Virtual Dispose Method
		public void Dispose ()
		{
			Dispose (true);
			GC.SuppressFinalize (this);
		}

		protected virtual void Dispose (bool disposing)
		{
			if (!disposed) {
				try {
					// Failures while disposing the container are swallowed so that disposed is
					// still set. Later calls then do nothing.
					services.Dispose ();
				} catch {
				}
				disposed = true;
			}
		}
		#endregion

		#region IServiceProvider
		object IServiceProvider.GetService (Type serviceType)
		{
			if (services != null) {
				// The ServiceContainer was created with the parent provider, so services it lacks
				// are looked up in the parent.
				return services.GetService (serviceType);
			}
			return null;
		}
		#endregion

		#region IRequestHandler
		/// <summary>
		/// Determine if this socket can handle the request
		/// </summary>
		/// <param name="state">http request data</param>
		/// <returns>whether this socket can handle the request</returns>
		bool IRequestSocketHandler.CanHandle (RequestSocketState state)
		{
			return CanHandleRequest (state);
		}

		/// <summary>
		/// Handle the request back to socket
		/// </summary>
		/// <param name="state">http request data</param>
		void IRequestSocketHandler.Handle (RequestSocketState state)
		{
			ResponseData response = null;
			try {
				// determine cache key
				string cacheKey = GetCacheKey (state);

				// search for cached data
				response = GetCachedResponseData (cacheKey);

				// cache not found, re-run command again
				if (response == null) {
					// execute command
					string responseCode = null;
					// ExecuteCommand may throw. The catch below turns any exception into a 500
					// JSON answer instead of letting it propagate, and the answer is still sent.
					ExecutionResult result = ExecuteCommand (state);

					// determine response code
					if (result.success) {
						// Success maps to 200 and anything else to 500. No other status codes are
						// produced here.
						responseCode = "200 OK";
					} else {
						responseCode = "500 Internal Server Error";
					}

					// prepare response data
					response = GetResponseData (state, responseCode, result);

					// cache this response
					if (result.cacheResult) {
						// The cached entry holds the finished header bytes as well as the body. A
						// cache hit replays the first request's status line, HTTP version and
						// Connection value.
						CacheResponseData (cacheKey, response);
					}
				}
			} catch (Exception error) {
				// send error response

				// prepare response data
				string responseCode = "500 Internal Server Error";
				// Error results keep cacheResult false and skip the caching branch, so a failing
				// request is executed again next time.
				ExecutionResult result = GetExecutionResult (error);

				// prepare response data
				response = GetResponseData (state, responseCode, result);
			}

			// send data
			SendData (state, response);
		}
		#endregion

		#region Constructor & Destructor
		public HttpRequestSocketHandlerBase (IServiceProvider parentProvider)
		{
			// setup service
			services = new ServiceContainer (parentProvider);

			// setup server header content
			serverHeaderContent = HttpWebRequestUtil.GetServerHeaderContent ();

			// setup cache system
			string cacheUID = Guid.NewGuid ().ToString ();
			// This is a virtual call made from the base constructor, so an override runs before
			// the derived constructor body and must not rely on derived fields.
			TimeSpan cacheExpiryTime = GetCacheSlidingExpiryTime ();
			cachedResponse = new ElvaRia.Upload.Components.Controller.Database.TemporaryList<ResponseData> (cacheUID){
				SlidingExpiryTime = cacheExpiryTime,
			};
		}

		~HttpRequestSocketHandlerBase ()
		{
			Dispose (false);
		}
		#endregion
		#region Cache Methods
		/// <summary>
		/// Get cache key for caching the command result
		/// </summary>
		/// <param name="state">command to search for</param>
		/// <returns>cache key</returns>
		protected virtual string GetCacheKey (RequestSocketState state)
		{
			// Requests with the same verb, reference URL and instruction map to the same
			// cache entry. The key has the form "GET : <url>, <instruction>".
			return string.Format ("{0} : {1}, {2}", state.HttpVerb, state.ReferenceUrl, state.InitialData.Instruction);
		}

		protected virtual TimeSpan GetCacheSlidingExpiryTime ()
		{
			// Default sliding expiry of three seconds. Each database handler overrides it with its
			// own window.
			return new TimeSpan (0, 0, 3);
		}
		#endregion

		#region Response Headers
		/// <summary>
		/// Generate a standard http respond header
		/// </summary>
		/// <param name="state">http request data</param>
		/// <param name="responseCode">http response code, e.g. 200 will be success while 500 is error</param>
		/// <param name="result">Body content result</param>
		/// <returns></returns>
		string GetResponseHeader (RequestSocketState state, string responseCode, ExecutionResult result)
		{
			// record the response format
			string  responseFormat = null;
			// check if is a json
			if (result != null && result.bodyObject != null && result.bodyType != null) {
				// json
				responseFormat = "application/json";
			} else {
				// text based html
				responseFormat = "text/html";
			}

			// record connection state
			string connectionState = null;
			// The Connection header mirrors the request's keep-alive flag.
			if (state.KeepAlive) {
				connectionState = "keep-alive";
			} else {
				connectionState = "close";
			}

			// prepare header text
			string responseHeader = string.Format (
				"HTTP/{1} {2}{0}" + "Server: {3}{0}" + "Access-Control-Allow-Origin: *{0}" + "Content-Type: {4}{0}" + "Connection: {5}{0}{0}",
				"\r\n",
				state.ProtocolTypeVersion.ToString (),
				responseCode,
				serverHeaderContent,
				responseFormat,
				connectionState
			);
			return responseHeader;
		}
		#endregion

		#region Response Data
		/// <summary>
		/// Header and body are built separately. The body is JSON only when both bodyType and
		/// bodyObject are set. Otherwise it stays null and the header announces text/html, because
		/// both checks use the same condition.
		/// </summary>
		ResponseData GetResponseData (RequestSocketState state, string responseCode, ExecutionResult result)
		{
			// generate response header
			string headerString = GetResponseHeader (state, responseCode, result);

			// generate response body
			byte[] bodyData = null;
			if (result != null && result.bodyType != null && result.bodyObject != null) {

				// attempt to serialize body data into json with the described body type
				Type type = result.bodyType;
				object obj = result.bodyObject;

				// create serializer
				DataContractJsonSerializer serializer = new DataContractJsonSerializer (type);
				// The serializer is built for the declared bodyType, so bodyType must describe
				// bodyObject.
				using (MemoryStream stream = new MemoryStream ()) {
					// write to data stream
					serializer.WriteObject (stream, obj);

					// get binary data from stream
					bodyData = stream.ToArray ();
				}
			}

			// announce body length before the blank line that ends the header
			int bodyLength = bodyData == null ? 0 : bodyData.Length;
			headerString = headerString.Substring (0, headerString.Length - 2) + "Content-Length: " + bodyLength + "\r\n\r\n";

			// ascii may not handle unicode character
			byte[] headerData = Encoding.ASCII.GetBytes (headerString);

			// compile response data result
			var response = new ResponseData(){
				header = headerData,
				body = bodyData
			};
			return response;
		}

		ExecutionResult GetExecutionResult (Exception error)
		{
			// prepare body data
			var bodyObject = new ResponseBody(){
				Error = error.ToString (),
				Message = string.Format ("Error occurred while executing request . Error: {0}", error.Message)
			};

			var result = new ExecutionResult(){
				bodyObject = bodyObject,
				bodyType = typeof(ResponseBody),
				success = false
			};
			return result;
		}
		#endregion

		#region Response Data Cache Methods
		ResponseData GetCachedResponseData (string key)
		{
			// find item from cache
			ResponseData response = cachedResponse.GetItem (key);

			// return response found
			return response;
		}

		void CacheResponseData (string key, ResponseData data)
		{
			// cache the response
			cachedResponse.SetItem (key, data);
		}
		#endregion
		#region Send Methods
		/// <summary>
		/// Send data to socket
		/// </summary>
		/// <param name="state"></param>
		/// <param name="response"></param>
		void SendData (RequestSocketState state, ResponseData response)
		{
			// get socket
			Socket sender = state.InitialData.Sender;

			// send data to socket
			// send header only
			if (response.body == null || response.body.Length <= 0) {
				// keep-alive doesn't need special flag
				sender.Send (response.header);
			} else {
				// send header and body in order
				// send header
				sender.Send (response.header, SocketFlags.None);

				// send data
				sender.Send (response.body, SocketFlags.None);
			}
		}
		#endregion

		#region Inner Class

		/// <summary>
		/// Command Execution Result
		/// </summary>
		protected class ExecutionResult
		{
			/// <summary>
			/// Whether the result should be cached for faster response
			/// </summary>
			public bool cacheResult;

			/// <summary>
			/// Whether the request is handled successfully
			/// </summary>
			public bool success;

			/// <summary>
			/// Data type of bodyObject
			/// </summary>
			public Type bodyType;

			/// <summary>
			/// Data will be sent to client
			/// </summary>
			public object bodyObject;

			/// <summary>
			/// A bare instance is neither successful nor cacheable and has no body. Handlers must
			/// set these fields explicitly to get a 200 JSON answer.
			/// </summary>
			public ExecutionResult ()
			{
				// clear fields
				cacheResult = false;
				success = false;
				bodyType = null;
				bodyObject = null;
			}
		}

		/// <summary>
		/// Http Response data split in header and body part
		/// </summary>
		class ResponseData
		{
			/// <summary>
			/// Response Header
			/// </summary>
			public byte[] header;
			/// <summary>
			/// Response Body
			/// </summary>
			public byte[] body;
		}
		#endregion
	}
}
