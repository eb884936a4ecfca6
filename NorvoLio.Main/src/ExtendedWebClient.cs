using System;
using System.Net;

namespace NorvoLio.Main
{
    /// <summary>
    /// A WebClient whose requests may hold ConnectionLimit connections to one server.
    /// </summary>
    public class ExtendedWebClient : WebClient
    {
        public int ConnectionLimit { get; set; } = ServicePointManager.DefaultConnectionLimit;

        protected override WebRequest GetWebRequest(Uri address)
        {
            WebRequest request = base.GetWebRequest(address);
            HttpWebRequest httpRequest = request as HttpWebRequest;
            if (httpRequest != null)
                httpRequest.ServicePoint.ConnectionLimit = ConnectionLimit;
            return request;
        }
    }
}
