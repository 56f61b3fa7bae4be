Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml
Imports System.IO

Namespace Excel
    ''' <summary>
    ''' A helper Class provides converting XLSX to DataTable or DataSet and Reverse without use of OLE 
    ''' </summary>
    ''' <remarks></remarks>
    Public Class XlsxConverter
        ''' <summary>
        '''  It reads the content of a datatable into a new XLSX file without OLE
        ''' </summary>
        ''' <param name="dt">DataTable</param>
        ''' <param name="fullPath">Full Path of XLSX file</param>
        ''' <returns></returns>
        <DebuggerHidden>
        Public Shared Function ToExcel(dt As DataTable, fullPath As String) As Boolean
            ' This overload drops the error text and reports only success or failure.
            Return ToExcel(dt, fullPath, "")
        End Function

        ''' <summary>
        '''  It reads the content of a datatable into a new XLSX file without OLE
        ''' </summary>
        ''' <param name="dt">DataTable</param>
        ''' <param name="fullPath">Full Path of XLSX file</param>
        ''' <param name="result">exception message</param>
        ''' <returns></returns>
        Public Shared Function ToExcel(dt As DataTable, fullPath As String, ByRef result As String) As Boolean
            ' When the folder is missing, nothing is created and result carries this message.
            If Not IO.Directory.Exists(Path.GetDirectoryName(fullPath)) Then
                result = "The Directory does not exist or could not be found"
                Return False
            End If
            Dim FileNameWE As String = Path.GetFileNameWithoutExtension(fullPath)
            ' The comparison is case sensitive, so ".XLSX" or ".csv" both become ".xlsx", and
            ' "data.csv" is written as "data.xlsx".
            If Path.GetExtension(fullPath) <> ".xlsx" Then
                fullPath = Path.GetDirectoryName(fullPath) & "\" & FileNameWE & ".xlsx"
            End If
            Dim counter As Integer = 1
            While File.Exists(fullPath)
                ' Each try rebuilds the name from the original base name, so "report.xlsx" becomes
                ' "report (1).xlsx", then "report (2).xlsx", never "report (1) (2).xlsx".
                fullPath = Path.Combine(Path.GetDirectoryName(fullPath), FileNameWE & " (" & counter & ")" & Path.GetExtension(fullPath))
                counter += 1
            End While

            Try
                ' The path chosen above does not exist yet, so NewEmptyExcel keeps it unchanged
                ' and creates exactly the file that the Open below expects.
                NewEmptyExcel(fullPath)
                Using doc As SpreadsheetDocument = SpreadsheetDocument.Open(fullPath, True)
                    Dim wbPart As WorkbookPart = doc.WorkbookPart
                    Dim wsPart As WorksheetPart = wbPart.WorksheetParts.FirstOrDefault
                    Dim sheetData As SheetData = wsPart.Worksheet.Elements(Of SheetData)().First()
                    Dim headerRow = sheetData.AppendChild(New Row())
                    For col As Integer = 0 To dt.Columns.Count - 1
                        Dim headerCell As Cell = New Cell() With {
                            .CellValue = New CellValue(dt.Columns(col).ColumnName),
                            .DataType = New EnumValue(Of CellValues)(CellValues.String)}
                        headerRow.Append(headerCell)
                    Next
                    Dim newRow As Row
                    For Each sheetRow As DataRow In dt.Rows
                        newRow = sheetData.AppendChild(New Row())
                        For Each col As Integer In Enumerable.Range(0, dt.Columns.Count)
                            Dim c As Cell = New Cell()
                            Select Case dt.Columns(col).DataType
                                Case GetType(DateTime)
                                    ' ToOADate counts whole days since the OLE Automation base
                                    ' date, with the time of day as the fraction, so noon ends in
                                    ' .5. The invariant culture keeps the dot as the decimal
                                    ' separator. A DBNull in this column makes CDate throw, which
                                    ' ends in the Catch below.
                                    c.CellValue = New CellValue(CDate(sheetRow(col)).ToOADate.ToString(Globalization.CultureInfo.InvariantCulture))
                                    c.DataType = New EnumValue(Of CellValues)(CellValues.Number)
                                Case GetType(Boolean)
                                    ' A boolean cell holds 1 or 0; a DBNull stays empty.
                                    c.CellValue = New CellValue(If(IsDBNull(sheetRow(col)), "", If(CBool(sheetRow(col)), "1", "0")))
                                    c.DataType = New EnumValue(Of CellValues)(CellValues.Boolean)
                                ' These numeric types are written as numbers, with the invariant
                                ' culture's dot. Every other type falls to Case Else as text.
                                Case GetType(Decimal), GetType(Integer), GetType(Double), GetType(Long), GetType(Single), GetType(Short), GetType(Byte)
                                    c.CellValue = New CellValue(Convert.ToString(sheetRow(col), Globalization.CultureInfo.InvariantCulture))
                                    c.DataType = New EnumValue(Of CellValues)(CellValues.Number)
                                Case Else
                                    c.CellValue = New CellValue(sheetRow(col).ToString)
                                    c.DataType = New EnumValue(Of CellValues)(CellValues.String)
                            End Select

                            newRow.Append(c)
                        Next
                    Next
                    wbPart.Workbook.Save()
                    doc.Save()
                    doc.Close()

                End Using
            Catch ex As Exception
                ' The file created by NewEmptyExcel stays on disk when a later step fails.
                result = ex.Message
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Creates an empty spreadsheet with a worksheet 
        ''' </summary>
        ''' <param name="fullPath">Full Path of XLSX file</param>
        ''' <returns></returns>
        Public Shared Function NewEmptyExcel(fullPath As String)
            Return NewEmptyExcel(fullPath, "")
        End Function

        ''' <summary>
        ''' Creates an empty spreadsheet with a worksheet 
        ''' </summary>
        ''' <param name="fullPath">Full Path of XLSX file</param>
        ''' <param name="result">exception message</param>
        ''' <returns></returns>
        Public Shared Function NewEmptyExcel(fullPath As String, ByRef result As String)
            If Not IO.Directory.Exists(Path.GetDirectoryName(fullPath)) Then
                result = "The Directory does not exist or could not be found"
                Return False
            End If
            Dim FileNameWE As String = Path.GetFileNameWithoutExtension(fullPath)
            If Path.GetExtension(fullPath) <> ".xlsx" Then
                fullPath = Path.Combine(Path.GetDirectoryName(fullPath), FileNameWE & ".xlsx")
            End If
            Dim counter As Integer = 1
            While File.Exists(fullPath)
                fullPath = Path.Combine(Path.GetDirectoryName(fullPath), FileNameWE & " (" & counter & ")" & Path.GetExtension(fullPath))
                counter += 1
            End While
            Dim xl As SpreadsheetDocument = SpreadsheetDocument.Create(fullPath, SpreadsheetDocumentType.Workbook)
            Dim wbPart As WorkbookPart = xl.AddWorkbookPart()
            wbPart.Workbook = New Workbook()
            Dim wsPart As WorksheetPart = wbPart.AddNewPart(Of WorksheetPart)
            ' ToExcel reads this SheetData with First, so the worksheet must be created with it.
            wsPart.Worksheet = New Worksheet(New SheetData())
            Dim sheets As Sheets = xl.WorkbookPart.Workbook.
                AppendChild(Of Sheets)(New Sheets())
            Dim sheet As Sheet = New Sheet()
            ' The relationship id ties this sheet entry to wsPart, and SheetId 1 is the first and
            ' only sheet.
            sheet.Id = xl.WorkbookPart.GetIdOfPart(wsPart)
            sheet.SheetId = 1
            sheet.Name = "Sheet1"
            sheets.Append(sheet)
            wbPart.Workbook.Save()
            xl.Close()
            ' The renamed path is not returned, so a caller that needs it must pick a free name
            ' before calling, as ToExcel does.
            Return File.Exists(fullPath)
        End Function


        ''' <summary>
        ''' Reading XLSX content into new Datatable
        ''' </summary>
        ''' <param name="fullPath">Full path to file.</param>
        ''' <returns></returns>
        Public Shared Function ToDataTable(fullPath As String) As DataTable
            ' Index 0 is the first sheet in workbook order.
            Return ToDataTable(fullPath, 0)
        End Function

        ''' <summary>
        ''' Reading XLSX content into new Datatable
        ''' </summary>
        ''' <param name="fullPath">Full path to file.</param>
        ''' <param name="SheetIndex">Sheet Index inside of file</param>
        ''' <returns></returns>
        Public Shared Function ToDataTable(fullPath As String, SheetIndex As Integer) As DataTable
            Return ToDataTable(fullPath, SheetIndex, "")
        End Function

        ''' <summary>
        ''' Reading XLSX content into new Datatable
        ''' </summary>
        ''' <param name="fullPath">Full path to file.</param>
        ''' <param name="SheetIndex">Sheet Index inside of file</param>
        ''' <param name="result">exception message</param>
        ''' <returns></returns>
        Public Shared Function ToDataTable(fullPath As String, SheetIndex As Integer, ByRef result As String) As DataTable

            ' Creating new Datatable
            Dim outputData As New DataTable()
            ' Create a spreadsheet document by opening the filename. 
            ' Specify 'false' for the editable parameter to open the file as read-only.
            Using xlsx As SpreadsheetDocument = SpreadsheetDocument.Open(fullPath, False)
                ' Obtain a workbook part
                Dim workBookPart As WorkbookPart = xlsx.WorkbookPart
                ' Obtains Sheets collection
                Dim sheets As IEnumerable(Of Sheet) = xlsx.WorkbookPart.Workbook.
                    GetFirstChild(Of Sheets)().
                    Elements(Of Sheet)
                Dim relid As String
                Dim worksheetPart As WorksheetPart
                Dim worksheet As Worksheet
                Dim sheetData As SheetData
                Dim rowCollection As IEnumerable(Of Row)
                Dim newRow As DataRow
                ' SheetIndex is a zero-based position in the Sheets list, not the SheetId. An
                ' index past the end returns Nothing, with the message in result.
                Try
                    ' Obtains relationship id of specified SheetIndex
                    relid = sheets(SheetIndex).Id.Value
                Catch ex As Exception
                    result = "SheetIndex does not exist!: " + ex.Message
                    Return Nothing
                End Try
                ' Obtaining worksheet
                worksheetPart = xlsx.WorkbookPart.GetPartById(relid)
                ' Obtaining Worksheet
                worksheet = worksheetPart.Worksheet
                ' Obtains SheetData;
                sheetData = worksheet.GetFirstChild(Of SheetData)()
                ' Obtains Row collection
                rowCollection = sheetData.Descendants(Of Row)()
                ' Reading first rows as Headers
                For Each inCell As Cell In rowCollection.ElementAt(0)
                    ' A header cell left out before this one leaves an unnamed column.
                    Do While ColumnIndex(inCell, outputData.Columns.Count) > outputData.Columns.Count
                        outputData.Columns.Add()
                    Loop
                    ' Obtains the value of inCell
                    outputData.Columns.Add(GetCellValue(xlsx, inCell))
                Next

                ' Obtains Row collection.
                For Each inRow As Row In rowCollection
                    ' The header row is read again here as a data row and removed after the loop.
                    newRow = outputData.NewRow()
                    ' Read cells value
                    For j As Integer = 0 To inRow.Descendants(Of Cell).Count - 1
                        ' Cells go to columns by their cell reference, or by their order in the
                        ' row when they have none, so a row that leaves out an empty cell keeps
                        ' later values in place. A cell past the last column gets a new column.
                        Dim inCell As Cell = inRow.Descendants(Of Cell).ElementAt(j)
                        Dim k As Integer = ColumnIndex(inCell, j)
                        Do While k >= outputData.Columns.Count
                            outputData.Columns.Add()
                        Loop
                        newRow.Item(k) = GetCellValue(xlsx, inCell)
                    Next
                    outputData.Rows.Add(newRow)
                Next
                ' This removes the copy of the header row added by the loop. A sheet with no rows
                ' has already thrown at ElementAt(0) while the headers were read.
                outputData.Rows.RemoveAt(0)
            End Using
            Return outputData
        End Function

        ' Zero-based column of a cell from the letters of its reference ("C5" gives 2), or position
        ' when the cell has no reference.
        Private Shared Function ColumnIndex(xlsxCell As Cell, position As Integer) As Integer
            If xlsxCell.CellReference Is Nothing Then Return position
            Dim index As Integer = 0
            For Each ch As Char In xlsxCell.CellReference.Value.ToUpper.TakeWhile(AddressOf Char.IsLetter)
                index = index * 26 + Asc(ch) - Asc("A"c) + 1
            Next
            Return index - 1
        End Function

        ' It obtains value of the cell
        Private Shared Function GetCellValue(xlsxDoc As SpreadsheetDocument, xlsxCell As Cell) As String
            ' The shared string table is read only for SharedString cells. Strings, as written by
            ' ToExcel, and numbers return their stored text.
            Dim stringTablePart As SharedStringTablePart = xlsxDoc.WorkbookPart.SharedStringTablePart
            If xlsxCell IsNot Nothing AndAlso xlsxCell.CellValue IsNot Nothing Then
                If xlsxCell.CellValue.InnerXml Is Nothing Then Return ""
                Dim value As String = xlsxCell.CellValue.InnerXml
                ' A SharedString cell holds a zero-based index into the table, so a value of "3"
                ' returns the text of the fourth entry.
                If xlsxCell.DataType IsNot Nothing AndAlso xlsxCell.DataType.Value.Equals(CellValues.SharedString) Then
                    Return stringTablePart.SharedStringTable.ChildElements(Integer.Parse(value)).InnerText
                Else
                    Return value
                End If
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Reading XLSX content into new DataSet
        ''' </summary>
        ''' <param name="fullPath">Full path to file.</param>
        ''' <param name="SheetIndexes">Sheets Indexes inside of file</param>
        ''' <returns></returns>
        Public Shared Function ToDataSet(fullPath As String, ParamArray SheetIndexes As Integer()) As DataSet
            Dim newDataSet As DataSet = New DataSet()
            ' With no indexes, the DataSet is returned empty.
            For Each index As Integer In SheetIndexes
                newDataSet.Tables.Add(ToDataTable(fullPath, index))
            Next
            Return newDataSet
        End Function

        ''' <summary>
        ''' Reading XLSX content into new DataSet
        ''' </summary>
        ''' <param name="fullPath">Full path to file.</param>
        ''' <returns></returns>
        Public Shared Function ToDataSet(fullPath As String) As DataSet
            Return ToDataSet(fullPath, "")
        End Function

        ''' <summary>
        ''' Reading XLSX content into new DataSet
        ''' </summary>
        ''' <param name="fullPath">Full path to file.</param>
        ''' <param name="result">exception message</param>
        ''' <returns></returns>
        Public Shared Function ToDataSet(fullPath As String, ByRef result As String) As DataSet
            Dim newDataSet As DataSet = New DataSet()
            Using xlsx As SpreadsheetDocument = SpreadsheetDocument.Open(fullPath, False)
                ' result is written only by a failing sheet, so after the loop it holds the latest
                ' failure message or stays unchanged.
                For i As Integer = 0 To xlsx.WorkbookPart.Workbook.Sheets.Count - 1
                    newDataSet.Tables.Add(ToDataTable(fullPath, i, result))
                Next
            End Using
            Return newDataSet
        End Function

    End Class
End Namespace
