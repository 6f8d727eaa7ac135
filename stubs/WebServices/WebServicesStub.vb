' Stand-in for the two web services that CGPro calls (CGPro's ProductErrors/WebServices.vb): the
' activation licence server and the product-errors service. A small SOAP 1.1 server on 127.0.0.1.
' The clients keep their own URLs; the http_proxy setting points them at this server.
' The licence server here always refuses: it answers every activation with a SOAP fault.
' The product-errors service appends each InsertProductErrors call to a log file, one line a
' report, and answers the report's number.
' Start: mono WebServicesStub.exe [port [log file]]; port 0 takes a free port. The first line
' written is the port listened on.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml

Module WebServicesStub
    Private Const SoapNamespace As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const ErrorsNamespace As String = "http://tempuri.org/ProductRegistration/ProductErrors"
    Private Const ActivationNamespace As String = "http://tempuri.org/Activation/Activation"

    Private msLogFile As String

    Public Sub Main(ByVal args As String())
        Dim iPort As Integer = 8080
        If args.Length > 0 Then iPort = Integer.Parse(args(0))
        msLogFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ProductErrors.log")
        If args.Length > 1 Then msLogFile = args(1)

        Dim oListener As New TcpListener(IPAddress.Loopback, iPort)
        oListener.Start()
        Console.WriteLine(CType(oListener.LocalEndpoint, IPEndPoint).Port)
        Console.Out.Flush()

        Do
            Dim oClient As TcpClient = oListener.AcceptTcpClient()
            Try
                Serve(oClient.GetStream())
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
            Finally
                oClient.Close()
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Reads one HTTP request (a proxy request line carries the full URL), answers it and closes.
    ''' </summary>
    Private Sub Serve(ByVal oStream As NetworkStream)
        Dim sRequestLine As String = ReadLine(oStream)
        Dim oHeaders As New Collections.Generic.Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim sLine As String = ReadLine(oStream)
        Do While sLine <> ""
            Dim iColon As Integer = sLine.IndexOf(":"c)
            If iColon > 0 Then oHeaders(sLine.Substring(0, iColon).Trim) = sLine.Substring(iColon + 1).Trim
            sLine = ReadLine(oStream)
        Loop

        If oHeaders.ContainsKey("Expect") AndAlso oHeaders("Expect").ToLower.Contains("100-continue") Then
            WriteText(oStream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
        End If

        Dim aBody As Byte() = New Byte() {}
        If oHeaders.ContainsKey("Content-Length") Then
            aBody = New Byte(Integer.Parse(oHeaders("Content-Length")) - 1) {}
            Dim iRead As Integer = 0
            Do While iRead < aBody.Length
                Dim iCount As Integer = oStream.Read(aBody, iRead, aBody.Length - iRead)
                If iCount = 0 Then Exit Do
                iRead += iCount
            Loop
        End If

        Dim sAction As String = ""
        If oHeaders.ContainsKey("SOAPAction") Then sAction = oHeaders("SOAPAction").Trim(""""c)

        Dim sStatus As String = "200 OK"
        Dim sAnswer As String
        Try
            Select Case sAction
                Case ErrorsNamespace & "/InsertProductErrors"
                    Dim oCall As XmlElement = ReadCall(aBody, "InsertProductErrors", ErrorsNamespace)
                    Dim iNumber As Integer = RecordError(Value(oCall, "pProduct", ErrorsNamespace), Value(oCall, "pProductVersion", ErrorsNamespace), Value(oCall, "pError", ErrorsNamespace))
                    sAnswer = "<InsertProductErrorsResponse xmlns=""" & ErrorsNamespace & """><InsertProductErrorsResult>" & iNumber & "</InsertProductErrorsResult></InsertProductErrorsResponse>"
                Case ActivationNamespace & "/Insert"
                    ReadCall(aBody, "Insert", ActivationNamespace)
                    sStatus = "500 Internal Server Error"
                    sAnswer = Fault("soap:Client", "The product could not be activated: the purchase number is not recognised")
                Case Else
                    sStatus = "500 Internal Server Error"
                    sAnswer = Fault("soap:Client", "Unknown SOAP action '" & sAction & "' for " & sRequestLine)
            End Select
        Catch ex As Exception
            sStatus = "500 Internal Server Error"
            sAnswer = Fault("soap:Server", ex.Message)
        End Try

        Dim aAnswer As Byte() = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""" & SoapNamespace & """><soap:Body>" & sAnswer & "</soap:Body></soap:Envelope>")
        WriteText(oStream, "HTTP/1.1 " & sStatus & vbCrLf & "Content-Type: text/xml; charset=utf-8" & vbCrLf & _
                  "Content-Length: " & aAnswer.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        oStream.Write(aAnswer, 0, aAnswer.Length)
        oStream.Flush()
    End Sub

    ''' <summary>
    ''' The operation's element in the SOAP body; throws when the body holds another.
    ''' </summary>
    Private Function ReadCall(ByVal aBody As Byte(), ByVal sName As String, ByVal sNamespace As String) As XmlElement
        Dim oDoc As New XmlDocument
        oDoc.Load(New MemoryStream(aBody))
        Dim oManager As New XmlNamespaceManager(oDoc.NameTable)
        oManager.AddNamespace("soap", SoapNamespace)
        oManager.AddNamespace("op", sNamespace)
        Dim oCall As XmlElement = CType(oDoc.SelectSingleNode("/soap:Envelope/soap:Body/op:" & sName, oManager), XmlElement)
        If oCall Is Nothing Then Throw New InvalidDataException("The SOAP body holds no " & sName & " call")
        Return oCall
    End Function

    Private Function Value(ByVal oCall As XmlElement, ByVal sName As String, ByVal sNamespace As String) As String
        Dim oNode As XmlNode = oCall.Item(sName, sNamespace)
        If oNode Is Nothing Then Return ""
        Return oNode.InnerText
    End Function

    ''' <summary>
    ''' Appends one line (number, product, version, error with its line breaks escaped) to the log
    ''' and returns the report's number.
    ''' </summary>
    Private Function RecordError(ByVal sProduct As String, ByVal sVersion As String, ByVal sError As String) As Integer
        Dim iNumber As Integer = 1
        If File.Exists(msLogFile) Then iNumber = File.ReadAllLines(msLogFile).Length + 1
        Dim sEscaped As String = sError.Replace("\", "\\").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t")
        File.AppendAllText(msLogFile, iNumber & vbTab & sProduct & vbTab & sVersion & vbTab & sEscaped & vbLf)
        Return iNumber
    End Function

    Private Function Fault(ByVal sCode As String, ByVal sMessage As String) As String
        Return "<soap:Fault><faultcode>" & sCode & "</faultcode><faultstring>" & System.Security.SecurityElement.Escape(sMessage) & "</faultstring></soap:Fault>"
    End Function

    Private Function ReadLine(ByVal oStream As NetworkStream) As String
        Dim oLine As New MemoryStream
        Dim iByte As Integer = oStream.ReadByte()
        Do While iByte >= 0 AndAlso iByte <> 10
            If iByte <> 13 Then oLine.WriteByte(CByte(iByte))
            iByte = oStream.ReadByte()
        Loop
        Return Encoding.ASCII.GetString(oLine.ToArray)
    End Function

    Private Sub WriteText(ByVal oStream As NetworkStream, ByVal sText As String)
        Dim aText As Byte() = Encoding.ASCII.GetBytes(sText)
        oStream.Write(aText, 0, aText.Length)
    End Sub
End Module
