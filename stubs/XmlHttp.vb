' Stand-in for the MSXML2.XMLHTTP COM class that CreateObject makes: a plain HTTP request over
' the framework's HttpWebRequest, with only the members SyneTec calls.
<Runtime.InteropServices.ProgId("MSXML2.XMLHTTP")>
Public Class XMLHTTP
    Private oRequest As Net.HttpWebRequest
    Public Property Status As Integer
    Public Property responseText As String = ""

    ''' <summary>
    ''' Ignores async: Send always blocks until the body is read, while MSXML's Send returns at once
    ''' when async is True.
    ''' </summary>
    Public Sub Open(method As String, url As String, async As Boolean)
        oRequest = CType(Net.WebRequest.Create(url), Net.HttpWebRequest)
        oRequest.Method = method
    End Sub

    Public Sub setRequestHeader(name As String, value As String)
        If String.Equals(name, "Accept", StringComparison.OrdinalIgnoreCase) Then
            oRequest.Accept = value
        Else
            oRequest.Headers(name) = value
        End If
    End Sub

    Public Sub Send()
        Dim oResponse As Net.HttpWebResponse
        Try
            oResponse = CType(oRequest.GetResponse(), Net.HttpWebResponse)
        Catch ex As Net.WebException When ex.Response IsNot Nothing
            oResponse = CType(ex.Response, Net.HttpWebResponse)
        End Try
        Using oResponse
            Status = CInt(oResponse.StatusCode)
            Using reader As New IO.StreamReader(oResponse.GetResponseStream())
                responseText = reader.ReadToEnd()
            End Using
        End Using
    End Sub
End Class
