/*
 * Starts the WPF application only when it is the first running instance for the Unique key, and
 * otherwise returns from Main without creating a window. When a later launch signals the running
 * instance through SignalExternalCommandLineArgs, ActivateOtherWindow brings the main window to
 * the front and restores it if it is minimized. The constructor hooks both UI-thread and
 * domain-wide unhandled exceptions; each handler logs through logging and shows the message.
 * UpdateCulture moves one language resource dictionary to the end of the merged dictionaries so
 * that its keys take precedence.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Threading;

namespace Multimeter
{
    // 主程序，附加一个处理异常的功能。
    // 增加程序单一实例的运行，已激活的实例不在重复启动。
    // 应用程序多语言的预留接口。
    public partial class App : ISingleInstanceApp
    {
        /// <summary>
        /// Key that Main hands to SingleInstance&lt;App&gt; to decide whether this process is the
        /// first instance.
        /// </summary>
        private const string Unique = "My_Unique_Application_String_DT_9589";

        /// <summary>
        /// These Win32 imports are called only from ActivateOtherWindow.
        /// </summary>
        [DllImport("user32", CharSet = CharSet.Unicode)]
        private static extern IntPtr FindWindow(string cls, string win);

        [DllImport("user32")]
        private static extern IntPtr SetForegroundWindow(IntPtr hWnd);

        [DllImport("user32")]
        private static extern bool IsIconic(IntPtr hWnd);

        [DllImport("user32")]
        private static extern bool OpenIcon(IntPtr hWnd);

        public App()
        {
            // Application.Current already refers to this instance here, because the Application
            // base constructor sets it before this body runs.
            Current.DispatcherUnhandledException += App_OnDispatcherUnhandledException;
            AppDomain.CurrentDomain.UnhandledException += CurrentDomain_UnhandledException;
        }

        /// <summary>
        /// Receives exceptions from any thread, including ones the dispatcher handler never sees.
        /// This event has no Handled flag, so the exception can only be logged and shown here.
        /// </summary>
        private void CurrentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            try
            {
                // ExceptionObject is typed as object, so a thrown value that is not an Exception
                // is skipped without logging or a message.
                var ex = e.ExceptionObject as Exception;
                if (ex != null)
                {
                    var p = new logging();
                    p.WriterLine(ex.Message, true);
                    p.WriterLine(ex.StackTrace, true);
                    MessageBox.Show(ex.Message);
                }
            }
            catch (Exception)
            {
                // If logging or the message box throws, a fixed text is shown instead, so no
                // second exception escapes the handler.
                MessageBox.Show("The application has an unrecoverable exception and will exit!");
            }
        }

        /// <summary>
        /// Handles exceptions raised on the UI dispatcher thread. It logs the stack trace before
        /// the message, which is the reverse of the domain handler's order.
        /// </summary>
        private void App_OnDispatcherUnhandledException(object sender, DispatcherUnhandledExceptionEventArgs e)
        {
            try
            {
                var p = new logging();
                p.WriterLine(e.Exception.StackTrace, true);
                p.WriterLine(e.Exception.Message, true);
                MessageBox.Show(e.Exception.Message);
                // Marking the exception handled keeps the application running after the message
                // box closes.
                e.Handled = true;
            }
            catch (Exception)
            {
                MessageBox.Show("The application has an unrecoverable exception and will exit!");
            }
        }

        /// <summary>
        /// Runs inside the first instance when a later launch signals it, so the window it finds by
        /// title is normally this process's own main window.
        /// </summary>
        private static void ActivateOtherWindow()
        {
            // FindWindow looks for a top-level window with exactly the main window's title.
            var title = Current.Windows.OfType<MainWindow>().First().Title;
            var other = FindWindow(null, title);
            if (other != IntPtr.Zero)
            {
                SetForegroundWindow(other);
                // SetForegroundWindow alone does not restore a minimized window, so OpenIcon
                // restores it when IsIconic reports it is minimized.
                if (IsIconic(other))
                    OpenIcon(other);
            }
        }

        [STAThread]
        public static void Main()
        {
            // When this returns false another process already holds the key, so Main returns
            // without creating an App.
            if (SingleInstance<App>.InitializeAsFirstInstance(Unique))
            {
                var application = new App();
                application.InitializeComponent();
                application.Run();
                // Runs only after Run returns, which happens when the application shuts down.
                SingleInstance<App>.Cleanup();
            }
        }

        #region ISingleInstanceApp Members

        /// <summary>
        /// The forwarded arguments are ignored. Each signal only re-activates the window, and the
        /// method always returns true.
        /// </summary>
        public bool SignalExternalCommandLineArgs(IList<string> args)
        {
            ActivateOtherWindow();
            return true;
        }

        #endregion

        #region for language
        /// <summary>
        /// 更新语言
        /// </summary>
        /// <param name="LanguageType"></param>
        public static void UpdateCulture(string LanguageType)
        {
            // Snapshot of the currently merged dictionaries, which is searched below by source
            // URI.
            List<ResourceDictionary> dictionaryList = new List<ResourceDictionary>();
            foreach (ResourceDictionary dictionary in Application.Current.Resources.MergedDictionaries)
            {
                dictionaryList.Add(dictionary);

            }
            string requestedCulture = string.Format("pack://application:,,,/ResourceLang/{0}.xaml", LanguageType);

            // Only a dictionary that is already merged can be found; an unknown language name
            // leaves the resources unchanged.
            var resourceDictionary = dictionaryList.FirstOrDefault(d => d.Source.OriginalString.Equals(requestedCulture));
            if (resourceDictionary != null)
            {
                // Removing and re-adding moves the dictionary to the end. WPF resolves a key from
                // the last merged dictionary that defines it, so this language's strings win.
                Application.Current.Resources.MergedDictionaries.Remove(resourceDictionary);
                Application.Current.Resources.MergedDictionaries.Add(resourceDictionary);
            }
        }
        #endregion
    }
}
