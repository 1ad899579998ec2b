// Stand-in for the device maker's OpenAPI SDK (DRADEVIO.OpenAPISDK), which is not available:
// the version data models, with only the members the job-log library uses.
namespace DRADEVIO.OpenAPISDK.BaseLayer.DataModels
{
	/// <summary>A major.minor version pair.</summary>
	public class Version
	{
		public short Major { get; set; }
		public short Minor { get; set; }

		public Version()
		{
		}

		public Version(short nMajor, short nMinor)
		{
			Major = nMajor;
			Minor = nMinor;
		}
	}

	/// <summary>The implementation version a device reports beside its protocol version.</summary>
	public class ImplementVersion
	{
		public string Core { get; set; }
		public string DeviceCustomize { get; set; }
	}

	/// <summary>The extended (protocol) version of the OpenAPI.</summary>
	public class ExVersion : Version
	{
		public ImplementVersion ImplementVersion { get; set; }

		public ExVersion()
		{
			ImplementVersion = new ImplementVersion();
		}

		public ExVersion(short nMajor, short nMinor, ImplementVersion objImplementVersion)
			: base(nMajor, nMinor)
		{
			ImplementVersion = objImplementVersion;
		}
	}

	/// <summary>The version of one function (application type) of the OpenAPI.</summary>
	public class FunctionVersion : Version
	{
		public int ApplicationType { get; set; }
		public string Special { get; set; }

		public FunctionVersion()
		{
		}

		public FunctionVersion(int nApplicationType, short nMajor, short nMinor, string strSpecial)
			: base(nMajor, nMinor)
		{
			ApplicationType = nApplicationType;
			Special = strSpecial;
		}
	}

	/// <summary>Application types of the function versions.</summary>
	public enum ApplicationTypeEnum
	{
		JOBMANAGE = 4,
		SETUP = 6,
	}
}
