// Stand-in for the device maker's OpenAPI SDK (DRADEVIO.OpenAPISDK): the exception its requests
// throw, wrapping the transport error.
using System;

namespace DRADEVIO.OpenAPISDK.Common.SdkException
{
	public class SdkException : Exception
	{
		public SdkException(string strMessage, Exception objInner)
			: base(strMessage, objInner)
		{
		}
	}
}
