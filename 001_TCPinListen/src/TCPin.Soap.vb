' Converts call-record search results from JSON into semicolon-separated text, and maps configured
' encoding names to Encoding objects. The records come from the web service client's cdrSearch
' call. SoapGardeVo parses the returned JSON into a DataSet and walks only its first table, row by
' row. It writes a header line of column names, then one line per row, rewriting date-like values
' into fixed formats. EncodingColeta and the certificate callback stand alone, and MySection only
' carries a name string.
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.Net.Sockets
Imports System.Text
Imports MySql.Data.MySqlClient
Imports System.Net.FtpWebRequest
Imports System.Net.WebClient
Imports System.Diagnostics.Process
Imports System.Security.Principal
Imports System.Security.Permissions
Imports System.Security.Policy
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Mail
Imports Microsoft.VisualBasic.FileIO
Imports System.Security.Cryptography
Imports System.Web.Services.Protocols
Imports System.Web.Services
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Collections.Generic


Partial Public Class TCPin
    Inherits System.ServiceProcess.ServiceBase

    Function SoapGardeVo(ByVal requestUrl As String, Token As String, DataIni As String, DataFin As String, ByVal params As Hashtable) As String
        Try
            Dim response
            Dim num_campos As Integer

            Dim wsCall As New gardevo.WSUSCALL
            ' The response must be the text of a JSON object, because JObject.Parse throws
            ' otherwise. That exception reaches the caller through the rethrow below.
            response = wsCall.cdrSearch(Token, DataIni, DataFin, "", "", "")

            ' The JSON text is the String that cdrSearch returns.
            Dim m_jsonresponse As JObject = JObject.Parse(response)

            Dim dsResposta As Data.DataSet
            ' Newtonsoft.Json maps each top-level property holding an array to a DataTable, so
            ' Tables(0) below fails if the object has no such property.
            dsResposta = JsonConvert.DeserializeObject(Of Data.DataSet)(m_jsonresponse.ToString())

            Dim dt = dsResposta.Tables(0)

            Dim sbResultado As New System.Text.StringBuilder
            Dim str_campos As String = ""

            ' Every column name, including the last, gets a trailing semicolon; for example,
            ' columns id and start give "id;start;".
            For Each c As DataColumn In dt.Columns
                str_campos = str_campos & c.ColumnName & ";"
            Next

            Dim num_linhas As Integer = dsResposta.Tables(0).Rows.Count
            num_campos = dsResposta.Tables(0).Columns.Count

            sbResultado.AppendLine(str_campos)


            ' When the table has zero rows, only the header line is returned.
            For linha As Integer = 0 To num_linhas - 1
                Dim tmplinha As String = ""
                Dim dtReturn As DateTime
                For col As Integer = 0 To num_campos - 1
                    ' A value counts as a date only if it parses under the current culture, has at
                    ' least seven characters and contains a slash, dash or colon. Short values
                    ' such as "1-2" therefore stay unchanged.
                    If (DateTime.TryParse(dsResposta.Tables(0).Rows(linha).Item(col).ToString, dtReturn) And dsResposta.Tables(0).Rows(linha).Item(col).ToString.Length >= 7) AndAlso (dsResposta.Tables(0).Rows(linha).Item(col).ToString.Contains("/") Or dsResposta.Tables(0).Rows(linha).Item(col).ToString.Contains("-") Or dsResposta.Tables(0).Rows(linha).Item(col).ToString.Contains(":")) Then
                        ' Dates more than ten years back are written as the time of day only. For
                        ' example, 01/01/1900 08:15:00 becomes 08:15:00, while a recent date keeps
                        ' its day, month and year.
                        If (CDate(dsResposta.Tables(0).Rows(linha).Item(col).ToString) < Date.Now.AddYears(-10)) Then
                            tmplinha = tmplinha & CDate(dsResposta.Tables(0).Rows(linha).Item(col).ToString).ToString("HH:mm:ss") & ";"
                        Else
                            ' The slash in this custom format is replaced by the current culture's
                            ' date separator.
                            tmplinha = tmplinha & CDate(dsResposta.Tables(0).Rows(linha).Item(col).ToString).ToString("dd/MM/yyyy HH:mm:ss") & ";"
                        End If
                    Else
                        ' Values that are not dates are copied as text, and DBNull becomes an
                        ' empty field between semicolons.
                        tmplinha = tmplinha & dsResposta.Tables(0).Rows(linha).Item(col).ToString & ";"
                    End If

                Next

                sbResultado.AppendLine(tmplinha)
            Next
            SoapGardeVo = sbResultado.ToString

        Catch ex As Exception
            Throw ex
        End Try

    End Function
    Public Function AcceptAllCertifications(ByVal sender As Object, ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        ' Returns True only when the standard chain and name checks reported no error, so only
        ' certificates that already validate are accepted.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function
    ''' <summary>
    ''' Numeric text is taken as a code page, so "28591" gives the same encoding as "ISO-8859-1". An
    ''' unrecognised name falls back to the system default, while an unsupported code page makes
    ''' GetEncoding throw, and that exception is rethrown.
    ''' </summary>
    Private Function EncodingColeta(ByVal Encoding As String) As System.Text.Encoding
        Try
            If IsNumeric(Encoding) Then
                Return System.Text.Encoding.GetEncoding(CInt(Encoding))
            Else
                Select Case Encoding
                    Case "Default"
                        Return System.Text.Encoding.Default
                    Case "ASCII"
                        Return System.Text.Encoding.ASCII
                    Case "BigEndianUnicode"
                        Return System.Text.Encoding.BigEndianUnicode
                    Case "Unicode"
                        Return System.Text.Encoding.Unicode
                    Case "UTF32"
                        Return System.Text.Encoding.UTF32
                    Case "UTF7"
                        Return System.Text.Encoding.UTF7
                    Case "UTF8"    'Padrão para leitura do Arquivo.csv
                        Return System.Text.Encoding.UTF8
                    Case "windows-1252 superset of ISO-8859-1"
                        Return System.Text.Encoding.GetEncoding(1252)
                    Case "ISO-8859-1"
                        Return System.Text.Encoding.GetEncoding(28591)
                    Case "ISO-8859-3"
                        Return System.Text.Encoding.GetEncoding(28593)
                    Case "ISO-8859-15"
                        Return System.Text.Encoding.GetEncoding(28605)
                    Case Else
                        Return System.Text.Encoding.Default
                End Select
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Class


''' <summary>
''' Holds one name string, which is set by the constructor and stays publicly writable afterwards.
''' </summary>
Public Class MySection
    Public Section As String

    Public Sub New(ByVal newName As String)
        Section = newName
    End Sub
End Class
