Imports System.IO
Imports ObvaRix.CrystalReports
Imports ObvaRix.DynamicsGP
Imports Xunit

Public Class ReportAndSerializeTests

    <Fact>
    Public Sub GetReportPath_FindsReportInStartFolderOrAbove()
        Dim root As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))).FullName
        Dim start As String = Directory.CreateDirectory(Path.Combine(root, "a", "b")).FullName
        File.WriteAllText(Path.Combine(start, "Here.rpt"), "")
        File.WriteAllText(Path.Combine(root, "Up.rpt"), "")

        Assert.Equal(Path.Combine(start, "Here.rpt"), GetReportPath(start, "Here.rpt"))
        Assert.Equal(Path.Combine(root, "Up.rpt"), GetReportPath(start, " Up "))
        Assert.Equal("Could not Locate Report File.", GetReportPath(start, Guid.NewGuid.ToString("N")))
    End Sub

    Public Class Invoice
        Public Number As Integer
        Public Customer As String
    End Class

    Public Class NoDefaultConstructor
        Public Sub New(x As Integer)
        End Sub
    End Class

    <Fact>
    Public Sub SerializeType2String_WritesXmlOrReportsTheError()
        Dim xml As String = SerializeType2String(New Invoice With {.Number = 7, .Customer = "Contoso"})
        Assert.StartsWith("<?xml", xml)
        Assert.Contains("<Number>7</Number><Customer>Contoso</Customer>", xml)

        Dim result As String = ""
        Assert.Equal("", SerializeType2String(New NoDefaultConstructor(1), result))
        Assert.NotEqual("", result)
    End Sub

End Class
