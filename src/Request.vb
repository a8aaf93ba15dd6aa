' The request that the engine's pages read as an ASP page does: query string and form values by name.
Public Class Request
    Public ReadOnly QueryString As New NameValueCollection
    Public ReadOnly Form As New NameValueCollection

    ' Adds the name=value pairs of "name=value&name=value&", URL-decoded.
    Public Sub AddQueryStringData(ByVal s As String)
        AddPairs(QueryString, s)
    End Sub

    Public Sub AddPostData(ByVal s As String)
        AddPairs(Form, s)
    End Sub

    Private Shared Sub AddPairs(ByVal colValues As NameValueCollection, ByVal s As String)
        For Each sPair As String In s.Split("&"c)
            If sPair <> "" Then
                Dim aPair() As String = sPair.Split(New Char() {"="c}, 2)
                colValues.Add(Decode(aPair(0)), If(aPair.Length > 1, Decode(aPair(1)), ""))
            End If
        Next
    End Sub

    Private Shared Function Decode(ByVal s As String) As String
        Return Uri.UnescapeDataString(s.Replace("+", " "))
    End Function
End Class
