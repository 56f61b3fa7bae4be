Imports System.Data.SqlClient
Imports ObvaRix.Misc
Imports ObvaRix.Encryption
Imports System.Globalization
Namespace Sql
''' <summary>
''' Holds the parts of an OLE DB connection string for SQL Server and rebuilds the string from them.
''' Password is kept after EncryptDecrypt.Decrypt has been applied to it.
''' </summary>
Public Class OleDbConnect
    Protected Friend Server As String
    Protected Friend Database As String
    Protected Friend User As String
    Protected Friend Password As String
    Sub New(Server As String, Database As String)
        Me.Server = Server
        Me.Database = Database
        Me.User = ""
        Me.Password = ""
    End Sub
    Sub New(Server As String, Database As String, User As String, Password As String)
        Me.Server = Server
        Me.Database = Database
        Me.User = User
        ' The password arrives encrypted and is stored decrypted. ToString passes the stored value
        ' on unchanged.
        Me.Password = EncryptDecrypt.Decrypt(Password)
    End Sub
    Sub New(ByVal connectionString As String)
        Me.Server = ""
        Me.Database = ""
        Me.User = ""
        Me.Password = ""
        ' If the provider rejects the connection string, all four fields stay empty and no
        ' exception reaches the caller.
        Try
            Fill(New System.Data.OleDb.OleDbConnection(connectionString))
        Catch
        End Try
    End Sub
    Sub New(ByVal connection As System.Data.OleDb.OleDbConnection)
        Me.Server = ""
        Me.Database = ""
        Me.User = ""
        Me.Password = ""
        Call Fill(connection)
    End Sub
    ''' <summary>
    ''' Server and Database come from the connection's own properties. User and Password are read
    ''' from the raw string by key, ignoring case and spaces, so "User ID" and "USERID" both match.
    ''' When several parts match, the last one wins.
    ''' </summary>
    Private Sub Fill(ByVal connection As System.Data.OleDb.OleDbConnection)
        Try
            Me.Server = connection.DataSource
            Me.Database = connection.Database
            Dim List As List(Of String) = connection.ConnectionString.Split(";").ToList
            Me.User = ""
            For Each item As String In List
                If item.ToUpper.Replace(" ", "").Contains("USERID") Then
                    ' The value is everything after the first "=", trimmed, so "User ID = app"
                    ' gives "app".
                    Me.User = item.SafeSubstring(item.IndexOf("=") + 1).Trim
                End If
            Next
            Me.Password = ""
            For Each item As String In List
                If item.ToUpper.Replace(" ", "").Contains("PASSWORD") Then
                    ' The value is decrypted on the way in, in the same way as the four-argument
                    ' constructor.
                    Me.Password = EncryptDecrypt.Decrypt(item.SafeSubstring(item.IndexOf("=") + 1).Trim)
                End If
            Next
        Catch
            ' Any failure clears all four fields, so a partly read state is never kept.
            Me.Server = ""
            Me.Database = ""
            Me.User = ""
            Me.Password = ""
        End Try
    End Sub
    Function Test() As Boolean
        Dim result As String = ""
        Return Test(result)
    End Function
    ''' <summary>
    ''' result is appended to, not replaced. Pass an empty string to get only the report.
    ''' </summary>
    Function Test(ByRef result As String) As Boolean
        Return TestConnection(ToConnection, result)
    End Function
    Overrides Function ToString() As String
        Return NewConnectionString(Me.Server, Me.Database, Me.User, Me.Password)
    End Function
    Function ToConnection() As System.Data.OleDb.OleDbConnection
        Return New System.Data.OleDb.OleDbConnection(ToString())
    End Function
    Function Copy() As OleDbConnect
        Return CType(MemberwiseClone(), OleDbConnect)
    End Function
    Shared Function NewConnection(ByVal Server As String, ByVal Database As String) As System.Data.OleDb.OleDbConnection
        Return New System.Data.OleDb.OleDbConnection(NewConnectionString(Server, Database))
    End Function
    Shared Function NewConnection(ByVal Server As String, ByVal Database As String, ByVal User As String, ByVal Password As String) As System.Data.OleDb.OleDbConnection
        Return New System.Data.OleDb.OleDbConnection(NewConnectionString(Server, Database, User, Password))
    End Function
    Shared Function NewConnectionString(ByVal Server As String, ByVal Database As String) As String
        Return "Provider=SQLOLEDB.1;Initial Catalog = " & Database & ";Data Source = " & Server & ";Integrated Security=SSPI; Persist Security Info=False; Trusted_Connection=Yes"
    End Function
    Shared Function NewConnectionString(ByVal Server As String, ByVal Database As String, ByVal User As String, ByVal Password As String) As String
        ' Both values must be blank after TrimSet to fall back to integrated security. A user with
        ' an empty password still gets a User ID/Password string.
        If User.TrimSet = "" And Password.TrimSet = "" Then
            Return NewConnectionString(Server, Database)
        Else
            Return "Provider=SQLOLEDB.1;Persist Security Info=False;Initial Catalog=" & Database & ";Data Source=" & Server & ";User ID=" & User & ";Password=" & Password & ";"
        End If
    End Function
    Shared Overloads Function TestConnection(ByVal connectionString As String) As Boolean
        Dim result As String = ""
        Return TestConnection(connectionString, result)
    End Function
    Shared Overloads Function TestConnection(ByVal connection As System.Data.OleDb.OleDbConnection) As Boolean
        Dim result As String = ""
        Return TestConnection(connection, result)
    End Function
    ''' <summary>
    ''' A malformed string makes the connection constructor throw. result is then overwritten with
    ''' only the exception message, not appended to.
    ''' </summary>
    Shared Overloads Function TestConnection(ByVal connectionString As String, ByRef result As String) As Boolean
        Try
            Return TestConnection(New System.Data.OleDb.OleDbConnection(connectionString), result)
        Catch ex As Exception
            result = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The properties part of the report is built before opening. Then "Connection Success" or
    ''' "Connection Failure" is put in front of it. Returns False only when Open throws. The
    ''' password shows as one asterisk per character, so a six-character password prints as
    ''' [******].
    ''' </summary>
    Shared Overloads Function TestConnection(ByVal connection As System.Data.OleDb.OleDbConnection, ByRef result As String) As Boolean
        Dim res As Boolean = True

        result &= "Connection Properties:"
        result &= vbNewLine
        result &= "   Server   = " & GetServer(connection).Str2Name
        result &= vbNewLine
        result &= "   Database = " & GetDatabase(connection).Str2Name
        result &= vbNewLine
        result &= "   User     = " & GetUser(connection).Str2Name
        result &= vbNewLine
        result &= "   Password = " & CharForLength("*"c, GetPassword(connection).Length).Str2Name

        Try
            connection.Open()
            result = "Connection Success" & vbNewLine & vbNewLine & result
        Catch ex As Exception
            result = "Connection Failure" & vbNewLine & vbNewLine & result
            result &= vbNewLine & vbNewLine
            result &= "Message:"
            result &= vbNewLine
            result &= ex.Message
            res = False
        Finally
            ' Close runs whether or not Open succeeded, so the test does not leave the connection
            ' open.
            connection.Close()
        End Try

        Return res
    End Function
    Shared Overloads Function GetServer(ByVal connectionString As String) As String
        Return New OleDbConnect(connectionString).Server
    End Function
    Shared Overloads Function GetServer(ByVal connection As System.Data.OleDb.OleDbConnection) As String
        Return connection.DataSource
    End Function
    Shared Overloads Function GetDatabase(ByVal connectionString As String) As String
        Return New OleDbConnect(connectionString).Database
    End Function
    Shared Overloads Function GetDatabase(ByVal connection As System.Data.OleDb.OleDbConnection) As String
        Return connection.Database
    End Function
    Shared Overloads Function GetUser(ByVal connectionString As String) As String
        Return New OleDbConnect(connectionString).User
    End Function
    Shared Overloads Function GetUser(ByVal connection As System.Data.OleDb.OleDbConnection) As String
        Return New OleDbConnect(connection).User
    End Function
    Shared Overloads Function GetPassword(ByVal connectionString As String) As String
        Return New OleDbConnect(connectionString).Password
    End Function
    Shared Overloads Function GetPassword(ByVal connection As System.Data.OleDb.OleDbConnection) As String
        Return New OleDbConnect(connection).Password
    End Function
End Class
''' <summary>
''' Same shape and rules as OleDbConnect, for SqlClient connection strings.
''' </summary>
Public Class SqlConnect
    Protected Friend Server As String
    Protected Friend Database As String
    Protected Friend User As String
    Protected Friend Password As String
    Sub New(Server As String, Database As String)
        Me.Server = Server
        Me.Database = Database
        Me.User = ""
        Me.Password = ""
    End Sub
    Sub New(Server As String, Database As String, User As String, Password As String)
        Me.Server = Server
        Me.Database = Database
        Me.User = User
        Me.Password = EncryptDecrypt.Decrypt(Password)
    End Sub
    Sub New(ByVal connectionString As String)
        Me.Server = ""
        Me.Database = ""
        Me.User = ""
        Me.Password = ""
        Try
            ' If SqlConnection rejects the connection string, all four fields stay empty and no
            ' exception reaches the caller.
            Fill(New System.Data.SqlClient.SqlConnection(connectionString))
        Catch
        End Try
    End Sub
    Sub New(ByVal connection As System.Data.SqlClient.SqlConnection)
        Me.Server = ""
        Me.Database = ""
        Me.User = ""
        Me.Password = ""
        Call Fill(connection)
    End Sub
    Private Sub Fill(ByVal connection As System.Data.SqlClient.SqlConnection)
        Try
            Me.Server = connection.DataSource
            Me.Database = connection.Database
            Dim List As List(Of String) = connection.ConnectionString.Split(";").ToList
            Me.User = ""
            For Each item As String In List
                If item.ToUpper.Replace(" ", "").Contains("USERID") Then
                    Me.User = item.SafeSubstring(item.IndexOf("=") + 1).Trim
                End If
            Next
            Me.Password = ""
            For Each item As String In List
                If item.ToUpper.Replace(" ", "").Contains("PASSWORD") Then
                    Me.Password = EncryptDecrypt.Decrypt(item.SafeSubstring(item.IndexOf("=") + 1).Trim)
                End If
            Next
        Catch
            Me.Server = ""
            Me.Database = ""
            Me.User = ""
            Me.Password = ""
        End Try
    End Sub
    Function Test() As Boolean
        Dim result As String = ""
        Return Test(result)
    End Function
    Function Test(ByRef result As String) As Boolean
        Return TestConnection(ToConnection, result)
    End Function
    Overrides Function ToString() As String
        Return NewConnectionString(Me.Server, Me.Database, Me.User, Me.Password)
    End Function
    Function ToConnection() As System.Data.SqlClient.SqlConnection
        Return New System.Data.SqlClient.SqlConnection(ToString())
    End Function
    Function Copy() As SqlConnect
        Return CType(MemberwiseClone(), SqlConnect)
    End Function
    Shared Function NewConnection(ByVal Server As String, ByVal Database As String) As System.Data.SqlClient.SqlConnection
        Return New System.Data.SqlClient.SqlConnection(NewConnectionString(Server, Database))
    End Function
    Shared Function NewConnection(ByVal Server As String, ByVal Database As String, ByVal User As String, ByVal Password As String) As System.Data.SqlClient.SqlConnection
        Return New System.Data.SqlClient.SqlConnection(NewConnectionString(Server, Database, User, Password))
    End Function
    Shared Function NewConnectionString(ByVal Server As String, ByVal Database As String) As String
        ' Uses Windows authentication through SSPI, so no credentials are written into the string.
        Return "Data Source=" & Server & ";Initial Catalog=" & Database & ";Integrated Security=SSPI"
    End Function
    Shared Function NewConnectionString(ByVal Server As String, ByVal Database As String, ByVal User As String, ByVal Password As String) As String
        ' Both values must be blank after TrimSet to fall back to integrated security.
        If User.TrimSet = "" And Password.TrimSet = "" Then
            Return NewConnectionString(Server, Database)
        Else
            Return "Data Source=" & Server & ";Initial Catalog=" & Database & ";Persist Security Info=True;User ID=" & User & ";Password=" & Password
        End If
    End Function
    Shared Overloads Function TestConnection(ByVal connectionString As String) As Boolean
        Dim result As String = ""
        Return TestConnection(connectionString, result)
    End Function
    Shared Overloads Function TestConnection(ByVal connection As System.Data.SqlClient.SqlConnection) As Boolean
        Dim result As String = ""
        Return TestConnection(connection, result)
    End Function
    Shared Overloads Function TestConnection(ByVal connectionString As String, ByRef result As String) As Boolean
        Try
            Return TestConnection(New System.Data.SqlClient.SqlConnection(connectionString), result)
        Catch ex As Exception
            result = ex.Message
            Return False
        End Try
    End Function
    Shared Overloads Function TestConnection(ByVal connection As System.Data.SqlClient.SqlConnection, ByRef result As String) As Boolean
        Dim res As Boolean = True

        result &= "Connection Properties:"
        result &= vbNewLine
        result &= "   Server   = " & GetServer(connection).Str2Name
        result &= vbNewLine
        result &= "   Database = " & GetDatabase(connection).Str2Name
        result &= vbNewLine
        result &= "   User     = " & GetUser(connection).Str2Name
        result &= vbNewLine
        result &= "   Password = " & CharForLength("*"c, GetPassword(connection).Length).Str2Name

        Try
            connection.Open()
            result = "Connection Success" & vbNewLine & vbNewLine & result
        Catch ex As Exception
            result = "Connection Failure" & vbNewLine & vbNewLine & result
            result &= vbNewLine & vbNewLine
            result &= "Message:"
            result &= vbNewLine
            result &= ex.Message
            res = False
        Finally
            connection.Close()
        End Try

        Return res
    End Function
    Shared Overloads Function GetServer(ByVal connectionString As String) As String
        Return New SqlConnect(connectionString).Server
    End Function
    Shared Overloads Function GetServer(ByVal connection As System.Data.SqlClient.SqlConnection) As String
        Return connection.DataSource
    End Function
    Shared Overloads Function GetDatabase(ByVal connectionString As String) As String
        Return New SqlConnect(connectionString).Database
    End Function
    Shared Overloads Function GetDatabase(ByVal connection As System.Data.SqlClient.SqlConnection) As String
        Return connection.Database
    End Function
    Shared Overloads Function GetUser(ByVal connectionString As String) As String
        Return New SqlConnect(connectionString).User
    End Function
    Shared Overloads Function GetUser(ByVal connection As System.Data.SqlClient.SqlConnection) As String
        Return New SqlConnect(connection).User
    End Function
    Shared Overloads Function GetPassword(ByVal connectionString As String) As String
        Return New SqlConnect(connectionString).Password
    End Function
    Shared Overloads Function GetPassword(ByVal connection As System.Data.SqlClient.SqlConnection) As String
        Return New SqlConnect(connection).Password
    End Function
End Class
Public Module Extensions
    ''' <summary>
    ''' Converts a string to a SQL field name. If the value is null or DBNull,
    ''' the value "NULL" is returned.  Otherwise, the value is surrounded
    ''' by square brackets and any single-quotes within the value are escaped.
    ''' </summary>
    ''' 
    ''' <param name="s"> String representing a SQL field name.
    ''' If Empty space, the function returns []. </param>
    ''' 
    ''' <returns>Returns the string value as a SQL field name</returns>
    ''' 
    <System.Runtime.CompilerServices.Extension> _
    Public Function Str2Name(ByVal s As IConvertible) As String
        ' The value is first escaped and quoted by Str2Field, then the outer quotes are swapped
        ' for brackets. For example, "ab" becomes "'ab'" and then "[ab]".
        If s Is Nothing OrElse s Is DBNull.Value Then
            Return "NULL"
        Else
            Dim str As String = s.ToType(s.GetType, CultureInfo.CurrentCulture)
            Dim f As String = str.Str2Field
            ' A value that trims to nothing gives "''" here, which is returned as "[]".
            If f = "''" Then
                Return "[]"
            Else
                Return "[" & f.SafeSubstring(1, f.Length - 2) & "]"
            End If
        End If
    End Function
    ''' <summary>
    ''' Converts a string to a SQL field. If the value is null or DBNull,
    ''' the value "NULL" is returned.  Otherwise, the value is surrounded
    ''' by single-quotes and any single-quotes within the value are escaped.
    ''' </summary>
    ''' 
    ''' <param name="s"> String representing a SQL field.</param>
    ''' 
    ''' <returns>Returns the string value as a SQL field</returns>
    ''' 
    <System.Runtime.CompilerServices.Extension> _
    Public Function Str2Field(ByVal s As IConvertible) As String
        Return Str2Field(s, False, False)
    End Function
    ''' <summary>
    ''' Converts a string value to a SQL field. If the value is null or DBNull,
    ''' the value "NULL" is returned. Otherwise, the value is surrounded
    ''' by single-quotes, any single-quotes within the value are escaped, and wild
    ''' cards are added as specified.
    ''' </summary>
    ''' 
    ''' <param name="s"> String value to convert to SQL field.</param>
    ''' 
    ''' <returns>Returns the string value as a SQL field</returns>
    ''' 
    <System.Runtime.CompilerServices.Extension> _
    Public Function Str2Field(ByVal s As IConvertible, ByVal LeftWildCard As Boolean, ByVal RightWildcard As Boolean) As String
        If s Is Nothing OrElse s Is DBNull.Value Then
            Return "NULL"
        Else
            ' Trimming happens after escaping and before the wildcards are added. So " ab " with
            ' both wildcards gives "'%ab%'", and an all-space value gives "''".
            Return "'" & If(LeftWildCard, "%", "") & CStr(s.ToType(s.GetType, CultureInfo.CurrentCulture)).Replace("'", "''").Trim & If(RightWildcard, "%", "") & "'"
        End If
    End Function
    ''' <summary>
    ''' Converts a datetime to a SQL field. If the string representation of the
    ''' datetime is inconvertible, the value "NULL" is returned.
    ''' Otherwise, the value is surrounded by single-quotes.
    ''' </summary>
    ''' 
    ''' <param name="d"> Datetime to convert to SQL field.</param>
    ''' 
    ''' <returns>Returns the datetime as a SQL field</returns>
    ''' 
    <System.Runtime.CompilerServices.Extension> _
    Public Function Date2Field(ByVal d As Date) As String
        ' d is a Date, so it is turned into text through the current culture and parsed back. The
        ' literal carries the sortable ISO 8601 form, which SQL Server reads the same in any language.
        Dim newDate As DateTime
        If DateTime.TryParse(d, newDate) Then
            Return d.ToString("s").Str2Field
        Else
            Return "NULL"
        End If
    End Function

    ''' <summary>
    ''' Converts a number to a SQL field. If the number is null, an empty string, or
    ''' the string is inconvertible, the value "NULL" or 0 is returned depending on
    ''' the value of the parameter **Nullable**. Otherwise, the number is converted 
    ''' and returned.
    ''' </summary>
    ''' 
    ''' <param name="n"> Number value to convert to SQL field.</param>
    ''' 
    ''' <returns>Returns the number as a SQL field</returns>
    ''' 
    <System.Runtime.CompilerServices.Extension> _
    Public Function Num2Field(ByVal n As IConvertible, Optional ByVal Nullable As Boolean = False) As String
        Dim s As String
        ' This default is returned when n is null, DBNull, empty or not parsable as a number.
        If Nullable Then
            s = "NULL"
        Else
            s = "0"
        End If

        If n IsNot Nothing AndAlso n IsNot DBNull.Value Then
            Dim num As String = n.ToType(n.GetType, CultureInfo.CurrentCulture)
            If num <> "" Then
                Dim d As Decimal
                ' Currency style accepts a currency symbol, thousands separators and parentheses
                ' for negatives in the current culture. For example, "$1,234.50" under en-US gives
                ' 1234.50.
                If Decimal.TryParse(num, NumberStyles.Currency, CultureInfo.CurrentCulture, d) Then
                    ' The Decimal becomes text through the invariant culture, keeping its scale and
                    ' the dot, so 1234.50 stays "1234.50" under any culture.
                    s = d.ToString(CultureInfo.InvariantCulture)
                End If
            End If
        End If
        Return s
    End Function

    ''' <summary>
    ''' Converts a boolean to a SQL field. If the boolean is null  or of the incorrect
    ''' data type, the value 0 corresponding to FALSE is returned. Otherwise, a value
    ''' of 1 or 0 is returned as dictated by the boolean.
    ''' </summary>
    ''' 
    ''' <param name="b"> Boolean value to convert to SQL field.</param>
    ''' 
    ''' <returns>Returns 1 for TRUE, 0 for FALSE</returns>
    ''' 
    <System.Runtime.CompilerServices.Extension> _
    Public Function Bool2Field(ByVal b As IConvertible) As String
        Dim s As String = "0"
        If b IsNot Nothing AndAlso b IsNot DBNull.Value Then
            ' Only Boolean and Integer values are read. Any other type, including the string
            ' "True" or a Long, yields "0". For an Integer, any nonzero value gives "1".
            If TypeOf b Is Boolean OrElse TypeOf b Is Integer Then
                Dim b1 As Boolean = b.ToBoolean(CultureInfo.CurrentCulture)
                If b1 Then
                    s = "1"
                End If
            End If
        End If
        Return s
    End Function

    ''' <summary>
    ''' Maps a CLR type to a SqlDbType by matching the type's Name against the DbType members.
    ''' Setting DbType on a SqlParameter also sets its SqlDbType, so Int32 gives DbType.Int32 and
    ''' then SqlDbType.Int.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension> _
    Public Function GetSqlDbType(ByVal typ As Type) As SqlDbType
        Dim p As New SqlParameter

        Dim tc As System.ComponentModel.TypeConverter = System.ComponentModel.TypeDescriptor.GetConverter(p.DbType)
        If tc.CanConvertFrom(typ) Then
            p.DbType = tc.ConvertFrom(typ.Name)
        Else
            ' A type name with no matching DbType member throws here. The exception is discarded
            ' and the parameter's default type is returned.
            Try
                p.DbType = tc.ConvertFrom(typ.Name)
            Catch ex As Exception

            End Try
        End If
        Return p.SqlDbType
    End Function
End Module
End Namespace
