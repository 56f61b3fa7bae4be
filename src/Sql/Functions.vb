Namespace Sql
Public Module Functions
    ''' <summary>
    ''' Returns the current system timedate in a fromat that SQL Server can process
    ''' </summary>
    ''' 
    ''' <returns>Returns the current timedate as a String containing the SQL field for
    ''' a timedate location</returns>
    ''' 
    Public Function Now2Field() As String
        ' Uses the sortable ISO 8601 form, which SQL Server reads the same in any language,
        ' wrapped in single quotes.
        Return "'" & Date.Now.ToString("s") & "'"
    End Function
    ''' <summary>
    ''' Returns a number of blank spaces in a string format that represents a SQL field
    ''' </summary>
    ''' 
    ''' <param name="num"> Number of empty spaces to be returned as a SQL field.</param>
    ''' 
    ''' <returns>String representing the blank SQL field for the given number of blank spaces</returns>
    ''' 
    Public Function Space2Field(ByVal num As Integer) As String
        Return "'" & Misc.CharForLength(" "c, num) & "'"
    End Function
    ''' <summary>
    ''' If objs contains only null or DBNull.Value items, or is empty, this method returns Nothing,
    ''' otherwise it returns the first item in objs that is neither.
    ''' </summary>
    ''' 
    ''' <param name="objs">Objects to test.</param>
    ''' 
    ''' <returns>If objs contains only null or DBNull.Value items, or is empty, this method returns Nothing,
    ''' otherwise it returns the first item in objs that is neither.</returns>
    ''' 
    Public Function Coalesce(ByVal ParamArray objs() As Object) As Object
        ' Only Nothing and DBNull.Value are skipped. Zero, False and empty strings count as
        ' values, so Coalesce(DBNull.Value, 0, 5) returns 0. An empty argument list returns
        ' Nothing.
        For Each obj As Object In objs
            If Not (obj Is Nothing Or obj Is DBNull.Value) Then
                Return obj
            End If
        Next
        Return Nothing
    End Function
End Module
End Namespace
