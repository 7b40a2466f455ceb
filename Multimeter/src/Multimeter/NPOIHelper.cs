using System;
using System.Data;
using System.IO;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;

namespace Multimeter
{
    public static class NPOIHelper
    {
        /// <summary>
        /// Writes dt to an xlsx workbook at strFileName: one sheet (named sheetName, or "Sheet1"
        /// when it is empty), a header row of the column names, then one row per data row, every
        /// cell as text. An existing file is replaced. Any failure returns false.
        /// </summary>
        public static bool ExportDTtoExcel(DataTable dt, string sheetName, string strFileName)
        {
            try
            {
                IWorkbook workbook = new XSSFWorkbook();
                ISheet sheet = workbook.CreateSheet(string.IsNullOrEmpty(sheetName) ? "Sheet1" : sheetName);
                IRow header = sheet.CreateRow(0);
                for (int j = 0; j < dt.Columns.Count; j++)
                {
                    header.CreateCell(j).SetCellValue(dt.Columns[j].ColumnName);
                }
                for (int i = 0; i < dt.Rows.Count; i++)
                {
                    IRow row = sheet.CreateRow(i + 1);
                    for (int j = 0; j < dt.Columns.Count; j++)
                    {
                        row.CreateCell(j).SetCellValue(dt.Rows[i][j].ToString());
                    }
                }
                using (FileStream fs = new FileStream(strFileName, FileMode.Create, FileAccess.Write))
                {
                    workbook.Write(fs);
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
