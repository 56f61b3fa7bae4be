' Holds constants for runs of two and three CR LF line breaks.
Namespace Misc
Public Module MiscConstants
#Region "Constants"
    Public Const vbCrLf2 As String = vbCrLf & vbCrLf
    ''' <summary>
    ''' Built on vbCrLf2, so it holds three CR LF pairs.
    ''' </summary>
    Public Const vbCrLf3 As String = vbCrLf2 & vbCrLf
#End Region
End Module
End Namespace
