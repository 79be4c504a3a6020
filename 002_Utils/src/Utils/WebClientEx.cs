using System;
using System.Net;
using System.Text;

namespace Utils
{
	/// <summary>
	/// A WebClient that gives up after a timeout and sends the program's user agent: GetFile
	/// downloads a small text file (the update and activation replies).
	/// </summary>
	public class WebClientEx : WebClient
	{
		const int TimeoutMs = 30000;

		/// <summary>Why the last GetFile failed.</summary>
		public string errorMsg;

		protected override WebRequest GetWebRequest(Uri address)
		{
			var request = base.GetWebRequest(address);
			if (request != null)
				request.Timeout = TimeoutMs;
			return request;
		}

		/// <summary>The text at url, read as UTF-8; false with errorMsg when it could not be had.</summary>
		public bool GetFile(out string content, string url, string userAgent)
		{
			content = null;
			errorMsg = null;
			try
			{
				if (!userAgent.IsNullOrEmpty())
					Headers[HttpRequestHeader.UserAgent] = userAgent;
				Encoding = Encoding.UTF8;
				content = DownloadString(url);
				return true;
			}
			catch (Exception e)
			{
				errorMsg = e.Message;
				return false;
			}
		}
	}
}
