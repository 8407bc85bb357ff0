Namespace EXGRIDLib
''' <summary>
''' Holds values only, with no behavior; the strings start as Nothing and the integers as zero until
''' a caller sets them.
''' </summary>
Public Class ExGridTreeItemData

    Public Property Code As String
    Public Property Name As String

    Public Property NodeKey As String
    Public Property FNodeKey As String
    Public Property Offset As Integer
    Public Property Item As Integer
End Class

End Namespace
