/*
 * Event arguments that carry an XML command parser, a pipe server and a V4 command helper together
 * to one handler. Each is a plain read-write property with no checks, so any of them may be null.
 */
using System;

namespace DRADEVIO.bt.psda.Plugin.LMU
{
    public class CommandRecvEventArgs : System.EventArgs
    {
        private XMLCommandParser m_xmlCommandParser;
        private PipeServer m_PipeServer;
        private V4CommandHelper m_v4CommandHelper;

        public XMLCommandParser XMLCommandParser
        {
            get { return m_xmlCommandParser; }
            set { m_xmlCommandParser = value; }
        }

        public PipeServer PipeServer
        {
            get { return m_PipeServer; }
            set { m_PipeServer = value; }
        }

        public V4CommandHelper V4CommandHelper
        {
            get { return m_v4CommandHelper; }
            set { m_v4CommandHelper = value; }
        }
    }
}
