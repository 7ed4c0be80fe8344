''' <summary>
''' Plain data holder with six auto-implemented properties and no behavior of its own.
''' </summary>
Public Class sqliteTableStructure
    Public Property cid As Long
    Public Property name As String
    Public Property type As String
    Public Property notnull As Long
    Public Property dfltvalue As String
    Public Property pk As Long
End Class
