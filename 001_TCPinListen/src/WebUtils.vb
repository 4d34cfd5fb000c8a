''' <summary>
''' Helpers for reading HTTP responses.
''' </summary>
Public Class WebUtils
    ''' <summary>
    ''' The Encoding named by the charset of the response's Content-Type, else the fallback.
    ''' </summary>
    Public Shared Function GetEncodingFrom(ByVal headers As System.Net.WebHeaderCollection, ByVal fallback As System.Text.Encoding) As System.Text.Encoding
        Try
            Dim Tipo As New System.Net.Mime.ContentType(headers(System.Net.HttpResponseHeader.ContentType))
            If Not String.IsNullOrEmpty(Tipo.CharSet) Then Return System.Text.Encoding.GetEncoding(Tipo.CharSet)
        Catch ex As Exception
        End Try
        Return fallback
    End Function
End Class
