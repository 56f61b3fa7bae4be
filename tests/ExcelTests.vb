Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports ObvaRix.Excel
Imports Xunit

Public Class ExcelTests

    Private ReadOnly dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))).FullName

    Private Shared Function Orders() As DataTable
        Dim dt As New DataTable("Orders")
        dt.Columns.Add("Item", GetType(String))
        dt.Columns.Add("Qty", GetType(Integer))
        dt.Columns.Add("Price", GetType(Decimal))
        dt.Columns.Add("Shipped", GetType(DateTime))
        dt.Columns.Add("Paid", GetType(Boolean))
        dt.Columns.Add("Stock", GetType(Long))
        dt.Rows.Add("Paper", 5, 2.5D, New DateTime(2016, 5, 24, 12, 0, 0), True, 7L)
        dt.Rows.Add("Ink", 2, 10D, New DateTime(2016, 5, 1), False, 0L)
        Return dt
    End Function

    <Fact>
    Public Sub Xlsx_WriteThenReadBack()
        Dim fullPath As String = Path.Combine(dir, "orders.xlsx")
        Dim result As String = ""
        ' Numbers keep the dot under a culture whose decimal separator is a comma.
        Dim saved As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Try
            Assert.True(XlsxConverter.ToExcel(Orders(), fullPath, result), result)
        Finally
            Thread.CurrentThread.CurrentCulture = saved
        End Try

        Dim back As DataTable = XlsxConverter.ToDataTable(fullPath)
        Assert.Equal({"Item", "Qty", "Price", "Shipped", "Paid", "Stock"}, back.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(2, back.Rows.Count)
        Assert.Equal({"Paper", "5", "2.5", "42514.5", "1", "7"}, back.Rows(0).ItemArray)
        Assert.Equal({"Ink", "2", "10", "42491", "0", "0"}, back.Rows(1).ItemArray)

        ' Cells are placed by their reference, as Excel writes them: a row may leave out an empty
        ' cell or reach past the header.
        Using doc = SpreadsheetDocument.Open(fullPath, True)
            Dim sheetData = doc.WorkbookPart.WorksheetParts.First.Worksheet.GetFirstChild(Of SheetData)()
            Assert.Equal({CellValues.String, CellValues.Number, CellValues.Number, CellValues.Number, CellValues.Boolean, CellValues.Number},
                         sheetData.Elements(Of Row).ElementAt(1).Elements(Of Cell).Select(Function(c) c.DataType.Value).ToArray)
            sheetData.AppendChild(New Row(New Cell With {.CellReference = "A4", .DataType = CellValues.String, .CellValue = New CellValue("Pen")},
                                          New Cell With {.CellReference = "C4", .CellValue = New CellValue("1.25")},
                                          New Cell With {.CellReference = "H4", .DataType = CellValues.String, .CellValue = New CellValue("x")}))
        End Using
        Dim pen As DataRow = XlsxConverter.ToDataTable(fullPath).Rows(2)
        Assert.Equal({"Pen", DBNull.Value, "1.25", DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, "x"}, pen.ItemArray)
    End Sub

    <Fact>
    Public Sub Xlsx_ToExcel_PicksAFreeXlsxNameOrFailsOnMissingFolder()
        Assert.True(XlsxConverter.ToExcel(Orders(), Path.Combine(dir, "name.xlsx")))
        Assert.True(XlsxConverter.ToExcel(Orders(), Path.Combine(dir, "name.xlsx")))
        Assert.True(File.Exists(Path.Combine(dir, "name (1).xlsx")))
        Assert.True(XlsxConverter.ToExcel(Orders(), Path.Combine(dir, "data.csv")))
        Assert.Equal("Paper", XlsxConverter.ToDataTable(Path.Combine(dir, "data.xlsx")).Rows(0)(0))

        Dim result As String = ""
        Assert.False(XlsxConverter.ToExcel(Orders(), Path.Combine(dir, "missing", "a.xlsx"), result))
        Assert.Equal("The Directory does not exist or could not be found", result)
        Assert.False(Directory.Exists(Path.Combine(dir, "missing")))
    End Sub

    <Fact>
    Public Sub Xlsx_NewEmptyExcel()
        Assert.True(XlsxConverter.NewEmptyExcel(Path.Combine(dir, "blank.xlsx")))
        Using doc = SpreadsheetDocument.Open(Path.Combine(dir, "blank.xlsx"), False)
            Assert.Equal("Sheet1", doc.WorkbookPart.Workbook.Sheets.Elements(Of Sheet).Single.Name.Value)
        End Using
        Dim result As String = ""
        Assert.False(XlsxConverter.NewEmptyExcel(Path.Combine(dir, "missing", "b.xlsx"), result))
        Assert.Equal("The Directory does not exist or could not be found", result)
    End Sub

    <Fact>
    Public Sub Xlsx_ToDataSet_AllSheetsOrByIndex()
        Dim first As String = Path.Combine(dir, "two.xlsx")
        Dim other As String = Path.Combine(dir, "other.xlsx")
        XlsxConverter.ToExcel(Orders(), first)
        Dim people As New DataTable()
        people.Columns.Add("Name", GetType(String))
        people.Rows.Add("Ann")
        XlsxConverter.ToExcel(people, other)
        ' Copies the second workbook's sheet into the first, so it holds two sheets.
        Dim sheet2 As Worksheet
        Using doc = SpreadsheetDocument.Open(other, False)
            sheet2 = CType(doc.WorkbookPart.WorksheetParts.First.Worksheet.CloneNode(True), Worksheet)
        End Using
        Using doc = SpreadsheetDocument.Open(first, True)
            Dim part = doc.WorkbookPart.AddNewPart(Of WorksheetPart)()
            part.Worksheet = sheet2
            doc.WorkbookPart.Workbook.Sheets.Append(New Sheet With {.Id = doc.WorkbookPart.GetIdOfPart(part), .SheetId = 2UI, .Name = "Sheet2"})
        End Using

        Dim all As DataSet = XlsxConverter.ToDataSet(first)
        Assert.Equal(2, all.Tables.Count)
        Assert.Equal("Paper", all.Tables(0).Rows(0)("Item"))
        Assert.Equal("Ann", all.Tables(1).Rows(0)("Name"))
        Dim picked As DataSet = XlsxConverter.ToDataSet(first, 1)
        Assert.Equal(1, picked.Tables.Count)
        Assert.Equal("Ann", picked.Tables(0).Rows(0)("Name"))

        Dim result As String = ""
        Assert.Null(XlsxConverter.ToDataTable(first, 2, result))
        Assert.StartsWith("SheetIndex does not exist!", result)
    End Sub

    <Fact>
    Public Sub EmptyWorkbookResource_IsAnExcel97Workbook()
        Dim resources As Type = GetType(XlsxConverter).Assembly.GetType("ObvaRix.My.Resources.Resources")
        Dim empty = CType(resources.GetProperty("empty", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Byte())
        Assert.True(empty.Length >= 512)
        Assert.Equal(New Byte() {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1}, empty.Take(8))
    End Sub

    ' Mono has no OLE DB: only the checks made before the first OleDbConnection can run here.
    <Fact>
    Public Sub Xls_ChecksBeforeOleDb()
        Dim result As String = ""
        Assert.False(ExcelConverter.ToExcel(Orders(), Path.Combine(dir, "missing", "a.xls"), result))
        Assert.Equal("The Directory does not exist or could not be found", result)

        Assert.Null(ExcelConverter.ToDataSet(Path.Combine(dir, "none.xls"), result))
        Assert.Equal("The File does not Exist or could not be found", result)
        File.WriteAllText(Path.Combine(dir, "notes.txt"), "x")
        Assert.Null(ExcelConverter.ToDataSet(Path.Combine(dir, "notes.txt"), result))
        Assert.Equal("The file is not of the file extension 'xls', 'xlsx', 'xlsm', or 'xlsb'", result)

        result = ""
        Dim typed As MiscTests.PeopleTable = ExcelConverter.ToDataTable(Of MiscTests.PeopleTable)(Path.Combine(dir, "none.xls"), 0, result)
        Assert.Equal(0, typed.Rows.Count)
        Assert.StartsWith("The File does not Exist or could not be found", result)
    End Sub

End Class
