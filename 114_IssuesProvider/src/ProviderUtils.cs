/*
 * Sends authenticated HTTP requests to a service whose base address is found at startup through a
 * discovery lookup, and logs nested call scopes. Initialise must run first: it starts the lookups
 * that fill ServiceUrl and ImsUrl and stores the host provider. The provider's token is cached in
 * _token, and that cache is cleared on sign-in changes and on 500 or 401 replies. Every request
 * builds its address from ServiceUrl through RequestStringForRepository and adds the cached token.
 * Plain requests go through SendRequestWithString, while multipart posts and resumable chunked
 * uploads use HttpClient. ScopesLogger writes an indented enter line and exit line per scope,
 * sharing a per-thread depth counter.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading.Tasks;
using System.Web.Script.Serialization;
using System.Windows;
using System.Windows.Controls;

using System.Windows.Media.Imaging;

namespace IssuesProvider
{
	class ProviderUtils
	{
		/// <summary>
		/// Inserted between the service address and the repository name when a repository is given.
		/// </summary>
		private const string repositoriesPath = "/sv1.2/Repositories/";

		/// <summary>
		/// Cached token; null means it is fetched again on next use.
		/// </summary>
		private static string _token = null;
		/// <summary>
		/// Host services used for tokens and logging; set by Initialise and also read by
		/// ScopesLogger, so logging is skipped while it is still null.
		/// </summary>
		internal static IClientServices _sessionProvider;
		
		/// <summary>
		/// Pending discovery lookups; reading Result blocks until the address arrives and yields
		/// null if the lookup failed.
		/// </summary>
		public static Task<Uri> ServiceUrl { get; set; }
		public static Task<Uri> ImsUrl { get; set; }
		private static string _userAgent = null;

		/// <summary>
		/// Fetches the token once per cache lifetime for the resolved service address; this blocks
		/// on ServiceUrl and needs Initialise to have run.
		/// </summary>
		private static string Token
		{
			get
			{
				if (_token == null)
					_token = _sessionProvider.GetToken(ServiceUrl.Result.ToString());
				return _token;
			}
		}

		/// <summary>
		/// Built once from the assembly version and reused for every request.
		/// </summary>
		private static string UserAgent
		{
			get
			{
				if (_userAgent == null)
				{
					var version = typeof(ProviderUtils).Assembly.GetName().Version;
					_userAgent = string.Format("Revit Integration {0}", version);
				}
				return _userAgent;
			}
		}

		private static System.Windows.Application _app;

		/// <summary>
		/// Reuses the running WPF application, or creates one on first use when none exists.
		/// </summary>
		internal static System.Windows.Application CurrentApp
		{
			get
			{
				if (null == _app)
					_app = System.Windows.Application.Current == null ? new System.Windows.Application() : System.Windows.Application.Current;
				return _app;
			}
		}

		// The service-discovery address; the setting IRS_BUDDI_URL (environment) points it elsewhere.
		private static string BuddiUrl => Environment.GetEnvironmentVariable("IRS_BUDDI_URL") ?? "https://buddi.example";

		/// <summary>
		/// Runs the lookup on a worker task; the reply is JSON whose result map should hold a url
		/// string. A missing stream, a missing or non-string url, or a web error yields a null Uri,
		/// and web errors are logged when a provider is set.
		/// </summary>
		private static Task<Uri> GetUriByBuddi(string buddiRequest)
		{
			return Task.Factory.StartNew<Uri>(() =>
			{
				HttpWebRequest request = (HttpWebRequest)HttpWebRequest.Create(buddiRequest);
				request.Method = "GET";
				request.UserAgent = UserAgent;
				request.ContentType = "application/json";
				HttpWebResponse webResponse;
				try
				{
					webResponse = (HttpWebResponse)request.GetResponse();
					using (Stream stream = webResponse.GetResponseStream())
					{
						if (stream == null)
						{
							return null;
						}
						using (StreamReader sr = new StreamReader(stream))
						{
							string strResponse = sr.ReadToEnd();
							JavaScriptSerializer j = new JavaScriptSerializer();
							ServiceResponse response = j.Deserialize<ServiceResponse>(strResponse);
							object url = null;
							if (response != null)
								response.result.TryGetValue("url", out url);
							if (url is string)
								return new System.Uri(url as string);
						}
					}
				}
				catch (WebException ex)
				{
					webResponse = (HttpWebResponse)ex.Response;
					if (null != _sessionProvider)
						_sessionProvider.LogMessage("Cannot obtain service adresses", LogSeverity.Error, false, ex);
				}
				return null;
			});
		}

		/// <summary>
		/// Part of initialisation
		/// with setting url location
		/// </summary>
		/// <param name="buddyCode">geo region for services call</param>
		/// <param name="provider">Host impliment inteface of session provider</param>
		public static void Initialise(int? buddyCode, IClientServices provider)
		{
			// Both lookups start at once without waiting; a null code leaves the region empty,
			// while code 7 gives region=7.
			ServiceUrl = GetUriByBuddi($"{BuddiUrl}/WebService/GetUrl?url=Forms.WSGService&region={(buddyCode.HasValue ? buddyCode.ToString() : "")}");
			ImsUrl = GetUriByBuddi($"{BuddiUrl}/webservice/getUrl?url=1351&region={(buddyCode.HasValue ? buddyCode.ToString() : "")}");
			_sessionProvider = provider;
			// Signing in or out clears the cached token so the next request fetches a fresh one.
			_sessionProvider.SignInStatusChanged += (o, e) => _token = null;
		}

		public static IsrResponse SendRequest(string repository, string method, string url, string stringData = null, Hashtable extraHeaders = null, bool isBytes = false, bool isImage = false)
		{
			return SendRequestWithString(repository, method, url, stringData, extraHeaders, isBytes, isImage);
		}

		/// <summary>
		/// Copies the stream into memory in 4 KB reads until a read returns zero; the copy is left
		/// positioned at its end, so callers seek back before reading it.
		/// </summary>
		private static MemoryStream GetStreamCopy(Stream stream)
		{
			var buffer = new byte[4096];
			var cacheStream = new MemoryStream();
			int count = 0;
			do
			{
				count = stream.Read(buffer, 0, buffer.Length);
				cacheStream.Write(buffer, 0, count);
			} while (count != 0);
			return cacheStream;
		}

		/// <summary>
		/// With service address S, repository "r" and url "/x", this gives S +
		/// "/sv1.2/Repositories/" + "r" + "/x"; with no repository it gives S + "/x".
		/// </summary>
		private static string RequestStringForRepository(string repository, string url) 
		{
			var requestString = ServiceUrl.Result.ToString();
			if (!string.IsNullOrEmpty(repository))
				requestString += repositoriesPath + repository + url;
			else
				requestString += url;
			return requestString;
		}

		/// <summary>
		/// Sends one request and wraps the status, the SkipToken and ETag headers, and the body as
		/// text, raw bytes or a frozen bitmap.
		/// </summary>
		public static IsrResponse SendRequestWithString(string repository, string method, string url, string stringData, Hashtable extraHeaders = null, bool isBytes = false, bool isImage = false)
		{
			var requestString = RequestStringForRepository(repository, url);
			HttpWebRequest request = (HttpWebRequest)HttpWebRequest.Create(requestString);
			request.Method = method;
			request.UserAgent = UserAgent;
			request.ContentType = "application/json";
			request.Headers.Add("Authorization", "Token " + Token);
			if (extraHeaders != null)
			{
				foreach (var key in extraHeaders.Keys)
				{
					// These three headers are already set from fixed values above, so copies from
					// the caller are skipped.
					if (key as string == "User-Agent" || key as string == "Content-Type" || key as string == "Authorization")
					{
						continue;
					}
					request.Headers.Add((string)key, (string)extraHeaders[key]);
				}
			}
			request.Accept = "*/*";
			// The body is written before GetResponse; a null stringData sends no body.
			if (stringData != null)
			{
				Stream requestStream = request.GetRequestStream();
				using (StreamWriter sr = new StreamWriter(requestStream))
				{
					sr.Write(stringData);
				}
			}

			HttpWebResponse response;
			try
			{
				response = (HttpWebResponse)request.GetResponse();
			}
			catch (WebException we)
			{
				// Error statuses still carry a response, which is then read like a success; only a
				// missing response ends early, mapped to 408 for a timeout and to 500 otherwise.
				response = we.Response as HttpWebResponse;
				if (null == response)
					return new IsrResponse() { StatusCode = we.Status == WebExceptionStatus.Timeout ? System.Net.HttpStatusCode.RequestTimeout : System.Net.HttpStatusCode.InternalServerError };
				if (null != _sessionProvider)
					_sessionProvider.LogMessage("Request failed:" + response.StatusCode, LogSeverity.Error, false, we);
				// These statuses clear the cached token so the next request asks the provider
				// again.
				if (response.StatusCode == System.Net.HttpStatusCode.InternalServerError || response.StatusCode == System.Net.HttpStatusCode.Unauthorized)
					_token = null;
			}

			var res = new IsrResponse() { StatusCode = response.StatusCode, SkipToken = response.Headers["SkipToken"], ETag = response.Headers["ETag"] };

			using (Stream receiveStream = response.GetResponseStream())
			{
				if (isBytes)
				{
					try
					{
						using (var ms = GetStreamCopy(receiveStream))
						{
							ms.Seek(0, SeekOrigin.Begin);
							// OnLoad decodes the whole image before the memory stream is disposed,
							// and Freeze lets the bitmap be used from other threads.
							if (isImage)
							{
								BitmapImage bitmap = new BitmapImage();
								bitmap.BeginInit();
								bitmap.StreamSource = ms;
								bitmap.CacheOption = BitmapCacheOption.OnLoad;
								bitmap.EndInit();
								bitmap.Freeze();
								res.Image = bitmap;
							}
							else
								res.File = ms.ToArray();
						}
					}
					catch (Exception ex)
					{
						res.Image = null;
						res.File = null;
						if (null != _sessionProvider)
							_sessionProvider.LogMessage("Cant get responce stream", LogSeverity.Error, false, ex);
					}
				}
				else
				{
					try
					{
						using (StreamReader readStream = new StreamReader(receiveStream))
						{
							// The text is already read, so the task is completed at once.
							res.ResponseString = Task.FromResult(readStream.ReadToEnd());
						}
					}
					catch (Exception ex)
					{
						res.ResponseString = null;
						if (null != _sessionProvider)
							_sessionProvider.LogMessage("Cant get responce stream", LogSeverity.Error, false, ex);
					}
				}
			}
			return res;
		}

		/// <summary>
		/// Posts a multipart body holding the JSON part named instance.json and the file text under
		/// its own name; the reply text is returned as the task from ReadAsStringAsync.
		/// </summary>
		public static IsrResponse PostRequestWithFile(string repository, string method, string url, string data, string filename, string fileContent)
		{
			using (var httpClient = new System.Net.Http.HttpClient())
			using (var multipartFormDataContent = new System.Net.Http.MultipartFormDataContent())
			{
				httpClient.DefaultRequestHeaders.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Token", Token);
				var stringContent = new System.Net.Http.StringContent(data);
				stringContent.Headers.ContentType = new System.Net.Http.Headers.MediaTypeHeaderValue("application/json");
				multipartFormDataContent.Add(stringContent, "instance.json", "instance.json");
				var stringContent2 = new System.Net.Http.StringContent(fileContent);
				multipartFormDataContent.Add(stringContent2, filename, filename);

				var requestString = RequestStringForRepository(repository, url);
				var httpResponseMessage = httpClient.PostAsync(requestString, multipartFormDataContent).Result;
				return new IsrResponse() { StatusCode = httpResponseMessage.StatusCode, ResponseString = httpResponseMessage.Content.ReadAsStringAsync() };
			}
		}

		public static IsrResponse SendChunkedFileRequest(string repository, string method, string url, string filename, string fileContent)
		{
			// Text content is sent as its UTF-8 bytes.
			return SendChunkedFileRequest(repository, method, url, filename, Encoding.UTF8.GetBytes(fileContent));
		}

		public static IsrResponse SendChunkedFileRequest(string repository, string method, string url, string filename, byte[] fileContent)
		{
			try
			{
				using (var stream = new MemoryStream(fileContent))
				{
					System.Net.Http.HttpResponseMessage httpResp;
					do
					{
						using (var httpClient = new System.Net.Http.HttpClient())
						{
							httpClient.DefaultRequestHeaders.Add("Authorization", "Token " + Token);
							
							var requestUri = new Uri(RequestStringForRepository(repository, url));
							System.Net.Http.HttpContent httpContent = new System.Net.Http.StringContent("");

							httpContent.Headers.ContentDisposition = new System.Net.Http.Headers.ContentDispositionHeaderValue("attachment");
							httpContent.Headers.ContentDisposition.FileName = filename;
							httpContent.Headers.Add("Content-Range", string.Format("bytes */{0}", stream.Length));
							httpResp = httpClient.PutAsync(requestUri, httpContent).Result;
							// Any status other than 308 ends the upload at once, for example when
							// the file is already complete or the request fails.
							if ((int)httpResp.StatusCode != 308)
							{
								break;
							}

							var buffer = new byte[32768];
							// Each 308 reply's Range header gives the last stored byte; the next
							// chunk of up to 32768 bytes starts one past it, or at zero when the
							// header is absent. For example, "bytes=0-32767" on a 100000-byte file
							// resumes at 32768 and sends bytes 32768-65535.
							while ((int)httpResp.StatusCode == 308)
							{
								long pos = 0;
								if (httpResp.Headers.Contains("Range"))
								{
									var rangeValue = httpResp.Headers.GetValues("Range").First();
									var range = System.Net.Http.Headers.RangeHeaderValue.Parse(rangeValue);
									pos = range.Ranges.First().To.Value + 1;
								}
								stream.Position = pos;
								var byteRead = stream.Read(buffer, 0, 32768);
								httpContent = new System.Net.Http.ByteArrayContent(buffer, 0, byteRead);
								httpContent.Headers.ContentRange = new System.Net.Http.Headers.ContentRangeHeaderValue(pos, pos + byteRead - 1, stream.Length);
								// Each chunk is tied to the ETag of the last reply; a 412 reply
								// restarts the whole exchange from the status query.
								httpClient.DefaultRequestHeaders.IfMatch.Clear();
								httpClient.DefaultRequestHeaders.IfMatch.Add(httpResp.Headers.ETag);
								httpResp = httpClient.PutAsync(requestUri, httpContent).Result;
							}
						}
					} while (httpResp.StatusCode == System.Net.HttpStatusCode.PreconditionFailed);

					// Only a 200 reply carries its body text; other statuses return just the code.
					var response = new IsrResponse() { StatusCode = httpResp.StatusCode };
					if (httpResp.StatusCode == System.Net.HttpStatusCode.OK)
						response.ResponseString = httpResp.Content.ReadAsStringAsync();
					return response;
				}
			}
			catch (AggregateException ex)
			{
				if (null != _sessionProvider)
					_sessionProvider.LogMessage("File upload failed", LogSeverity.Error, false, ex);
				return null;
			}
		}
	}


	/// <summary>
	/// Logs entry on creation and exit on Dispose, for use in a using block around a method body.
	/// </summary>
	public class ScopesLogger : IDisposable
	{
		readonly string _where;

		public ScopesLogger()
		{
			// Frame 1 is the method that created this logger; without it nothing is logged and
			// Dispose does nothing.
			var stack = new StackTrace();
			if (stack.FrameCount < 2)
				return;
			var frame = stack.GetFrame(1);
			var method = frame.GetMethod();
			if (null == method)
				return;
			if (method.DeclaringType != null)
				_where = method.DeclaringType.Name;
			// When the method has no declaring type, the name becomes ".Method".
			_where += ".";
			_where += method.Name;
			if (null != ProviderUtils._sessionProvider)
				ProviderUtils._sessionProvider.LogMessage(new string(' ', level) + "->" + _where);
			// Depth rises after the entry line and Dispose logs before lowering it, so each exit
			// line is indented one space deeper than its entry line.
			level++;
		}

		public void Dispose()
		{
			if (!string.IsNullOrEmpty(_where))
			{
				if (null != ProviderUtils._sessionProvider)
					ProviderUtils._sessionProvider.LogMessage(new string(' ', level) + "<-" + _where);
				level--;
			}
		}

		/// <summary>
		/// Each thread keeps its own depth, so scopes on different threads don't shift each other's
		/// indentation.
		/// </summary>
		[ThreadStatic]
		static int level = 0;
	}

	/// <summary>
	/// Host window handle, logging and message boxes.
	/// </summary>
	public interface IMessageProvider
	{
		IntPtr MainWindow { get; }
		void LogMessage(string message, LogSeverity severity = LogSeverity.Info, bool userVisible = false, Exception ex = null);
		MessageBoxResult MsgBox(string message, string caption, MessageBoxButton btn = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Error);
	}

	/// <summary>
	/// Token source per address, current user details and a sign-in change event.
	/// </summary>
	public interface ISessionProvider
	{
		string GetToken(string party);
		string CurrentUserName { get; }
		string CurrentUserDisplay { get; }
		event EventHandler<SignInStatusChangedEventArgs> SignInStatusChanged;
	}

	public enum LogSeverity { Info, Warning, Error };
}
