namespace Stubs.Device
{
	public static class SocketServer
	{
		public static void Start(DeviceSettings settings)
		{
		}
	}
}
