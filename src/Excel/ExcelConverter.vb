Imports System.Data.OleDb
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports ObvaRix.Misc
Imports ObvaRix.Sql
Imports ObvaRix.Excel

Namespace Excel
Public Class ExcelConverter

    ''' <summary>
    ''' Passes a literal as the message argument, so the caller gets only the success flag.
    ''' </summary>
    Public Shared Function ToExcel(dt As DataTable, fullPath As String) As Boolean
        Return ToExcel(dt, fullPath, "")
    End Function

    ''' <summary>
    ''' Writes the table to a new .xls file through Jet OLE DB and returns False with a message in
    ''' result when the folder is missing or the first connection fails. The wait cursor is reset to
    ''' default before each return shown.
    ''' </summary>
    Public Shared Function ToExcel(dt As DataTable, fullPath As String, ByRef result As String) As Boolean
        Cursor.Current = Cursors.WaitCursor

        If Not Directory.Exists(Path.GetDirectoryName(fullPath)) Then
            Cursor.Current = Cursors.Default
            result = "The Directory does not exist or could not be found"
            Return False
        End If
        Dim filename As String = Path.GetFileNameWithoutExtension(fullPath)
        ' Any other extension is replaced, so "C:\out\report.csv" becomes "C:\out\report.xls".
        If Path.GetExtension(fullPath) <> ".xls" Then
            fullPath = Path.GetDirectoryName(fullPath) & "\" & filename & ".xls"
        End If
        Dim i = 1
        ' Never overwrites: the suffix is built from the bare file name each pass, so "report.xls"
        ' becomes "report (1).xls", then "report (2).xls", not "report (1) (2).xls".
        While (File.Exists(fullPath))
            fullPath = Path.GetDirectoryName(fullPath) & "\" & filename & " (" & i & ")" & Path.GetExtension(fullPath)
            i += 1
        End While
        Using s = New SaveFileDialog()
            'Write an empty Excel file... This creates the Excel file so the 
            'OleDbConnection will work...
            File.WriteAllBytes(fullPath, My.Resources.empty)

            ' HDR=YES makes the first sheet row hold the column names that the CREATE TABLE below
            ' defines.
            Using xltConn = New OleDbConnection("provider=Microsoft.Jet.OLEDB.4.0; Data Source=" + fullPath + _
                                                ";Extended Properties=""Excel 8.0;HDR=YES;IMEX=0""")
                ' A trial open whose only job is to turn a provider or file error into a False
                ' result; Finally closes it, which is why it is opened again below.
                Try
                    xltConn.Open()
                Catch ex As Exception
                    Cursor.Current = Cursors.Default
                    result = ex.Message
                    Return False
                Finally
                    xltConn.Close()
                End Try

                xltConn.Open()
                Dim qs As String = "CREATE TABLE [Sheet1$] ("

                For c = 0 To dt.Columns.Count - 1
                    ' Spaces become underscores in the caller's DataTable itself, so the renamed
                    ' columns stay after this returns; the INSERT below uses the same names.
                    dt.Columns(c).ColumnName = dt.Columns(c).ColumnName.Replace(" "c, "_"c)
                    ' The column type is the ToString name of the value returned by the Sql
                    ' extensions helper for the column's .NET type.
                    qs += " [" + dt.Columns(c).ColumnName + "] " + ObvaRix.Sql.Extensions.GetSqlDbType(dt.Columns(c).DataType).ToString + ","
                Next
                ' Drops the trailing comma left by the loop.
                qs = qs.Substring(0, qs.Length - 1)
                qs += ")"
                Using cmd = New OleDbCommand(qs, xltConn)
                    cmd.ExecuteNonQuery()
                End Using

                ' OLE DB binds parameters by position, not name, so the values must be added in
                ' column order, as the loop below does.
                qs = "INSERT INTO [Sheet1$] VALUES ("
                For i = 0 To dt.Columns.Count - 1
                    qs += "@" + dt.Columns(i).ColumnName + ","
                Next
                qs = qs.Substring(0, qs.Length - 1)
                qs += ")"

                For r = 0 To dt.Rows.Count - 1
                    Using xltCmd = New OleDbCommand(qs, xltConn)
                        For c = 0 To dt.Columns.Count - 1
                            ' Each value is written as its string form; database nulls stay DBNull
                            ' so the cell is left empty.
                            xltCmd.Parameters.AddWithValue("@" & dt.Columns(c).ColumnName.ToString, If(IsDBNull(dt.Rows(r)(c)), DBNull.Value, dt.Rows(r)(c).ToString))
                        Next
                        xltCmd.ExecuteNonQuery()
                        xltCmd.Parameters.Clear()
                    End Using
                Next

                xltConn.Close()
            End Using
        End Using
        Cursor.Current = Cursors.Default
        Return True
    End Function

    Public Shared Function ToDataSet(fullPath As String) As DataSet
        Return ToDataSet(fullPath, "")
    End Function

    ''' <summary>
    ''' Reads every sheet into one DataSet, one table per sheet; on failure returns Nothing and sets
    ''' result.
    ''' </summary>
    Public Shared Function ToDataSet(fullPath As String, ByRef result As String) As DataSet

        Dim ds As DataSet = New DataSet()
        Cursor.Current = Cursors.WaitCursor

        If Not File.Exists(fullPath) Then
            Cursor.Current = Cursors.Default
            result = "The File does not Exist or could not be found"
            Return Nothing
        End If

        ' The comparison is case-sensitive, so ".XLSX" is rejected.
        If Not {".xlsx", ".xls", ".xlsm", ".xlsb"}.Contains(Path.GetExtension(fullPath)) Then
            Cursor.Current = Cursors.Default
            result = "The file is not of the file extension 'xls', 'xlsx', 'xlsm', or 'xlsb'"
            Return Nothing
        End If

        Dim ConnString As String
        ' After the check above, Case Else is reached only for ".xls".
        Select Case Path.GetExtension(fullPath)
            Case ".xlsb"
                ConnString = $"Provider=Microsoft.ACE.OLEDB.12.0;Data Source={fullPath};Extended Properties=""Excel 12.0;HDR=YES"";"
            Case ".xlsm"
                ConnString = $"Provider=Microsoft.ACE.OLEDB.12.0;Data Source={fullPath};Extended Properties=""Excel 12.0 Macro;HDR=YES"";"
            Case ".xlsx"
                ' IMEX=1 is added only for .xlsx.
                ConnString = $"Provider=Microsoft.ACE.OLEDB.12.0;Data Source={fullPath};Extended Properties=""Excel 12.0 Xml;HDR=YES;IMEX=1"";"
            Case Else
                ConnString = $"Provider=Microsoft.ACE.OLEDB.12.0;Data Source={fullPath};Extended Properties=""Excel 8.0;HDR=YES"";"
        End Select

        Using xlConn = New OleDbConnection(ConnString)
            Try
                xlConn.Open()
                ' Sheet names come from a second connection; if that fails, result is set and an
                ' empty array is returned, so this returns an empty DataSet rather than Nothing.
                Dim SheetNames() As String = GetSheetNames(ConnString, result)
                For Each SheetName As String In SheetNames
                    Dim ds2 As New DataSet
                    Dim adapter As New OleDbDataAdapter($"SELECT * FROM [{SheetName}]", xlConn)
                    adapter.Fill(ds2)
                    ' The table name is the sheet name as the schema reports it, such as
                    ' "Sheet1$".
                    ds2.Tables(0).TableName = SheetName
                    ' A copy is added because a DataTable can belong to only one DataSet, and ds2
                    ' already owns the original.
                    ds.Tables.Add(ds2.Tables(0).Copy)
                Next
            Catch ex As Exception
                Cursor.Current = Cursors.Default
                result = ex.Message
                Return Nothing
            Finally
                xlConn.Close()
            End Try
        End Using

        Cursor.Current = Cursors.Default
        Return ds
    End Function

    Private Shared Function GetSheetNames(ConnString As String, ByRef result As String) As String()
        Using xlConn = New OleDbConnection(ConnString)
            Try
                xlConn.Open()
                Dim List As New List(Of String)
                For Each row As DataRow In xlConn.GetSchema("Tables").Rows
                    ' Column 2 of the OLE DB "Tables" schema is TABLE_NAME.
                    List.Add(CStr(row(2)))
                Next
                Return List.ToArray
            Catch ex As Exception
                result = ex.Message
                Return New String() {}
            Finally
                xlConn.Close()
            End Try
        End Using
    End Function



    Public Shared Function ToDataTable(fullPath As String) As DataTable
        Return ToDataTable(fullPath, 0)
    End Function

    Public Shared Function ToDataTable(Of T As {DataTable, New})(fullPath As String) As T
        ' Reads the first sheet and converts it with the ToTyped extension.
        Return ToDataTable(fullPath, 0).ToTyped(Of T)
    End Function

    Public Shared Function ToDataTable(fullPath As String, SheetIndex As Integer) As DataTable
        Return ToDataTable(fullPath, SheetIndex, "")
    End Function

    Public Shared Function ToDataTable(Of T As {DataTable, New})(fullPath As String, SheetIndex As Integer) As T
        Return ToDataTable(fullPath, SheetIndex).ToTyped(Of T)
    End Function

    Public Shared Function ToDataTable(fullPath As String, SheetIndex As Integer, ByRef result As String) As DataTable
        Try
            ' If ToDataSet returns Nothing or the index is out of range, the exception is caught
            ' below.
            Return ToDataSet(fullPath, result).Tables(SheetIndex)
        Catch ex As Exception
            ' Appends rather than assigns, so a message already set by ToDataSet is kept in front.
            result += ex.Message
            Return Nothing
        End Try
    End Function

    Public Shared Function ToDataTable(Of T As {DataTable, New})(fullPath As String, SheetIndex As Integer, ByRef result As String) As T
        Return ToDataTable(fullPath, SheetIndex, result).ToTyped(Of T)
    End Function

End Class
End Namespace
