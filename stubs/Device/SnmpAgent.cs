namespace Stubs.Device
{
	public static class SnmpAgent
	{
		public static void Start(DeviceSettings settings)
		{
		}
	}
}
