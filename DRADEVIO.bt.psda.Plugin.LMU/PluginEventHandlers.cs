/*
 * Declares event delegate signatures for received commands and changed device information.
 */
namespace DRADEVIO.bt.psda.Plugin.LMU
{
    public delegate void OnCommandRecvEventHandler(object sender, CommandRecvEventArgs args);
    public delegate void OnDevInfoChangedEventHandler(object sender, DevInfoChangedEventArgs args);
}
