Imports System.IO
Imports ObvaRix.Misc
Imports Xunit

Public Class MiscTests

    <Fact>
    Public Sub StringHelpers()
        Assert.Equal("432,1", Reverse("1,234"))
        Assert.Equal("bd", Remove("abcd", "a", "c"))
        Assert.True(Contains("abcd", "x", "cd"))
        Assert.False(Contains("abcd", "x", "y"))
        Assert.Equal("***", CharForLength("*"c, 3))
        Assert.Equal("a-1", FormatBy("{0}-{1}", "a", 1))
        Dim s As String = "  a.b  "
        Assert.Equal("a.b  ", LTrimSet(s))
        Assert.Equal("a.b", RTrimSet(s))
        Assert.Equal("ab", ReplaceSet(s, ".", ""))
        s = " x "
        Assert.Equal("x", TrimSet(s))
        Assert.Equal("x", s)
    End Sub

    <Fact>
    Public Sub SafeSubstring_ClipsOrGivesEmptyOutOfRange()
        Assert.Equal("ef", "abcdef".SafeSubstring(4, 10))
        Assert.Equal("cdef", "abcdef".SafeSubstring(2))
        Assert.Equal("", "abc".SafeSubstring(5))
        Assert.Equal("", "abc".SafeSubstring(-1, 2))
    End Sub

    <Fact>
    Public Sub Break_SplitsAtDelimiterOrDashesAndHonoursMaxLength()
        Assert.Equal("ab" & vbNewLine & "cd" & vbNewLine & "ef", Break("ab cd ef", 4))
        Assert.Equal("ab" & vbNewLine & ",cd", Break("ab,cd", 4, ","c))
        Assert.Equal("alpha" & vbNewLine & ",beta" & vbNewLine & ",gam-" & vbNewLine & "ma", Break("alpha,beta,gamma", 5, ","c))
        Assert.Equal("abc-" & vbNewLine & "def-" & vbNewLine & "gh", Break("abcdefgh", 4, " "c))
        Assert.Equal("abc-" & vbNewLine & "def", Break("abcdefgh", 4, " "c, 6))
        Assert.Equal("abc", Break("abc", 4))
    End Sub

    <Fact>
    Public Sub Validation()
        Dim result As String = ""
        Assert.False(IsStrongPassword("abc", result))
        Assert.Equal("Fails to contain a number.  Fails to contain an upper case character.  Fails to contain a symbol.", result)
        Assert.False(IsStrongPassword("ABC1!", result))
        Assert.Equal("Fails to contain a lower case character.", result)
        Assert.True(IsStrongPassword("Abc1!", result))
        Assert.Equal("", result)

        Assert.True(IsEmail("someone@example.com"))
        Assert.False(IsEmail("not an address", result))
        Assert.NotEqual("", result)

        Assert.True(IsCurrency("$1,234.50"))
        Assert.False(IsCurrency("12a"))
        Assert.True(Between(#5/2/2016#, #5/1/2016#, #5/2/2016#))
        Assert.False(Between(#5/3/2016#, #5/1/2016#, #5/2/2016#))
    End Sub

    <Fact>
    Public Sub Currency_BothWaysWithANamedCulture()
        Assert.Equal("$1,234.50", Decimal2Currency(1234.5D, 2, "en-US"))
        Assert.Equal("$1,234.5", Decimal2Currency(1234.5D, 1, "en-US"))
        Assert.Equal(1234.56D, Currency2Decimal("$1,234.56", 2, "en-US"))
        Assert.Equal(1.0D, Currency2Decimal("$1.005", 2, "en-US"))
        Assert.Equal(0D, Currency2Decimal("none", 2, "en-US"))
    End Sub

    <Fact>
    Public Sub Str2File_WritesOnlyAValidNewFile()
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))).FullName
        Dim result As String = ""
        Assert.True(Str2File("hello", dir, " notes ", ".log", result))
        Assert.Equal("hello", File.ReadAllText(Path.Combine(dir, "notes.log")))

        Assert.False(Str2File("hello", dir, "notes", "log", result))
        Assert.Equal("File Already Exists!", result)
        Assert.False(Str2File("x", Path.Combine(dir, "missing"), "a", "txt", result))
        Assert.Equal("DirectoryPath does not Exist", result)
        Assert.False(Str2File("x", dir, "a?b", "txt", result))
        Assert.Equal("FileName is not Valid", result)
        Assert.False(Str2File("x", dir, "COM1", "txt", result))
        Assert.Equal("FileName conflict with a Windows Reserved Name", result)
    End Sub

    <Fact>
    Public Sub Str2PhoneNum_FormatsDigitsAndKeepsOtherText()
        Assert.Equal("(555) 123-4567 Ext 1234", Str2PhoneNum("55512345671234"))
        Dim result As String = ""
        Assert.Equal("call me", Str2PhoneNum("call me", result))
        Assert.NotEqual("", result)
    End Sub

    Public Class PeopleTable
        Inherits DataTable
        Public Sub New()
            Columns.Add("Name", GetType(String))
            Columns.Add("Age", GetType(Integer))
        End Sub
    End Class

    <Fact>
    Public Sub DataHelpers()
        Dim dt As New DataTable("People")
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Age", GetType(Integer))
        dt.Rows.Add("Ann", 30)
        dt.Rows.Add("Ann", 30)
        dt.Rows.Add("Bob", 30)

        Dim typed As PeopleTable = dt.ToTyped(Of PeopleTable)()
        Assert.Equal(3, typed.Rows.Count)
        Assert.Equal("Bob", typed.Rows(2)("Name"))

        Assert.Equal(2, Distinct(dt).Rows.Count)
        Dim ages As DataTable = Distinct(dt, "Age")
        Assert.Equal(1, ages.Rows.Count)
        Assert.Equal(1, ages.Columns.Count)

        Assert.True(InCollection(5, New List(Of Integer) From {1, 5}))
        Assert.False(InCollection(7, New List(Of Integer) From {1, 5}))

        Dim ds As New DataSet()
        ds.Tables.Add(dt)
        dt.Rows(1).RowError = "duplicate"
        dt.Rows(1).SetColumnError("Name", "twice")
        Assert.Equal("People Errors: 1duplicateName:twice", Report(New ConstraintException(), ds))
    End Sub

    <Fact>
    Public Sub WeekOfYearAndOfMonth()
        Assert.Equal(18, GetWeekOfYear(#5/1/2016#, DayOfWeek.Sunday, "en-GB"))
        Assert.Equal(21, GetWeekOfYear(#5/24/2016#, DayOfWeek.Sunday, "en-GB"))
        Assert.Equal(4, GetWeekOfMonth(#5/24/2016#, DayOfWeek.Sunday, CultureInfoName:="en-GB"))
        ' 1 January 2021 falls in the last week of 2020.
        Assert.Equal(3, GetWeekOfMonth(#1/10/2021#, DayOfWeek.Sunday, CultureInfoName:="en-GB"))
    End Sub

    <Serializable>
    Public Class Point
        Public X As Integer
        Public Y As Integer
    End Class

    <Fact>
    Public Sub ObjectsToBytesAndBack()
        Dim p As Point = Byte2Type(Of Point)(Obj2Byte(New Point With {.X = 3, .Y = 4}))
        Assert.Equal(3, p.X)
        Assert.Equal(4, p.Y)

        Dim result As String = ""
        Assert.Null(Byte2Type(Of Point)(New Byte() {1, 2, 3}, result))
        Assert.NotEqual("", result)
    End Sub

End Class
