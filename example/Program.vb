Imports System.IO
Imports ObvaRix.Encryption
Imports ObvaRix.Excel

Module Program
    Sub Main()
        Dim dt As New DataTable("Orders")
        dt.Columns.Add("Item", GetType(String))
        dt.Columns.Add("Quantity", GetType(Integer))
        dt.Rows.Add("Paper", 5)
        dt.Rows.Add("Ink", 2)

        Dim fullPath As String = Path.Combine(Path.GetTempPath(), "ObvaRixExample.xlsx")
        File.Delete(fullPath)
        Dim result As String = ""
        If Not XlsxConverter.ToExcel(dt, fullPath, result) Then
            Console.WriteLine("ToExcel failed: " & result)
            Return
        End If
        Dim back As DataTable = XlsxConverter.ToDataTable(fullPath)
        Console.WriteLine("Rows read back from " & fullPath & ":")
        For Each row As DataRow In back.Rows
            Console.WriteLine("  " & String.Join(", ", row.ItemArray))
        Next

        Dim tdes = Security.Cryptography.TripleDES.Create()
        CryptoKey = Convert.ToBase64String(tdes.Key)
        CryptoIV = Convert.ToBase64String(tdes.IV)
        Dim secret As String = Encrypt("Hello, ObvaRix")
        Console.WriteLine("Encrypted: " & secret)
        Console.WriteLine("Decrypted: " & Decrypt(secret))
    End Sub
End Module
