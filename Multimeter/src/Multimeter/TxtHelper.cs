/*
 * Saves a DataTable as tab-separated UTF-8 text and reads such text back into a DataTable. dt2txt
 * replaces any existing file and writes one header line of column texts, then one line per row.
 * txt2dt skips a given number of leading lines and splits each later line on tabs into a new row,
 * so reading a dt2txt file back takes n = 1 and a table with matching columns.
 */
using System;
using System.Text;

using System.Data;
using System.IO;

namespace Multimeter
{
    public static class TxtHelper
    {
        /// <summary>   
        /// DataTable 导出到Txt文件， 分隔符为“\t”  
        /// </summary>   
        /// <param name="dt">DataTable</param>   
        /// <param name="strFilePath">物理路径</param>   
        public static bool dt2txt(DataTable dt, string strFilePath)
        {
                 // Any exception from opening or writing the file is caught and reported only as a
                 // false result.
                 try {
            string tmpStr = "";
            using (StreamWriter sw = new System.IO.StreamWriter(strFilePath, false, System.Text.Encoding.UTF8))
            {
                for (int i = 0; i < dt.Columns.Count; i++)
                {
                    if (i > 0)
                        tmpStr += "\t";
                    tmpStr += dt.Columns[i].ToString();
                }            
                sw.WriteLine(tmpStr);
                // Cells are joined in column order, so field k of every line lines up with header
                // field k.
                for (int j = 0; j < dt.Rows.Count; j++)
                {
                    tmpStr = "";
                    for (int k = 0; k < dt.Columns.Count; k++)
                    {
                        if (k > 0)
                            tmpStr += "\t";
                        tmpStr += dt.Rows[j][k].ToString();
                    }
                    sw.WriteLine(tmpStr);
                }
                sw.Close();
            }
            return true;
        }
        catch {

            return false;
                }
        }
        /// <summary>
        /// 读取txt值到DataTable
        /// </summary>
        /// <param name="filePath"></param>
        /// <param name="n"></param>
        /// <param name="dt"></param>
        /// <returns></returns>
        public static DataTable txt2dt(string filePath, int n, DataTable dt)
        {
            using (StreamReader srReadFile = new StreamReader(filePath, Encoding.UTF8, false))
            {

                int lineCounter = 0;
                srReadFile.Peek();
                while (srReadFile.Peek() > 0)
                {
                    lineCounter++;
                    string sLine = srReadFile.ReadLine();

                    if (lineCounter >= (n + 1))
                    {
                        // Fields are separated by tabs, as dt2txt writes them, so an empty field or a
                        // value holding a space ("2024/08/22 07:53:54") stays one field.
                        String[] subs = sLine.Split('\t');

                        DataRow dr = dt.NewRow();
                        // Fields fill the columns in order; more fields than columns, or text that
                        // a typed column cannot convert, make this assignment throw.
                        dr.ItemArray = subs;

                        dt.Rows.Add(dr);

                    }
                }
                srReadFile.Close();
            }
            // Rows are appended to the caller's table, which is also returned; unlike dt2txt, read
            // errors propagate to the caller.
            return dt;
        }

    }
}
