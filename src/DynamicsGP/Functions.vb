Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Namespace DynamicsGP
Public Module Functions

    ''' <summary>
    ''' This function will take in an object and convert it to an XML string using the XML Serialization
    ''' Attributes available through .NET Please reference MSDN for more information on serialize.
    ''' </summary>
    ''' <typeparam name="T">Type is determined automatically by variable you pass into the function</typeparam>
    ''' <param name="o">Variable to serialize into an XML string.</param>
    ''' <returns>String type</returns>
    ''' <remarks>
    ''' I hate to add invalid return types to functions but due to the nature of XML Serialization I have 
    ''' done it here. If the function returns an empty string, 
    ''' then you will have to use the other Serialize2String function for error messages to display.
    ''' </remarks>
    Public Function SerializeType2String(Of T)(o As T) As String

        Return SerializeType2String(Of T)(o, "")

    End Function

    ''' <summary>
    ''' This function will take in an object and convert it to an XML string using the XML Serialization
    ''' Attributes available through .NET Please reference MSDN for more information on serialize.
    ''' </summary>
    ''' <typeparam name="T">Type is determined automatically by variable you pass into the function</typeparam>
    ''' <param name="o">Variable to serialize into an XML string.</param>
    ''' <param name="result">Will hold the exception message if there was a problem.</param>
    ''' <returns></returns>
    Public Function SerializeType2String(Of T)(o As T, ByRef result As String) As String
        Dim sXML As String = ""

        Dim sm As New MemoryStream()
        Try
            Dim s As New XmlSerializer(GetType(T))
            Dim xdoc As New XmlDocument()

            s.Serialize(sm, o)
            sm.Position = 0
            xdoc.Load(sm)
            sXML = xdoc.OuterXml

        Catch ex As Exception
            result = ex.Message
        Finally
            sm.Close()
        End Try

        Return sXML
    End Function

End Module
End Namespace
