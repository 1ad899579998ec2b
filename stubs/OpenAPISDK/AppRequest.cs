// Stand-in for the device maker's OpenAPI SDK (DRADEVIO.OpenAPISDK): one OpenAPI request to a
// device. The request document is POSTed to http(s)://<address>:<port>/OpenAPI/<name> with the
// OpenAPI user and password in a Basic Authorization header; the reply document is returned,
// a device Fault (an error status with an XML body) included. Transport failures throw
// SdkException around a WebException that keeps the failure's Status.
using System;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Xml;
using DRADEVIO.OpenAPISDK.BaseLayer.DataModels;

namespace DRADEVIO.OpenAPISDK.BaseLayer.AppRequest
{
	public class AppRequest
	{
		private readonly string m_strAddress;
		private readonly int m_nPortNo;
		private readonly bool m_bUseSsl;
		private readonly string m_strUserName;
		private readonly string m_strPassword;
		private readonly ExVersion m_objExVersion;

		/// <summary>Request timeout in milliseconds.</summary>
		public int Timeout { get; set; }

		/// <summary>The device's certificate after a request over HTTPS; null over HTTP.</summary>
		public X509Certificate Certificate { get; private set; }

		public AppRequest(string strAddress, int nPortNo, bool bUseSsl, string strUserName, string strPassword, ExVersion objExVersion)
		{
			m_strAddress = strAddress;
			m_nPortNo = nPortNo;
			m_bUseSsl = bUseSsl;
			m_strUserName = strUserName;
			m_strPassword = strPassword;
			m_objExVersion = objExVersion;
			Timeout = 100000;
		}

		/// <summary>
		/// Sends xmlRequest as the request strApiName and returns the device's reply document.
		/// nReserved1 and nReserved2 are passed as 0 by the callers and not used here.
		/// </summary>
		public XmlDocument Request(string strApiName, int nReserved1, int nReserved2, XmlDocument xmlRequest, FunctionVersion objFuncVersion)
		{
			string strHost = m_strAddress;
			IPAddress objAddr;
			if (IPAddress.TryParse(m_strAddress, out objAddr) && objAddr.AddressFamily == AddressFamily.InterNetworkV6)
			{
				strHost = "[" + m_strAddress + "]";
			}
			string strUrl = (m_bUseSsl ? "https://" : "http://") + strHost + ":" + m_nPortNo + "/OpenAPI/" + strApiName;

			Certificate = null;
			try
			{
				HttpWebRequest objRequest = (HttpWebRequest)WebRequest.Create(strUrl);
				objRequest.Method = "POST";
				objRequest.ContentType = "text/xml; charset=utf-8";
				objRequest.Timeout = Timeout;
				objRequest.ReadWriteTimeout = Timeout;
				objRequest.KeepAlive = false;
				objRequest.Headers[HttpRequestHeader.Authorization] = "Basic " +
					Convert.ToBase64String(Encoding.UTF8.GetBytes((m_strUserName ?? "") + ":" + (m_strPassword ?? "")));
				if (m_objExVersion != null)
				{
					objRequest.Headers["X-OpenAPI-ExVersion"] = m_objExVersion.Major + "." + m_objExVersion.Minor;
				}
				if (m_bUseSsl)
				{
					// Records the device's certificate; the validation result stays the system's.
					objRequest.ServerCertificateValidationCallback = delegate (object sender, X509Certificate cert, X509Chain chain, SslPolicyErrors errors)
					{
						Certificate = (cert == null) ? null : new X509Certificate(cert);
						return errors == SslPolicyErrors.None;
					};
				}

				byte[] abyBody;
				using (MemoryStream objMem = new MemoryStream())
				{
					xmlRequest.Save(objMem);
					abyBody = objMem.ToArray();
				}
				objRequest.ContentLength = abyBody.Length;
				using (Stream objReqStream = objRequest.GetRequestStream())
				{
					objReqStream.Write(abyBody, 0, abyBody.Length);
				}

				using (HttpWebResponse objResponse = (HttpWebResponse)objRequest.GetResponse())
				{
					return ReadDocument(objResponse);
				}
			}
			catch (WebException ex)
			{
				// A device Fault arrives as an error status whose body is an XML document.
				if (ex.Status == WebExceptionStatus.ProtocolError && ex.Response != null)
				{
					try
					{
						using (WebResponse objResponse = ex.Response)
						{
							return ReadDocument(objResponse);
						}
					}
					catch (XmlException)
					{
					}
				}
				throw new Common.SdkException.SdkException(ex.Message, new WebException(ex.Message, null, ex.Status, null));
			}
			catch (IOException ex)
			{
				throw new Common.SdkException.SdkException(ex.Message, new WebException(ex.Message, null, WebExceptionStatus.ReceiveFailure, null));
			}
		}

		private static XmlDocument ReadDocument(WebResponse objResponse)
		{
			XmlDocument xmlDoc = new XmlDocument();
			xmlDoc.XmlResolver = null;
			using (Stream objStream = objResponse.GetResponseStream())
			{
				xmlDoc.Load(objStream);
			}
			if (!(xmlDoc.FirstChild is XmlDeclaration))
			{
				xmlDoc.InsertBefore(xmlDoc.CreateXmlDeclaration("1.0", "utf-8", null), xmlDoc.FirstChild);
			}
			return xmlDoc;
		}
	}
}
