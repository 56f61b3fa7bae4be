Namespace DynamicsGP
''' <summary>
''' Fixed dates for an empty date and the latest allowed date.
''' </summary>
Public Module GPConstants

    Public Const GPEmptyDate As Date = #1/1/1900#
    Public Const GPMaxDate As Date = #9/9/9999#

End Module
End Namespace
