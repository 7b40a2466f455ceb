/*
 * Appends timestamped lines to a per-day log file under the user's Documents folder, creating the
 * folder on demand and deleting the file once it grows past 10 MB. The path and an in-process
 * mutex are static, so all instances share them. Constructing any instance therefore sets the path
 * that every instance writes to.
 */
using System;
using System.Windows.Forms;
using System.Threading;
using System.IO.Ports;
using System.IO;
using System.Text;

namespace Multimeter
{
    public class logging
    {
        private static string logFilePath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\ThermviewProLog.txt";
        private static Mutex logMutex = new Mutex();
        /// <summary>
        /// 10 * 1024 * 1024 = 10,485,760 bytes; a larger file is deleted before the next write.
        /// </summary>
        private const int LogFileSize = 10 * 1024 * 1024;

        public logging()
        {
            // The file name carries the day of construction, in the form
            // Documents\Multimeter\Multimeter yyyyMMddLog.txt, so an instance kept past midnight
            // keeps writing to the earlier day's file.
            logFilePath = string.Format("{0}\\{1}\\{2}Log.txt", Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Multimeter", "Multimeter " + DateTime.Now.ToString("yyyyMMdd"));
        }
        private void Open()
        {
            logMutex.WaitOne();
            try
            {
                string logDir = Path.GetDirectoryName(logFilePath);
                if (logDir != null && logDir != string.Empty)
                {
                    if (!Directory.Exists(logDir))
                    {
                        Directory.CreateDirectory(logDir);
                    }
                }
            }
            catch
            {

            }
            logMutex.ReleaseMutex();
        }

        public void WriterLine(string text, bool append = true)
        {
            FileInfo fi = new System.IO.FileInfo(logFilePath);

            if (fi != null)
            {
                #region Log file size filter
                try
                {
                    // Reading Length throws when the file does not exist yet; the empty catch lets
                    // the write go on and create the file.
                    if (fi.Length > LogFileSize)
                    {
                        System.IO.File.Delete(logFilePath);
                    }
                }
                catch (Exception)
                {

                }
                #endregion
            }
            Open();
            logMutex.WaitOne();
            try
            {
                if (logFilePath != string.Empty)
                {
                    // With append false, the file's contents are replaced by this one line.
                    using (StreamWriter sw = new StreamWriter(logFilePath, append: append, encoding: Encoding.UTF8))
                    {
                        text += "\r\n";
                        try
                        {
                            if (sw != null)
                            {
                                // Each entry starts with a [yyyy-MM-dd HH:mm:ss] timestamp and
                                // ends with CRLF.
                                sw.Write(DateTime.Now.ToString("[yyyy-MM-dd HH:mm:ss] ") + text);
                            }
                        }
                        catch (Exception ex)
                        {
                            throw new Exception(ex.Message);
                        }
                    }
                }
            }
            finally
            {
                // Released also when the file cannot be opened or written, so later writers
                // do not wait forever.
                logMutex.ReleaseMutex();
            }
        }
    }
}
