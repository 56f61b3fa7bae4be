Imports System.IO
Imports System.Linq

Namespace CrystalReports
Public Module Functions

    ''' <summary>
    ''' Finds a report for you on the system automatically. 
    ''' Begins searching from where the code is executing
    ''' </summary>
    ''' <param name="ReportName">The name of the report you wish to locate</param>
    ''' <returns>if ReportName can be located, returns path to report else returns 
    ''' the string "Could not locate Report File."</returns>
    ''' <remarks>This function may take some time to locate your report if it is very far away. 
    ''' I have also experienced times when the function HUNG on certain SharePoint directories.
    ''' 
    ''' If you feel you have to use this feature, put some alert on your form that states to the 
    ''' user that you are looking for the report and that your application is not hung, just busy.
    ''' 
    ''' Any precision you can add to your search can only help you.</remarks>
    Public Function GetReportPath(ReportName As String) As String
        Return GetReportPath(Directory.GetCurrentDirectory, ReportName)
    End Function

    ''' <summary>
    ''' Finds a report for you on the system automatically. Begins searching 
    ''' from the StartDirectory and goes up until it finds the report. Change the StartDirectory 
    ''' parameter to any DOS Style path you would like. Ex: GetReportPath("\\PathToYourReports\","ReportName")
    ''' </summary>
    ''' <param name="StartDirectory">The directory you wish to begin searching</param>
    ''' <param name="ReportName">The name of the report you wish to locate</param>
    ''' <returns>if ReportName can be located, returns path to report else returns 
    ''' the string "Could not locate Report File."</returns>
    ''' <remarks>This function may take some time to locate your report if it is very far away. 
    ''' I have also experienced times when the function HUNG on certain SharePoint directories.
    ''' 
    ''' If you feel you have to use this feature, put some alert on your form that states to the 
    ''' user that you are looking for the report and that your application is not hung, just busy.
    ''' 
    ''' Any precision you can add to your search can only help you.</remarks>
    Public Function GetReportPath(StartDirectory As String, ReportName As String) As String
        ReportName = ReportName.Trim
        If Path.GetExtension(ReportName) <> ".rpt" Then
            ReportName = Path.ChangeExtension(ReportName, "rpt")
        End If
        Dim loopCounter = 0
        Dim directory = New DirectoryInfo(StartDirectory)
        Dim file As FileInfo = New FileInfo(directory.FullName + "\" & ReportName)
        While (Not file.Exists) And (loopCounter <> 1000) And (directory.Parent IsNot Nothing)
            directory = directory.Parent
            file = New FileInfo(Path.Combine(directory.FullName, ReportName))
            loopCounter += 1
        End While
        Return If((Not file.Exists), "Could not Locate Report File.", file.FullName)
    End Function
End Module
End Namespace
