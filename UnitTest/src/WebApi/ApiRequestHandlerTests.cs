/*
 * Tests ApiRequestHandler against a RecordingHost that queues every request and answers with a
 * fixed JSON body and a settable status. One test checks what a request carries: version and
 * application headers with a date-based secret, a gzip body with a SHA-256 hash header, and only
 * the cookies of the handler's own domain. The other checks that an error status comes back as a
 * WebException holding the response.
 */
using System;
using System.Collections.Concurrent;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using BelviTroApi;
using CloudServer;
using Microsoft.VisualStudio.TestTools.UnitTesting;

namespace UnitTest.WebApi
{
	[TestClass]
	public class ApiRequestHandlerTests
	{
		// Keeps each request and answers with the status it is given
		private class RecordingHost : HttpHost
		{
			/// <summary>
			/// Take blocks until the host's thread has recorded the request.
			/// </summary>
			public readonly BlockingCollection<Request> Requests = new BlockingCollection<Request>();
			/// <summary>
			/// Read on every request, so a test sets it before sending.
			/// </summary>
			public int Status = 200;

			public RecordingHost() : base(0) { }

			protected override Response Handle(Request request)
			{
				Requests.Add(request);
				return Response.Json("{\"ok\":true}", Status);
			}
		}

		private static string Sha256(byte[] data)
		{
			return string.Concat(SHA256.Create().ComputeHash(data).Select(b => b.ToString("x2")));
		}

		[TestMethod]
		public void Request_SendsAppHeaders_AGzipBodyWithItsHash_AndTheDomainsCookies()
		{
			using (var host = new RecordingHost())
			{
				ApiRequestHandler handler = ApiRequestHandler.NewInstance(new Cookie("A_T", "token1"), new Cookie("I_T", "ident1"), host.BaseUrl);
				// Request returns the response body as a string.
				Assert.AreEqual("{\"ok\":true}", handler.Request(host.BaseUrl + "/x", "POST", "07", "{\"a\":1}"));

				Request request = host.Requests.Take();
				Assert.AreEqual("07", request.Header("Api-Version"));
				Assert.AreEqual(ApiRequestHandler.APPLICATION_KEY, request.Header("Application-Id"));
				// The hash of APPLICATION_KEY followed by today's date as MM-dd-yyyy.
				Assert.AreEqual(Sha256(Encoding.UTF8.GetBytes(ApiRequestHandler.APPLICATION_KEY + DateTime.Now.ToString("MM-dd-yyyy"))), request.Header("Application-Secret"));
				Assert.AreEqual("gzip", request.Header("Content-Encoding"));
				// The hash covers the compressed bytes as sent, not the JSON text.
				Assert.AreEqual(Sha256(request.Body), request.Header("hash"));
				using (var unzip = new StreamReader(new GZipStream(new MemoryStream(request.Body), CompressionMode.Decompress)))
					Assert.AreEqual("{\"a\":1}", unzip.ReadToEnd());
				Assert.AreEqual("token1", request.Cookie("A_T"));
				Assert.AreEqual("ident1", request.Cookie("I_T"));

				// This handler's cookies belong to another domain and it is given its own
				// application id. With no body, no Content-Encoding header is sent.
				ApiRequestHandler.NewInstance(new Cookie("A_T", "token2"), null, "http://account.elsewhere.example/").Request(host.BaseUrl + "/y", "GET", "01", null, 10000, "other-app", false);
				request = host.Requests.Take();
				Assert.IsNull(request.Cookie("A_T"), "a cookie of another domain stays home");
				Assert.AreEqual("other-app", request.Header("Application-Id"));
				Assert.IsNull(request.Header("Content-Encoding"));
			}
		}

		[TestMethod]
		public void Request_ThrowsTheServersErrorAnswer()
		{
			using (var host = new RecordingHost { Status = 401 })
			{
				// With a 401 status the call throws, and the exception's Response keeps the
				// status.
				var error = Assert.ThrowsException<WebException>(() => ApiRequestHandler.CleanInstance.Request(host.BaseUrl + "/z", "GET", "01", null));
				Assert.AreEqual(HttpStatusCode.Unauthorized, ((HttpWebResponse)error.Response).StatusCode);
			}
		}
	}
}
