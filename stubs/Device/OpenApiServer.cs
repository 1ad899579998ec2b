namespace Stubs.Device
{
	public static class OpenApiServer
	{
		public static void Start(DeviceSettings settings)
		{
		}
	}
}
