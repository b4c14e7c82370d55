''' <summary>
''' Holds one backup interval choice as a code, a display text and a sort order. The order is stored
''' internally as a Short but read and written as a String, so callers pass and receive text such as
''' "3", which round-trips to 3 and back to "3".
''' </summary>
Public Class BackupIntervalItem
    Private _BackupIntervalTypeCode As String
    Private _BackupIntervalType As String
    Private _BackupIntervalOrder As Short
    Public Sub New(BackupIntervalTypeCode As String, BackupIntervalType As String, BackupIntervalOrder As Integer)
        ' This method will initialize the class

        _BackupIntervalTypeCode = BackupIntervalTypeCode
        _BackupIntervalType = BackupIntervalType
        ' CShort narrows the Integer argument, so an order outside -32768 to 32767 makes the
        ' constructor throw an OverflowException.
        _BackupIntervalOrder = CShort(BackupIntervalOrder)

    End Sub

    Public Property BackupIntervalTypeCode() As String
        Get
            Return _BackupIntervalTypeCode
        End Get
        Set(ByVal value As String)
            _BackupIntervalTypeCode = value
        End Set
    End Property

    Public Property BackupIntervalType() As String
        Get
            Return _BackupIntervalType
        End Get
        Set(ByVal value As String)
            _BackupIntervalType = value
        End Set
    End Property

    Public Property BackupIntervalOrder() As String
        Get
            Return CStr(_BackupIntervalOrder)
        End Get
        Set(ByVal value As String)
            ' CShort parses the text, so a non-numeric value or one beyond the Short range throws
            ' here and the stored order stays as it was.
            _BackupIntervalOrder = CShort(value)
        End Set
    End Property

End Class
