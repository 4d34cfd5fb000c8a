' Stand-in for the gardevo SOAP service (binding urn:WSUSCALL), which can't be had on this
' machine (issue 6). A console program on HttpListener that answers the one operation TCPin
' calls, cdrSearch, as the RPC message gardevo/WSUSCALL.vb's SoapHttpClientProtocol sends it:
' the call records of the data file whose "calldate" falls from dataini to datafin (both
' included) come back in the "return" element as the JSON text {"cdr": [ {field: value, ...}, ... ]}.
' The data file is a JSON array of records, read again on every call; the token and the origem,
' destino and idunico filters are not checked. Any other operation is answered with a SOAP fault.
'   mono GardevoSoap.exe <prefix, e.g. http://127.0.0.1:18089/WSUSCALL/> [data file]
' (data file: cdr.json beside the program)
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module GardevoSoap
    Const strSoapEnv As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Const strNs As String = "urn:WSUSCALL"

    Sub Main(ByVal args() As String)
        Dim strDados As String = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cdr.json"))
        Dim lsnSoap As New HttpListener
        lsnSoap.Prefixes.Add(args(0))
        lsnSoap.Start()
        Console.WriteLine("GardevoSoap on " & args(0) & ", data file " & strDados)
        Do
            Dim ctx As HttpListenerContext = lsnSoap.GetContext()
            Dim bytResposta() As Byte
            Try
                Dim xmlPedido As New XmlDocument
                xmlPedido.Load(ctx.Request.InputStream)
                Dim nsm As New XmlNamespaceManager(xmlPedido.NameTable)
                nsm.AddNamespace("s", strSoapEnv)
                Dim xmlOperacao As XmlElement = xmlPedido.SelectSingleNode("/s:Envelope/s:Body/*", nsm)
                If xmlOperacao Is Nothing OrElse xmlOperacao.LocalName <> "cdrSearch" OrElse xmlOperacao.NamespaceURI <> strNs Then
                    Throw New NotSupportedException("operation " & If(xmlOperacao Is Nothing, "(none)", "{" & xmlOperacao.NamespaceURI & "}" & xmlOperacao.LocalName) & " is not served by this stand-in")
                End If
                bytResposta = Envelope("cdrSearchResponse", CdrSearch(strDados, xmlOperacao("dataini").InnerText, xmlOperacao("datafin").InnerText))
                ctx.Response.StatusCode = 200
            Catch ex As Exception
                bytResposta = Envelope(Nothing, ex.Message)
                ctx.Response.StatusCode = 500
            End Try
            ctx.Response.ContentType = "text/xml; charset=utf-8"
            ctx.Response.ContentLength64 = bytResposta.Length
            ctx.Response.OutputStream.Write(bytResposta, 0, bytResposta.Length)
            ctx.Response.Close()
        Loop
    End Sub

    ' The records of the data file dated from dataini to datafin, as {"cdr": [...]}.
    Function CdrSearch(ByVal strDados As String, ByVal strIni As String, ByVal strFim As String) As String
        Dim dtIni As Date = Date.Parse(strIni, CultureInfo.InvariantCulture)
        Dim dtFim As Date = Date.Parse(strFim, CultureInfo.InvariantCulture)
        Dim rdr As New JsonTextReader(New StringReader(File.ReadAllText(strDados))) With {.DateParseHandling = DateParseHandling.None}
        Dim arrCdr As New JArray
        For Each objCdr As JObject In JArray.Load(rdr)
            Dim dtCdr As Date = Date.Parse(CStr(objCdr("calldate")), CultureInfo.InvariantCulture)
            If dtCdr >= dtIni AndAlso dtCdr <= dtFim Then arrCdr.Add(objCdr)
        Next
        Return New JObject(New JProperty("cdr", arrCdr)).ToString(Newtonsoft.Json.Formatting.None)
    End Function

    ' A SOAP 1.1 envelope: the RPC response element holding "return", or (strOperacao Nothing) a fault.
    Function Envelope(ByVal strOperacao As String, ByVal strTexto As String) As Byte()
        Dim ms As New MemoryStream
        Using w As XmlWriter = XmlWriter.Create(ms, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
            w.WriteStartElement("SOAP-ENV", "Envelope", strSoapEnv)
            w.WriteAttributeString("xmlns", "xsi", Nothing, "http://www.w3.org/2001/XMLSchema-instance")
            w.WriteAttributeString("xmlns", "xsd", Nothing, "http://www.w3.org/2001/XMLSchema")
            w.WriteStartElement("Body", strSoapEnv)
            If strOperacao Is Nothing Then
                w.WriteStartElement("Fault", strSoapEnv)
                w.WriteElementString("faultcode", "SOAP-ENV:Client")
                w.WriteElementString("faultstring", strTexto)
            Else
                w.WriteStartElement("ns1", strOperacao, strNs)
                w.WriteAttributeString("encodingStyle", strSoapEnv, "http://schemas.xmlsoap.org/soap/encoding/")
                w.WriteStartElement("return")
                w.WriteAttributeString("type", "http://www.w3.org/2001/XMLSchema-instance", "xsd:string")
                w.WriteString(strTexto)
                w.WriteEndElement()
            End If
            w.WriteEndElement()
            w.WriteEndElement()
            w.WriteEndElement()
        End Using
        Return ms.ToArray()
    End Function
End Module
