// Part of the IIS stand-in: one ASP.NET application (Mono's System.Web) hosted in its own
// AppDomain, fed with the requests the HTTP listener receives.
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Web;
using System.Web.Hosting;

namespace IIS
{
	/// <summary>Lives in the application's AppDomain and runs one request at a time through ASP.NET.</summary>
	public class AspNetHost : MarshalByRefObject
	{
		public override object InitializeLifetimeService() { return null; }

		public byte[] Process(string verb, string page, string query, string[][] headers, byte[] body,
			string remoteAddress, out int status, out string[][] responseHeaders)
		{
			WorkerRequest wr = new WorkerRequest(page, query, verb, headers, body, remoteAddress);
			HttpRuntime.ProcessRequest(wr);
			wr.Done.WaitOne(600000);
			status = wr.Status;
			responseHeaders = wr.ResponseHeaders.ToArray();
			return wr.Output.ToArray();
		}

		/// <summary>Ends the application (app pool recycle): ASP.NET unloads its AppDomain.</summary>
		public void Unload()
		{
			HttpRuntime.UnloadAppDomain();
		}
	}

	internal class WorkerRequest : SimpleWorkerRequest
	{
		private string verb;
		private string[][] headers;
		private byte[] body;
		private string remote;
		internal int Status = 200;
		internal List<string[]> ResponseHeaders = new List<string[]>();
		internal MemoryStream Output = new MemoryStream();
		internal ManualResetEvent Done = new ManualResetEvent(false);

		internal WorkerRequest(string page, string query, string verb, string[][] headers, byte[] body, string remote)
			: base(page, query, new StringWriter())
		{
			this.verb = verb;
			this.headers = headers;
			this.body = body;
			this.remote = remote;
		}

		/// <summary>
		/// SimpleWorkerRequest itself always reports GET and the loopback address; these two return
		/// the verb and remote address of the received request instead.
		/// </summary>
		public override string GetHttpVerbName() { return verb; }

		public override string GetRemoteAddress() { return remote; }

		public override string GetKnownRequestHeader(int index)
		{
			return GetUnknownRequestHeader(GetKnownRequestHeaderName(index));
		}

		public override string GetUnknownRequestHeader(string name)
		{
			foreach (string[] h in headers)
				if (string.Equals(h[0], name, StringComparison.OrdinalIgnoreCase)) return h[1];
			return null;
		}

		public override string[][] GetUnknownRequestHeaders()
		{
			List<string[]> l = new List<string[]>();
			foreach (string[] h in headers)
				if (GetKnownRequestHeaderIndex(h[0]) < 0) l.Add(h);
			return l.ToArray();
		}

		public override byte[] GetPreloadedEntityBody() { return body; }

		public override bool IsEntireEntityBodyIsPreloaded() { return true; }

		public override int ReadEntityBody(byte[] buffer, int size) { return 0; }

		public override void SendStatus(int statusCode, string statusDescription) { Status = statusCode; }

		public override void SendKnownResponseHeader(int index, string value)
		{
			ResponseHeaders.Add(new string[] { GetKnownResponseHeaderName(index), value });
		}

		public override void SendUnknownResponseHeader(string name, string value)
		{
			ResponseHeaders.Add(new string[] { name, value });
		}

		/// <summary>
		/// SimpleWorkerRequest writes the response as text to its TextWriter, but here the bytes go
		/// to Output. The StringWriter given to the base constructor therefore stays empty, and
		/// Process returns the raw bytes.
		/// </summary>
		public override void SendResponseFromMemory(byte[] data, int length) { Output.Write(data, 0, length); }

		public override void FlushResponse(bool finalFlush) { }

		public override void EndOfRequest() { Done.Set(); }
	}
}
