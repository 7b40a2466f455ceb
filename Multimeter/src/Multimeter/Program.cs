using System.Windows;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Collections.Generic;
using System;
using System.Runtime.Remoting.Channels.Ipc;
using System.Threading;


namespace Multimeter
{
    public interface ISingleInstanceApp
    {
        /// <summary>
        /// Returns bool so the receiving instance can report whether it handled the arguments.
        /// </summary>
        bool SignalExternalCommandLineArgs(IList<string> args);
    }

    /// <summary>
    /// Keeps one copy of the program per user. The first copy holds a named mutex and serves an
    /// IPC remoting channel. A later copy finds the mutex taken, sends its command line through
    /// the channel and returns false; the first copy then gets SignalExternalCommandLineArgs on
    /// its UI thread.
    /// </summary>
    public static class SingleInstance<TApplication> where TApplication : Application, ISingleInstanceApp
    {
        private const string ServiceName = "SingleInstanceService";

        private static Mutex instanceMutex;

        private static IpcServerChannel serverChannel;

        public static bool InitializeAsFirstInstance(string uniqueName)
        {
            string identifier = uniqueName + "_" + Environment.UserName;
            string channelName = identifier + "_IPC";
            bool first;
            instanceMutex = new Mutex(true, identifier, out first);
            if (first)
            {
                serverChannel = new IpcServerChannel(channelName, channelName);
                ChannelServices.RegisterChannel(serverChannel, true);
                RemotingServices.Marshal(new SingleInstanceService(), ServiceName);
            }
            else
            {
                string[] args = NativeMethods.CommandLineToArgvW(Environment.CommandLine);
                try
                {
                    ChannelServices.RegisterChannel(new IpcClientChannel(), true);
                    var service = (SingleInstanceService)RemotingServices.Connect(typeof(SingleInstanceService),
                        "ipc://" + channelName + "/" + ServiceName);
                    service.InvokeFirstInstance(args);
                }
                catch (RemotingException)
                {
                    // The first copy is gone or not listening yet; this copy exits all the same.
                }
            }
            return first;
        }

        public static void Cleanup()
        {
            if (serverChannel != null)
            {
                ChannelServices.UnregisterChannel(serverChannel);
                serverChannel = null;
                instanceMutex.ReleaseMutex();
            }
            if (instanceMutex != null)
            {
                instanceMutex.Close();
                instanceMutex = null;
            }
        }
    }

    /// <summary>
    /// Served by the first copy; a later copy calls it across the IPC channel.
    /// </summary>
    public class SingleInstanceService : MarshalByRefObject
    {
        public void InvokeFirstInstance(IList<string> args)
        {
            Application app = Application.Current;
            if (app != null)
            {
                // Posted, so the calling copy does not wait for the UI thread.
                app.Dispatcher.BeginInvoke(new Action(() => ((ISingleInstanceApp)app).SignalExternalCommandLineArgs(args)));
            }
        }

        /// <summary>
        /// Lives as long as the channel, instead of the default five-minute lease.
        /// </summary>
        public override object InitializeLifetimeService()
        {
            return null;
        }
    }
}
