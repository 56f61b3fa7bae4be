Imports System.Globalization
Imports System.Net.Mail
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports ObvaRix.Misc.Extensions

Namespace Misc

    Public Module Extensions

        '--------------------
        '---[STRING EXTENSIONS]---

        ''' <summary>If Start Index is out of range then returns empty string ""</summary>
        <DebuggerHidden, System.Runtime.CompilerServices.Extension>
        Public Function SafeSubstring(ByVal s As String, ByVal startIndex As Integer) As String
            Return SafeSubstring(s, startIndex, -1)
        End Function

        ''' <summary>If Start Index is out of range then returns empty string ""</summary>
        <DebuggerHidden, System.Runtime.CompilerServices.Extension>
        Public Function SafeSubstring(ByVal s As String, ByVal startIndex As Integer, ByVal length As Integer) As String

            'https://msdn.microsoft.com/en-us/library/system.string.substring(v=vs.110).aspx

            If startIndex < 0 Or startIndex > s.Length Then
            Else
                ' A negative length means the rest of the string. A start equal to s.Length gives
                ' an empty string; a null s throws.
                If length < 0 Then
                    Return s.Substring(startIndex)
                ElseIf length > -1 Then
                    ' A length running past the end is clipped: SafeSubstring("abcdef", 4, 10)
                    ' gives "ef".
                    If s.Length < startIndex + length Then
                        Return s.Substring(startIndex)
                    Else
                        Return s.Substring(startIndex, length)
                    End If
                End If
            End If

            Return ""

        End Function

        <DebuggerHidden>
        Public Function IsEmail(ByVal s As String) As Boolean
            Return IsEmail(s, "")
        End Function

        <DebuggerHidden>
        Public Function IsEmail(ByVal s As String, ByRef result As String) As Boolean

            'Help from framework
            'https://msdn.microsoft.com/en-us/library/system.net.mail.mailaddress(v=vs.110).aspx

            Try
                Dim email As String = (New MailAddress(s)).Address
            Catch ex As FormatException
                result = ex.Message
                Return False
            Catch ex As Exception
                result = ex.Message
                Return False
            End Try

            Return True

        End Function

        ''' <summary>1,234 = 4,321</summary>
        <DebuggerHidden>
        Public Function Reverse(ByVal s As String) As String

            'http://stackoverflow.com/questions/228038/best-way-to-reverse-a-string

            Return New String(s.ToCharArray.Reverse().ToArray)

        End Function

        ''' <summary>Overflow(Default Delimiter is Space)</summary>
        <DebuggerHidden>
        Public Function Break(ByVal s As String, ByVal CharsPerLine As Integer) As Object
            Return Break(s, CharsPerLine, " ")
        End Function

        ''' <summary>If there no Delimiter found then a Dash is returned</summary>
        <DebuggerHidden>
        Public Function Break(ByVal s As String, ByVal CharsPerline As Integer, ByVal Delimiter As Char) As String
            If s.Count > CharsPerline Then
                ' Scans back from index CharsPerline, one past the line width, so a delimiter just
                ' after a full line still splits there. The delimiter starts the remainder and is
                ' removed by TrimStart only when it is white space. Example: "ab cd ef" with 4
                ' gives "ab", "cd", "ef". A delimiter at index 0 is never a split point.
                For i = CharsPerline To 1 Step -1
                    If s(i) = Delimiter Then
                        Return SafeSubstring(s, 0, i) & vbNewLine & Break(SafeSubstring(s, i, (s.Length - i)).TrimStart, CharsPerline, Delimiter)
                    End If
                Next
                ' With no delimiter the line is cut after CharsPerline - 1 characters so the added
                ' dash keeps it at CharsPerline: "abcdefgh" with 4 gives "abc-", "def-", "gh".
                Return SafeSubstring(s, 0, CharsPerline - 1) & "-" & vbNewLine & Break(SafeSubstring(s, CharsPerline - 1, s.Length - CharsPerline + 1).TrimStart, CharsPerline, Delimiter)
            Else
                Return s
            End If
        End Function

        ''' <summary>Will return multiple lines of maximum CharsPerLine but not longer than MaxLength if given, otherwise will return everything </summary>
        <DebuggerHidden>
        Public Function Break(ByVal s As String, ByVal CharsPerLine As Integer, ByVal Delimiter As Char, ByVal MaxLength As Integer) As String
            ' Truncates to MaxLength before wrapping; a negative MaxLength keeps the whole string,
            ' since SafeSubstring treats a negative length as the rest.
            Return Break(SafeSubstring(s, 0, MaxLength), CharsPerLine, Delimiter)
        End Function

        ''' <summary>Checks if Date d is between StartDate and EndDate, Inclusive</summary>
        <DebuggerHidden>
        Public Function Between(ByVal d As Date, ByVal StartDate As Date, ByVal enddate As Date) As Boolean
            Return StartDate <= d And d <= enddate
        End Function

        ''' <summary>Password must contain at least one digit (0-9), one uppercase character (A-Z), one lowercase character (a-z), and one symbol (such as #@!~).</summary>
        <DebuggerHidden>
        Public Function IsStrongPassword(ByVal password As String) As Boolean
            Return IsStrongPassword(password, "")
        End Function

        <DebuggerHidden>
        Public Function IsStrongPassword(ByVal password As String, ByRef result As String) As Boolean

            result = ""

            ' Every failed rule is collected rather than stopping at the first, so result can list
            ' several messages.
            If Not Regex.IsMatch(password, "[\d]") Then 'Must contains numbers
                result &= "Fails to contain a number.  "
            End If

            If Not Regex.IsMatch(password, "[a-z]") Then 'Must contain a lower case character
                result &= "Fails to contain a lower case character.  "
            End If

            If Not Regex.IsMatch(password, "[A-Z]") Then 'Must contain an upper case character
                result &= "Fails to contain an upper case character.  "
            End If

            ' \s is in the class, so a space or other white space satisfies the symbol rule. The
            ' letter checks cover only ASCII A-Z and a-z.
            If Not Regex.IsMatch(password, "[\s~!@#\$%\^&\*\(\)\{\}\|\[\]\\:;'?,.`+=<>\/]") Then 'Must contain symbol
                result &= "Fails to contain a symbol.  "
            End If

            ' True only when no message was appended. A null password makes Regex.IsMatch throw.
            Return TrimSet(result) = ""

        End Function

        ''' <summary>Converts Numeric to a Currency String based on Current Culture</summary>
        <DebuggerHidden>
        Public Function Decimal2Currency(ByVal d As Decimal, Optional ByVal decimals As Integer = 2, Optional ByVal CultureInfoName As String = "CurrentCulture") As String

            'https://msdn.microsoft.com/en-us/library/system.globalization.cultureinfo(v=vs.110).aspx

            Dim c As CultureInfo = If(CultureInfoName = "CurrentCulture", CultureInfo.CurrentCulture, CultureInfo.GetCultureInfo(CultureInfoName))
            ' decimals sets the precision of the C format: 1234.5 with en-US and 2 gives
            ' "$1,234.50". "CurrentCulture" is a marker name; any other name must be a known
            ' culture or GetCultureInfo throws.
            Return String.Format(c, "{0:C" & decimals & "}", d)

        End Function

        ''' <summary>Converts Currency String to Numeric Decimal Type</summary>
        <DebuggerHidden>
        Public Function Currency2Decimal(ByVal s As String, Optional ByVal decimals As Integer = 2, Optional ByVal CultureInfoName As String = "CurrentCulture") As Decimal

            Dim d As Decimal
            Dim c As CultureInfo = If(CultureInfoName = "CurrentCulture", CultureInfo.CurrentCulture, CultureInfo.GetCultureInfo(CultureInfoName))
            ' The TryParse result is not checked: input that fails to parse leaves d at 0, the
            ' same as a parsed zero.
            Decimal.TryParse(s, NumberStyles.Currency, c, d)
            ' Math.Round uses banker's rounding by default: 1.005 with 2 decimals becomes 1.00,
            ' and 1.015 becomes 1.02.
            d = Math.Round(d, decimals)
            Return d

        End Function

        ''' <summary>Removes Listed Strings from String</summary>
        <DebuggerHidden>
        Public Function Remove(ByVal s As String, ParamArray Strings() As String) As String
            ' Removals run in the order given, and one removal can join text that a later entry
            ' then removes. An empty entry makes String.Replace throw.
            For Each str As String In Strings
                s = s.Replace(str, String.Empty)
            Next
            Return s
        End Function

        ''' <summary>Containment Search</summary>
        <DebuggerHidden>
        Public Function Contains(ByVal s As String, ParamArray Strings() As String) As Boolean
            For Each str As String In Strings
                ' An empty entry matches any string, since String.Contains("") is True.
                If s.Contains(str) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>Write String to Text File</summary>
        <DebuggerHidden>
        Public Function Str2File(ByVal s As String) As Boolean
            Return Str2File(s, AppPath)
        End Function

        ''' <summary>Write String to Text File</summary>
        <DebuggerHidden>
        Public Function Str2File(ByVal s As String, ByVal DirectoryPath As String) As Boolean
            Return Str2File(s, DirectoryPath, "Str2File")
        End Function

        ''' <summary>Write String to Text File</summary>
        <DebuggerHidden>
        Public Function Str2File(ByVal s As String, ByVal DirectoryPath As String, ByVal FileName As String) As Boolean
            Return Str2File(s, DirectoryPath, FileName, "txt")
        End Function

        ''' <summary>Write String to Text File</summary>
        <DebuggerHidden>
        Public Function Str2File(ByVal s As String, ByVal DirectoryPath As String, ByVal FileName As String, ByVal FileExtension As String) As Boolean
            Return Str2File(s, DirectoryPath, FileName, FileExtension, "")
        End Function

        ''' <summary>Write String to Text File</summary>
        <DebuggerHidden>
        Public Function Str2File(ByVal s As String, ByVal DirectoryPath As String, ByVal FileName As String, ByVal FileExtension As String, ByRef result As String) As Boolean

            ' [ApplicationDirectory] is a marker for AppPath; the directory is never created here
            ' and must already exist.
            If DirectoryPath = "[ApplicationDirectory]" Then
                DirectoryPath = AppPath()
            End If

            'Validate Path Format
            TrimSet(DirectoryPath)
            If TrimSet(DirectoryPath) = "" OrElse Not IO.Directory.Exists(DirectoryPath) Then
                result = "DirectoryPath does not Exist"
                Return False
            End If

            'Validate File Name
            TrimSet(FileName)
            ' FileName was trimmed above, since TrimSet changes its ByRef argument. Reserved
            ' device names are matched case-insensitively against the name without its extension.
            If FileName = "" OrElse Contains(FileName, "<", ">", ":", """", "/", "\", "|", "?", "*") Then
                result = "FileName is not Valid"
                Return False
            ElseIf {"con", "prn", "aux", "nul",
                    "com1", "com2", "com3", "com4", "com5", "com6", "com7", "com8", "com9",
                    "lpt1", "lpt2", "lpt3", "lpt4", "lpt5", "lpt6", "lpt7", "lpt8", "lpt9"}.Contains(FileName.ToLower) Then
                result = "FileName conflict with a Windows Reserved Name"
                Return False
            End If

            'Validate File Extension
            ReplaceSet(FileExtension, ".", "")

            'Validate Full FilePath is not too long
            Dim fp As String = DirectoryPath & "\" & FileName & "." & FileExtension
            ' All dots are removed from the extension above, so ".txt" and "txt" both give one dot
            ' and "tar.gz" becomes "targz". The 255 limit applies to the whole path.
            If fp.Length > 255 Then
                result = "Full FilePath is too long"
                Return False
            End If

            'Validate File does not already exist
            If IO.File.Exists(fp) Then
                ' An existing file is never overwritten; calling the default overloads twice in
                ' the same folder fails the second time because the name is always Str2File.txt.
                result = "File Already Exists!"
                Return False
            End If

            Try
                ' ASCII encoding writes any non-ASCII character as '?'.
                IO.File.WriteAllText(fp, s, Encoding.ASCII)
            Catch ex As Exception
                result = ex.Message
                Return False
            End Try

            Return True

        End Function

        ''' <summary>Long to String Formatted Phone Number</summary>
        <DebuggerHidden>
        Public Function Str2PhoneNum(ByVal PhoneNum As String) As String
            Return Str2PhoneNum(PhoneNum, "")
        End Function

        ''' <summary>Long to Phone Number with "(###) ###-#### Ext ####"</summary>
        <DebuggerHidden>
        Public Function Str2PhoneNum(ByVal PhoneNum As String, ByRef result As String) As String
            Dim s As String = PhoneNum
            If Not String.IsNullOrWhiteSpace(PhoneNum) Then
                Try
                    ' Fractional text is rounded by CLng. Digits fill the placeholders from the
                    ' right, so the last four always land in the extension: 55512345671234 gives
                    ' "(555) 123-4567 Ext 1234". Text that cannot be converted is returned
                    ' unchanged with the error in result.
                    s = CLng(PhoneNum).ToString("(###) ###-#### Ext ####")
                Catch ex As Exception
                    s = PhoneNum
                    result = ex.Message
                End Try
            End If
            Return s
        End Function

        ''' <summary>Shorthand for 'Gen Arrays (string.Format(s,args))'</summary>
        <DebuggerHidden>
        Public Function FormatBy(ByVal s As String, ByVal ParamArray args As Object()) As Object
            Return String.Format(s, args)
        End Function

        '--------------------
        '---[DataTable EXTENSIONS]---

        ''' <summary>Copies DataTable to Type DataTable</summary>
        <DebuggerHidden, System.Runtime.CompilerServices.Extension>
        Public Function ToTyped(Of T As {New, DataTable})(ByVal dt As DataTable) As T
            Return ToTyped(Of T)(dt, "")
        End Function

        ''' <summary>Copies DataTable to Type DataTable</summary>
        <DebuggerHidden>
        Public Function ToTyped(Of T As {New, DataTable})(ByVal dt As DataTable, ByRef result As String) As T
            result = ""
            Dim typed As New T
            Try
                ' On a failed Merge the partly filled typed table is still returned, with the
                ' error in result; result is cleared first so an empty value means success.
                typed.Merge(dt)
            Catch ex As Exception
                result = ex.Message
            End Try
            Return typed
        End Function

        '--------------------
        '---[CHAR EXTENSIONS]---

        ''' <summary>Repeats the Given Characters to the length given (Length)</summary>
        <DebuggerHidden>
        Public Function CharForLength(ByVal c As Char, ByVal length As Integer) As String
            Dim s As String = ""
            ' A length of zero or less returns an empty string.
            For i = 1 To length
                s &= c
            Next
            Return s
        End Function

        '--------------------
        '---[DataRow EXTENSIONS]---

        <DebuggerHidden>
        Public Function InCollection(Of T As IEquatable(Of T), R As ICollection(Of T))(ByVal o As T, ByVal collect As R)

            For Each item In collect
                ' A null o throws here; comparison uses T's own Equals in a linear scan.
                If o.Equals(item) Then
                    Return True
                End If
            Next

            Return False

        End Function

        '--------------------
        '---[DataSet EXTENSIONS]---

        ''' <summary>Adds Table Name to Constraint Exception-Generated by Relation.ExtendedProperties("Name")</summary>
        <DebuggerHidden>
        Public Function Report(ByVal ce As ConstraintException, ByVal ds As DataSet) As String

            Dim rpt As String = ""

            'Add Table Name to Constraint Relation Trace
            For Each dt As DataTable In ds.Tables
                ' GetErrors only returns rows whose HasErrors is set. Table, row and column texts
                ' are joined with no separator.
                Dim rowErrors As DataRow() = dt.GetErrors
                rpt &= dt.TableName & " Errors: " & rowErrors.Length
                For Each r In rowErrors
                    rpt &= r.RowError
                    Dim cErrors As DataColumn() = r.GetColumnsInError
                    For Each c In cErrors
                        rpt &= c.ColumnName & ":" & r.GetColumnError(c.ColumnName)
                    Next
                Next
            Next

            Return rpt

        End Function

        '--------------------
        '---[DataGridView EXTENSIONS]---

        ''' <summary>Sets each column's Name to its DataPropertyName</summary>
        <DebuggerHidden>
        Public Sub Refresh(ByRef Columns As DataGridViewColumnCollection)
            For Each col As DataGridViewColumn In Columns
                ' Unbound columns have an empty DataPropertyName and so end up with an empty Name.
                col.Name = col.DataPropertyName
            Next
        End Sub

        ''' <summary>Make columns not sortable</summary>
        <DebuggerHidden>
        Public Sub NotSortable(ByRef Columns As DataGridViewColumnCollection)
            For Each col As DataGridViewColumn In Columns
                col.SortMode = DataGridViewColumnSortMode.NotSortable
            Next
        End Sub

        ''' <summary>Make columns sortable (automatic)</summary>
        <DebuggerHidden>
        Public Sub SortAutomatic(ByRef Columns As DataGridViewColumnCollection)
            For Each col As DataGridViewColumn In Columns
                col.SortMode = DataGridViewColumnSortMode.Automatic
            Next
        End Sub

        ''' <summary>Make columns sortable (programmatic) NOTE: Need to add Sorted subroutine to manage sorting and the SortedColumn dictionary</summary>
        <DebuggerHidden>
        Public Sub SortProgrammatic(ByRef Columns As DataGridViewColumnCollection)
            For Each col As DataGridViewColumn In Columns
                col.SortMode = DataGridViewColumnSortMode.Programmatic
            Next

        End Sub

        '---[MODIFY ObjectS]---
        ''' <summary>Modifies S and Returns Modified S</summary>
        <DebuggerHidden, System.Runtime.CompilerServices.Extension>
        Public Function TrimSet(ByRef s As String) As String
            ' The caller's variable is changed as well as returned, which is why Str2File can call
            ' TrimSet without using its result. A null s throws.
            s = s.Trim
            Return s
        End Function

        ''' <summary>Modifies S and Returns Modified S</summary>
        <DebuggerHidden>
        Public Function LTrimSet(ByRef s As String) As String
            s = s.TrimStart
            Return s
        End Function

        ''' <summary>Modifies S and Returns Modified S</summary>
        <DebuggerHidden>
        Public Function RTrimSet(ByRef s As String) As String
            s = s.TrimEnd
            Return s
        End Function

        ''' <summary>Modifies S and Returns Modified S</summary>
        <DebuggerHidden>
        Public Function ReplaceSet(ByRef s As String, ByVal OldValue As String, ByVal NewValue As String) As String
            s = s.Replace(OldValue, NewValue)
            Return s
        End Function

        '---[VALIDATION]---

        ''' <summary>Test for Currency Format for the given Culture</summary>
        <DebuggerHidden>
        Public Function IsCurrency(ByVal s As String, Optional ByVal CultureInfoName As String = "en-US") As Boolean

            'Currency Properties from the given Culture
            Dim d As Decimal = Nothing
            ' Defaults to en-US, unlike the other culture helpers here that default to the current
            ' culture.
            Return Decimal.TryParse(s, NumberStyles.Currency, New CultureInfo(CultureInfoName), d)

        End Function

        ''' <summary>Test for Decimal/Numeric Only</summary>
        <DebuggerHidden>
        Public Function IsDecimal(ByVal s As String) As Boolean

            'Decimal Number Format from Current Culture
            Dim d As Decimal = Nothing
            ' This overload uses NumberStyles.Number with the current culture, so thousands
            ' separators and a sign pass but a currency symbol fails. Null returns False.
            Return Decimal.TryParse(s, d)

        End Function

        '---[FORM FIELD PARSIN']---

        <DebuggerHidden>
        Public Function [Controls](Of ControlType As Control)(ByVal parent As Control) As List(Of ControlType)
            Return [Controls](Of ControlType, List(Of ControlType))(parent, Nothing)
        End Function

        <DebuggerHidden>
        Public Function [Controls](Of ControlType As Control, CollectionType As {ICollection(Of ControlType), New})(ByVal parent As Control, Optional ByVal c As CollectionType = Nothing) As CollectionType

            If parent Is Nothing Then
                ' A null parent returns Nothing, not an empty collection.
                Return Nothing
            End If

            ' The collection is created once at the top call and then shared by every recursive
            ' call.
            If c Is Nothing Then
                c = New CollectionType
            End If

            ' Exact type match: a control whose type derives from ControlType is not collected.
            ' The parent is added before its children, giving depth-first order.
            If parent.GetType Is GetType(ControlType) Then
                c.Add(parent)
            End If

            For Each control As Control In parent.Controls
                [Controls](Of ControlType, CollectionType)(control, c)
            Next
            Return c

        End Function

        '---[DataTable FUNCTIONS]---

        ''' <summary>DataTable.Columns.List.Distinct</summary>
        <DebuggerHidden>
        Public Function Distinct(ByVal dt As DataTable, ParamArray Columns() As String) As DataTable

            Dim CList As List(Of String) = Columns.ToList
            ' No column names means all columns, so rows are made distinct over every column.
            If CList.Count = 0 Then
                For Each Col As DataColumn In dt.Columns
                    CList.Add(Col.ColumnName)
                Next
            End If
            ' Reads through DefaultView, so any RowFilter or Sort already set on it shapes the
            ' result.
            Return dt.DefaultView.ToTable(True, CList.ToArray)

        End Function

        '---[DATE DIMENSION FUNCTIONS]---

        <DebuggerHidden>
        Public Function GetWeekOfMonth(ByVal d As Date, Optional ByVal FirstDayOfWeek As DayOfWeek = DayOfWeek.Sunday, Optional ByVal CultureInfoName As String = "CurrentCulture") As Integer
            'ex. GetWeekOfMonth(#5/24/2016#, DayOfWeek.Sunday, CultureInfoName:="en-GB")

            'Return Dates' week of Month minus the first week (offset by 1 week of month)
            Dim Week As Integer = GetWeekOfYear(d, FirstDayOfWeek, CultureInfoName)
            Dim FirstWeek As Integer = GetWeekOfYear(New Date(d.Year, d.Month, 1), FirstDayOfWeek, CultureInfoName)
            ' A 1 January in the last week of the year before counts as week 0 of this year.
            If FirstWeek > Week Then FirstWeek = 0
            Return Week - FirstWeek + 1

        End Function

        ''' <summary>Week of Year from the Culture's Calendar (FirstFourDayWeek rule)</summary>
        <DebuggerHidden>
        Public Function GetWeekOfYear(ByVal d As Date, Optional ByVal FirstDayOfWeek As DayOfWeek = DayOfWeek.Sunday, Optional ByVal CultureInfoName As String = "CurrentCulture") As Integer
            'ex. GetWeekOfYear(#5/24/2016#, DayOfWeek.Sunday, "en-GB")
            Dim cult As CultureInfo = If(CultureInfoName = "CurrentCulture", CultureInfo.CurrentCulture, CultureInfo.GetCultureInfo(CultureInfoName))
            ' CultureInfoName only picks the calendar; the week rule is always FirstFourDayWeek
            ' and the first day comes from the argument, not the culture. With a Sunday start, 1
            ' May 2016 is week 18 and 24 May 2016 is week 21, which GetWeekOfMonth turns into 21 -
            ' 18 + 1 = 4.
            Return cult.Calendar.GetWeekOfYear(d, CalendarWeekRule.FirstFourDayWeek, FirstDayOfWeek)
        End Function

    End Module

End Namespace
