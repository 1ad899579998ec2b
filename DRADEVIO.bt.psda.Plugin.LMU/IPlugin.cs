namespace DRADEVIO.bt.psda.Core.PluginAppInterface.pluginInterface
{
    /// <summary>
    /// The plug-in's own interface, through which its actions reach the plug-in's events.
    /// </summary>
    public interface IPlugin
    {
        event DRADEVIO.bt.psda.Plugin.LMU.OnCommandRecvEventHandler OnCommandRecv;

        event DRADEVIO.bt.psda.Plugin.LMU.OnDevInfoChangedEventHandler OnDevInfoChanged;
    }
}
