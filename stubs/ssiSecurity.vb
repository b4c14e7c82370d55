' Stand-in for the licence-key generator ssiSecurity.clsSecurity. The real generator can't be had
' here; this one always refuses: it makes no key, and its answer never equals a cs5.ini entry.
Namespace ssiSecurity
    Public Class clsSecurity
        Public AppCode As String
        Public Param1 As String
        Public Param2 As String
        Public Param3 As String
        Public Param4 As String

        ''' <summary>Always refuses: a value no ini entry can hold (it holds a line break).</summary>
        Public Function fenrobexSerialNum() As String
            Return vbCrLf & "refused"
        End Function
    End Class
End Namespace
