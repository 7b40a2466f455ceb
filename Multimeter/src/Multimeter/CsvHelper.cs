/*
 * Moves DataTable contents to and from text files. dt2csv writes a header row of column names
 * followed by one line per row. csv2dt appends rows parsed from a comma-separated file to a table
 * the caller supplies.
 */
using System;
using System.IO;
using System.Data;
using System.Text;

namespace Multimeter
{
    public static class CsvHelper
    {
        public static bool dt2csv(DataTable dt, string strFilePath)
        {
            try
            {
                string strLine = "";
                // Overwrites any existing file and writes UTF-16 text, joining fields with tabs
                // rather than commas. Values are not quoted, so a tab or line break inside a value
                // changes the layout.
                using (StreamWriter sw = new StreamWriter(strFilePath, false, Encoding.Unicode))
                {
                    for (int i = 0; i < dt.Columns.Count; i++)
                    {
                        if (i > 0)
                            strLine += ("\t");
                        strLine += (dt.Columns[i].ToString());
                    }
                    sw.WriteLine(strLine);

                    for (int i = 0; i < dt.Rows.Count; i++)
                    {
                        strLine = "";
                        for (int j = 0; j < dt.Columns.Count; j++)
                        {
                            if (j > 0)
                                strLine += ("\t");
                            strLine += (dt.Rows[i][j].ToString());
                        }
                        sw.WriteLine(strLine);
                    }
                    sw.Close();
                }
                return true;
            }
            catch
            {
                // Any failure, such as a bad path or a locked file, returns false; lines already
                // written stay in the file.
                return false;
            }
        }
        /// <summary>
        /// Skips the first n lines and splits each remaining line on commas, without quote
        /// handling. Rows are appended to dt, which is also returned. A line with more fields than
        /// dt has columns throws, and the file is closed.
        /// </summary>
        public static DataTable csv2dt(string filePath, int n, DataTable dt)
        {
            using (StreamReader reader = new StreamReader(filePath, System.Text.Encoding.UTF8, false))
            {
                int i = 0;
                reader.Peek();
                while (reader.Peek() > 0)
                {
                    i = i + 1;
                    string str = reader.ReadLine();
                    // With n = 1 the first file line (i = 1) is skipped and rows start at i = 2; n
                    // = 0 keeps every line.
                    if (i >= n + 1)
                    {
                        string[] data = str.Split(',');
                        DataRow dr = dt.NewRow();
                        // Each string is converted to its column's type, so a value that cannot be
                        // converted throws.
                        dr.ItemArray = data;
                        dt.Rows.Add(dr);
                    }
                }
                reader.Close();
            }
            return dt;
        }
    }
}
