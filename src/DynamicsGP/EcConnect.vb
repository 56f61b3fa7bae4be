Namespace DynamicsGP
Public Class EcConnect

    'Present the properties as string because they can also be 
    'represented by a diffrent type like an enumerator.
    Protected Friend Server As String
    Protected Friend Database As String

    Sub New(Server As String, Database As String)

        Me.Server = Server
        Me.Database = Database

    End Sub

    Sub New(eConnectConnectionString As String)

        Server = Sql.SqlConnect.GetServer(eConnectConnectionString)
        Database = Sql.SqlConnect.GetDatabase(eConnectConnectionString)

    End Sub

    Overrides Function ToString() As String

        Return NewConnectionString(Server, Database)

    End Function

    ''' <summary>
    ''' This function is advised to use as a guide. When developing user interfaces 
    ''' you could use this function to create your default string for you so when you 
    ''' pass an EcConnect class into your parts of the program it always is a standard string.
    ''' 
    ''' You can pass any server and any database but you should use the GetServers and GetCompanies 
    ''' function to test your string before passing this along into your code.
    ''' </summary>
    ''' <param name="Server"></param>
    ''' <param name="Database"></param>
    ''' <returns>If successful, returns something similar to
    ''' "Data Source=ServerName;Initial Catalog=CompanyID;Integrated Security=SSPI; Persist Security Info=False; packet size=4096"
    ''' where "ServerName" will be Server and "CompanyID" will be Database passed in.
    ''' </returns>
    ''' <remarks>This code should work correctly for all versions of eConnect and does not change with GP version
    ''' allowing you to be version independent with your eConnect calls. </remarks>
    Public Shared Function NewConnectionString(Server As String, Database As String) As String
        Return "Data Source=" & Server & ";Initial Catalog=" & Database & ";Integrated Security=SSPI; Persist Security Info=False; packet size=4096"
    End Function

    Public Shared Function TestConnection(eConnectConnectionString As String) As Boolean
        Return Sql.SqlConnect.TestConnection(eConnectConnectionString)
    End Function

    Public Shared Function TestConnection(eConnectConnectionString As String, ByRef result As String) As Boolean
        Return Sql.SqlConnect.TestConnection(eConnectConnectionString, result)
    End Function

    ''' <summary>
    ''' This function will pull the server name from the eConnect connection string
    ''' </summary>
    ''' <param name="eConnectConnectionString">eConnect connection string</param>
    ''' <returns>Server Name or empty string if an error occurs</returns>
    Public Shared Function GetServer(eConnectConnectionString As String) As String
        Return Sql.SqlConnect.GetServer(eConnectConnectionString)
    End Function

    ''' <summary>
    ''' This function will pull the company database name from the eConnect connection string
    ''' </summary>
    ''' <param name="eConnectConnectionString">eConnect connection string</param>
    ''' <returns>Company Database name or empty string if an error occurs</returns>
    Public Shared Function GetDatabase(eConnectConnectionString As String) As String
        Return Sql.SqlConnect.GetDatabase(eConnectConnectionString)
    End Function

End Class
End Namespace
