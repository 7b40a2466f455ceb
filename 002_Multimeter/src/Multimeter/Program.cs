using System.Windows;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Collections.Generic;


namespace Multimeter
{
    public interface ISingleInstanceApp
    {
        /// <summary>
        /// Returns bool so the receiving instance can report whether it handled the arguments.
        /// </summary>
        bool SignalExternalCommandLineArgs(IList<string> args);
    }
}
