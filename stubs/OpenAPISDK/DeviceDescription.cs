// Stand-in for the device maker's OpenAPI SDK (DRADEVIO.OpenAPISDK): reading a device's
// capability document over HTTP.
using System;
using System.IO;
using System.Net;
using System.Xml;

namespace DRADEVIO.OpenAPISDK.BaseLayer.Discovery
{
	public static class DeviceDescription
	{
		/// <summary>GETs the capability document at strUrl; null when it cannot be read or parsed.</summary>
		public static XmlDocument GetDeviceCapabilityByHttp(string strUrl, int nTimeOut)
		{
			return GetDeviceCapabilityByHttp(strUrl, nTimeOut, null);
		}

		/// <summary>As above, sending strUserAgent as the User-Agent header when it is given.</summary>
		public static XmlDocument GetDeviceCapabilityByHttp(string strUrl, int nTimeOut, string strUserAgent)
		{
			try
			{
				HttpWebRequest objRequest = (HttpWebRequest)WebRequest.Create(strUrl);
				objRequest.Method = "GET";
				objRequest.Timeout = nTimeOut;
				objRequest.ReadWriteTimeout = nTimeOut;
				objRequest.KeepAlive = false;
				if (strUserAgent != null)
				{
					objRequest.UserAgent = strUserAgent;
				}
				using (HttpWebResponse objResponse = (HttpWebResponse)objRequest.GetResponse())
				using (Stream objStream = objResponse.GetResponseStream())
				{
					XmlDocument xmlDoc = new XmlDocument();
					xmlDoc.XmlResolver = null;
					xmlDoc.Load(objStream);
					return xmlDoc;
				}
			}
			catch (Exception)
			{
				return null;
			}
		}
	}
}
