''' <summary>
''' Pairs an offline table name with a procedure string; the constructor sets both, and each
''' property reads or replaces its backing field directly.
''' </summary>
Public Class DataToSync
    Private _offlineTableName As String
    Private _procedure As String

    ''' <summary>
    ''' Neither value is checked here or in the setters, so Nothing or empty strings are stored as
    ''' given.
    ''' </summary>
    Public Sub New(pOfflineTableName As String, pProcedure As String)
        _offlineTableName = pOfflineTableName
        _procedure = pProcedure
    End Sub

    Public Property OfflineTableName As String
        Get
            Return _offlineTableName
        End Get
        Set(value As String)
            _offlineTableName = value
        End Set
    End Property

    Public Property Procedure As String
        Get
            Return _procedure
        End Get
        Set(value As String)
            _procedure = value
        End Set
    End Property
End Class
