/*
 * Runs three fixed ListData rows through the export path and checks what each format writes. Each
 * test casts the rows to Cut_ListData, builds a DataTable with ModelHandler.FillDataTable, and
 * writes it to csv, txt or xlsx in a temporary folder of its own. It then reads the file back and
 * compares the cells with Expected, or checks that a helper returns false when the file cannot be
 * written. xUnit creates a new instance for each test, so the constructor and Dispose create and
 * remove one folder per test.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using Multimeter;
using NPOI.XSSF.UserModel;
using Xunit;

// The export path shared by recording, the main list's export and a data sheet's export:
// ListData rows -> Cut_ListData -> ModelHandler.FillDataTable -> csv / txt / xlsx.
public class ExportTests : IDisposable
{
    /// <summary>
    /// These are the column names FillDataTable yields, in order; OriginValue is set on a row but
    /// is not a column, so it never reaches a file.
    /// </summary>
    static readonly string[] Header = { "No", "Flag", "Value", "Unit", "Time" };

    // A main reading and the secondary row that shares its No, as the sampling tick adds them;
    // the data-logger download leaves Flag unset.
    static readonly List<ListData> Rows = new List<ListData>
    {
        new ListData { No = "1", Flag = "HOLD LO", Value = "012.3456", Unit = "V", OriginValue = 12.3456f, Time = "2024/08/22 07:53:54" },
        new ListData { No = "1", Flag = "Max", Value = "OL", Unit = "Buzzing Ω", Time = "2024/08/22 07:53:54" },
        new ListData { No = "2", Value = "-011.1234", Unit = "°C", Time = "2024/08/22 07:53:55" },
    };

    /// <summary>
    /// The "N" format gives 32 hex digits without hyphens, so parallel or repeated runs never share
    /// a folder.
    /// </summary>
    readonly string dir = Path.Combine(Path.GetTempPath(), "mm-export-" + Guid.NewGuid().ToString("N"));

    public ExportTests() { Directory.CreateDirectory(dir); }

    public void Dispose() { Directory.Delete(dir, true); }

    /// <summary>
    /// Each row is cast to Cut_ListData first, because FillDataTable is given Cut_ListData rows,
    /// not ListData rows.
    /// </summary>
    static DataTable Table(List<ListData> rows) =>
        new ModelHandler<Cut_ListData>().FillDataTable(rows.Select(r => (Cut_ListData)r).ToList());

    /// <summary>
    /// Builds the cell text every format must give back; an unset Flag is expected as an empty
    /// string, so row 3 becomes { "2", "", "-011.1234", "°C", "2024/08/22 07:53:55" }.
    /// </summary>
    static string[][] Expected() =>
        Rows.Select(r => new[] { r.No, r.Flag ?? "", r.Value, r.Unit, r.Time }).ToArray();

    [Fact]
    public void FillDataTable_OneColumnPerPropertyInOrder_EvenForAnEmptyList()
    {
        DataTable dt = Table(Rows);
        Assert.Equal(Header, dt.Columns.Cast<DataColumn>().Select(c => c.ColumnName));
        Assert.Equal(3, dt.Rows.Count);
        // In the table an unset Flag is DBNull, not an empty string; the writers must turn it into
        // an empty field.
        Assert.Equal(DBNull.Value, dt.Rows[2]["Flag"]);
        // The columns come from the row type, not from the rows, so an empty list still yields the
        // full header.
        Assert.Equal(Header, Table(new List<ListData>()).Columns.Cast<DataColumn>().Select(c => c.ColumnName));
    }

    [Fact]
    public void Csv_IsUtf16TabSeparated_AndReadsBackAsBtnOpenClickDoes()
    {
        string path = Path.Combine(dir, "rec.csv");
        Assert.True(CsvHelper.dt2csv(Table(Rows), path));
        // FF FE is the UTF-16 little-endian byte order mark.
        Assert.Equal(new byte[] { 0xFF, 0xFE }, File.ReadAllBytes(path).Take(2));

        // btnOpen_Click: UTF-16 without BOM detection, tab split, header No .. Value .. of 5 fields.
        var lines = new List<string[]>();
        // BOM detection is off, yet the first field must read "No"; the reader skips the FF FE
        // because it matches Encoding.Unicode's preamble.
        using (var read = new StreamReader(path, Encoding.Unicode, false))
            while (read.Peek() > 0)
                lines.Add(read.ReadLine().Split('\t'));
        Assert.True(lines[0].Length == 5 && lines[0][0] == "No" && lines[0][2] == "Value");
        Assert.Equal(Expected(), lines.Skip(1).ToArray());
    }

    [Fact]
    public void Txt_IsUtf8TabSeparatedWithHeader()
    {
        string path = Path.Combine(dir, "rec.txt");
        Assert.True(TxtHelper.dt2txt(Table(Rows), path));
        string[] lines = File.ReadAllLines(path, Encoding.UTF8);
        Assert.Equal(string.Join("\t", Header), lines[0]);
        Assert.Equal(Expected(), lines.Skip(1).Select(l => l.Split('\t')).ToArray());

        // Read back: the empty Flag and the values holding a space stay in their columns.
        DataTable back = TxtHelper.txt2dt(path, 1, Table(new List<ListData>()));
        // Reading back into an empty Cut_ListData table must give a string in every cell, with the
        // empty Flag as "" and "Buzzing Ω" kept whole.
        Assert.Equal(Expected(), back.Rows.Cast<DataRow>().Select(r => r.ItemArray.Cast<string>().ToArray()).ToArray());
    }

    [Fact]
    public void Csv2dt_ClosesTheFileWhenALineHasMoreFieldsThanColumns()
    {
        string path = Path.Combine(dir, "long.csv");
        // The data line has six comma-separated fields against five columns, which makes csv2dt
        // throw.
        File.WriteAllText(path, "No,Flag,Value,Unit,Time\n1,,2,V,now,extra\n");
        Assert.ThrowsAny<Exception>(() => CsvHelper.csv2dt(path, 1, Table(new List<ListData>())));
        // Opening with FileShare.None succeeds only if csv2dt released its handle when it threw.
        using (new FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.None)) { }
    }

    [Fact]
    public void Xlsx_HoldsHeaderRowAndTheSameCells()
    {
        string path = Path.Combine(dir, "rec.xlsx");
        // The path holds plain text beforehand, so the workbook read below succeeds only if the
        // export replaced the file.
        File.WriteAllText(path, "an older file is replaced");
        Assert.True(NPOIHelper.ExportDTtoExcel(Table(Rows), null, path));

        using var fs = File.OpenRead(path);
        var sheet = new XSSFWorkbook(fs).GetSheetAt(0);
        // LastRowNum is zero-based, so a header plus three rows gives 3.
        Assert.Equal(Rows.Count, sheet.LastRowNum);
        // Every cell, No and Value included, is read as a string cell, so the export writes text,
        // not numbers.
        string[] Cells(int r) => Enumerable.Range(0, 5).Select(c => sheet.GetRow(r).GetCell(c).StringCellValue).ToArray();
        Assert.Equal(Header, Cells(0));
        Assert.Equal(Expected(), Enumerable.Range(1, Rows.Count).Select(Cells).ToArray());
    }

    [Fact]
    public void EveryFormat_ReportsFalseWhenTheFileCannotBeWritten()
    {
        // The folder "missing-folder" is never created, so each of the three writes fails.
        string bad = Path.Combine(dir, "missing-folder", "rec");
        DataTable dt = Table(Rows);
        Assert.False(CsvHelper.dt2csv(dt, bad + ".csv"));
        Assert.False(TxtHelper.dt2txt(dt, bad + ".txt"));
        Assert.False(NPOIHelper.ExportDTtoExcel(dt, null, bad + ".xlsx"));
    }
}
