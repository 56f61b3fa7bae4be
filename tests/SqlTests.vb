Imports System.Globalization
Imports System.Threading
Imports ObvaRix.DynamicsGP
Imports ObvaRix.Encryption
Imports ObvaRix.Sql
Imports Xunit

Public Class SqlTests
    Implements IClassFixture(Of SqlServerStandIn)

    Private ReadOnly server As String

    Public Sub New(standIn As SqlServerStandIn)
        server = "127.0.0.1," & standIn.Port
    End Sub

    <Fact>
    Public Sub TestConnection_ReportsSuccessOrLoginFailure()
        Dim result As String = ""
        Assert.True(SqlConnect.TestConnection($"Data Source={server};Initial Catalog=Dynamics;User ID=sa;Password=Secret1!", result))
        Assert.Equal("Connection Success" & vbNewLine & vbNewLine & "Connection Properties:" & vbNewLine &
                     "   Server   = [" & server & "]" & vbNewLine & "   Database = [Dynamics]" & vbNewLine &
                     "   User     = [sa]" & vbNewLine & "   Password = [********]", result)
        Assert.True(New SqlConnect(server, "TWO", "sa", "Secret1!").Test())

        result = ""
        Assert.False(New SqlConnect(server, "TWO", "sa", "wrong").Test(result))
        Assert.StartsWith("Connection Failure" & vbNewLine & vbNewLine & "Connection Properties:", result)
        Assert.Contains("   Password = [*****]" & vbNewLine & vbNewLine & "Message:" & vbNewLine & "Login failed for user 'sa'.", result)
    End Sub

    <Fact>
    Public Sub TestConnection_FailsForIntegratedSecurityAndMalformedStrings()
        Dim result As String = ""
        Assert.False(EcConnect.TestConnection(EcConnect.NewConnectionString(server, "TWO"), result))
        Assert.StartsWith("Connection Failure" & vbNewLine & vbNewLine & "Connection Properties:" & vbNewLine & "   Server   = [" & server & "]", result)
        Assert.Contains("   User     = []" & vbNewLine & "   Password = []" & vbNewLine & vbNewLine & "Message:", result)

        result = "earlier text"
        Assert.False(SqlConnect.TestConnection("Data Source=x;Bogus Key=1", result))
        Assert.Contains("bogus key", result.ToLower)
        Assert.DoesNotContain("Connection", result)
        Assert.DoesNotContain("earlier text", result)
    End Sub

    <Fact>
    Public Sub EcConnect_BuildsAndReadsItsString()
        Dim ec As New EcConnect("GP01", "TWO")
        Assert.Equal("Data Source=GP01;Initial Catalog=TWO;Integrated Security=SSPI; Persist Security Info=False; packet size=4096", ec.ToString)
        Assert.Equal(ec.ToString, New EcConnect(ec.ToString).ToString)
        Assert.Equal("GP01", EcConnect.GetServer(ec.ToString))
        Assert.Equal("TWO", EcConnect.GetDatabase(ec.ToString))
    End Sub

    <Fact>
    Public Sub SqlConnect_ReadsAndRebuildsConnectionStrings()
        Dim cs As String = "Data Source=srv;Initial Catalog=db;User ID = app;Password=pw1"
        Assert.Equal("srv", SqlConnect.GetServer(cs))
        Assert.Equal("db", SqlConnect.GetDatabase(cs))
        Assert.Equal("app", SqlConnect.GetUser(cs))
        Assert.Equal("pw1", SqlConnect.GetPassword(cs))
        Dim sc As New SqlConnect(cs)
        Assert.Equal("Data Source=srv;Initial Catalog=db;Persist Security Info=True;User ID=app;Password=pw1", sc.ToString)
        Assert.Equal(sc.ToString, sc.Copy.ToString)
        Assert.Equal(sc.ToString, sc.ToConnection.ConnectionString)

        Assert.Equal("Data Source=srv;Initial Catalog=db;Integrated Security=SSPI", New SqlConnect("srv", "db", " ", "").ToString)
        Assert.Equal("Data Source=srv;Initial Catalog=db;Integrated Security=SSPI", SqlConnect.NewConnection("srv", "db").ConnectionString)
        Assert.Equal("", SqlConnect.GetServer("Bogus Key=1"))

        Using tdes = Security.Cryptography.TripleDES.Create()
            CryptoKey = Convert.ToBase64String(tdes.Key)
            CryptoIV = Convert.ToBase64String(tdes.IV)
        End Using
        Dim encrypted As String = Encrypt("pw1")
        Assert.Equal("pw1", SqlConnect.GetPassword("Data Source=srv;User ID=app;Password=" & encrypted))
        Assert.EndsWith(";User ID=app;Password=pw1", New SqlConnect("srv", "db", "app", encrypted).ToString)
        ' A password that itself reads as a ciphertext is decrypted once only, copies included.
        Dim twice As New SqlConnect("srv", "db", "app", Encrypt(encrypted))
        Assert.EndsWith(";Password=" & encrypted, twice.ToString)
        Assert.Equal(twice.ToString, twice.Copy.ToString)
    End Sub

    ' Mono has no OLE DB, so only what makes no OleDbConnection is tried.
    <Fact>
    Public Sub OleDbConnect_BuildsConnectionStrings()
        Assert.Equal("Provider=SQLOLEDB.1;Initial Catalog = db;Data Source = srv;Integrated Security=SSPI; Persist Security Info=False; Trusted_Connection=Yes",
                     New OleDbConnect("srv", "db").ToString)
        Assert.Equal("Provider=SQLOLEDB.1;Persist Security Info=False;Initial Catalog=db;Data Source=srv;User ID=app;Password=pw1;",
                     New OleDbConnect("srv", "db", "app", "pw1").ToString)
        Assert.Equal(New OleDbConnect("srv", "db").ToString, OleDbConnect.NewConnectionString("srv", "db", "", " "))
    End Sub

    <Fact>
    Public Sub SqlLiterals()
        Assert.Equal("[O''Brien]", "O'Brien".Str2Name)
        Assert.Equal("[ab]", " ab ".Str2Name)
        Assert.Equal("[]", "   ".Str2Name)
        Assert.Equal("NULL", Str2Name(Nothing))
        Assert.Equal("NULL", DBNull.Value.Str2Name)

        Assert.Equal("'it''s'", "it's".Str2Field)
        Assert.Equal("'%ab%'", " ab ".Str2Field(True, True))
        Assert.Equal("'ab%'", "ab".Str2Field(False, True))
        Assert.Equal("NULL", DBNull.Value.Str2Field)

        Dim saved As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Try
            Assert.Equal("1234.50", "$1,234.50".Num2Field)
            Assert.Equal("-3", "(3)".Num2Field)
            Assert.Equal("0", "abc".Num2Field)
            Assert.Equal("NULL", "abc".Num2Field(True))
            Assert.Equal("NULL", DBNull.Value.Num2Field(True))
            Dim now As String = Now2Field()
            Assert.True(now.StartsWith("'") AndAlso now.EndsWith("'"))
            Assert.True(Math.Abs((Date.Parse(now.Trim("'"c)) - Date.Now).TotalMinutes) < 1)

            ' Dates and numbers read the same whatever the culture.
            Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
            Assert.Equal("'2016-05-24T13:30:00'", #5/24/2016 1:30:00 PM#.Date2Field)
            Assert.Matches("^'\d{4}-\d\d-\d\dT\d\d:\d\d:\d\d'$", Now2Field())
            Assert.Equal("1234.5", 1234.5D.Num2Field)
        Finally
            Thread.CurrentThread.CurrentCulture = saved
        End Try

        Assert.Equal("1", True.Bool2Field)
        Assert.Equal("0", False.Bool2Field)
        Assert.Equal("1", 5.Bool2Field)
        Assert.Equal("0", "True".Bool2Field)
        Assert.Equal("0", 5L.Bool2Field)

        Assert.Equal(SqlDbType.Int, GetType(Integer).GetSqlDbType)
        Assert.Equal(SqlDbType.NVarChar, GetType(String).GetSqlDbType)
        Assert.Equal(SqlDbType.DateTime, GetType(DateTime).GetSqlDbType)
        Assert.Equal(SqlDbType.NVarChar, GetType(Uri).GetSqlDbType)

        Assert.Equal("'   '", Space2Field(3))
        Assert.Equal(0, Coalesce(Nothing, DBNull.Value, 0, 5))
        Assert.Null(Coalesce(DBNull.Value, Nothing))
    End Sub

End Class
