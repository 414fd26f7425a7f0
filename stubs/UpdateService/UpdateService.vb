' Stand-in for the update web service WebServicesVerChecker.asmx, another program that can't be
' had here. It listens on localhost:58922, answers the SOAP 1.1 calls of RA's proxy, and does
' the work through the project's own code on the update tree in the folder given as argument:
'     mono UpdateService.exe <folder>
' Packages lie at <folder>\Apps\<mode>\[<name>][<version>].Rar, with setup.ini beside them.
Imports System.IO
Imports System.Net
Imports System.Xml.Linq
Imports <xmlns:s="http://schemas.xmlsoap.org/soap/envelope/">
Imports <xmlns:t="http://tempuri.org/">

Module UpdateService
    Private sFolder As String

    Sub Main(ByVal args() As String)
        sFolder = args(0)
        Dim listener As New HttpListener
        ' Every path under this prefix is answered, not only WebServicesVerChecker.asmx, and no
        ' WSDL is served for a query such as ?wsdl.
        listener.Prefixes.Add("http://localhost:58922/")
        listener.Start()
        Console.WriteLine("WebServicesVerChecker stand-in: http://localhost:58922/WebServicesVerChecker.asmx on " & sFolder)
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim xAnswer As XElement
            Try
                ' The call is chosen by the name of the first element in the SOAP body. The
                ' SOAPAction header is never read, unlike ASP.NET web services, which route by
                ' that header by default.
                Dim xCall As XElement = XDocument.Load(ctx.Request.InputStream).Root.<s:Body>.Elements().First()
                Dim oResult As Object = Answer(xCall)
                xAnswer = New XElement(GetXmlNamespace(t) + (xCall.Name.LocalName & "Response"))
                If oResult IsNot Nothing Then
                    xAnswer.Add(New XElement(GetXmlNamespace(t) + (xCall.Name.LocalName & "Result"), oResult))
                End If
            Catch ex As Exception
                ctx.Response.StatusCode = 500
                xAnswer = <s:Fault><faultcode>s:Server</faultcode><faultstring><%= ex.Message %></faultstring></s:Fault>
            End Try
            ctx.Response.ContentType = "text/xml; charset=utf-8"
            Using w As New StreamWriter(ctx.Response.OutputStream)
                w.Write(<s:Envelope><s:Body><%= xAnswer %></s:Body></s:Envelope>.ToString())
            End Using
        Loop
    End Sub

    Private Function Answer(ByVal xCall As XElement) As Object
        Select Case xCall.Name.LocalName
            Case "test"
                Return Nothing
            Case "VerCheck"
                Dim dVerTab As DataTable = VerTools.ZipDbClass.DSClass.UnZipDataTable(Convert.FromBase64String(xCall.<t:bData>.Value))
                VerTools.VerTools.CheckUpdate(dVerTab, sFolder & "\" & xCall.<t:sPath>.Value, xCall.<t:sSc>.Value, xCall.<t:sBz>.Value)
                If dVerTab.Rows.Count = 0 Then Return Convert.ToBase64String(New Byte() {AscW("N")})
                Return Convert.ToBase64String(VerTools.ZipDbClass.DSClass.ZipDataTable(dVerTab))
            Case "FileLength"
                Return New FileInfo(sFolder & "\" & xCall.<t:sPath>.Value & "\" & xCall.<t:sFile>.Value).Length
            Case "DownloadFileBybyte"
                ' Block nNum, counted from 1, holds buffer + 1 bytes, as the client's Dim b(buffer).
                Dim nBlock As Long = CLng(xCall.<t:buffer>.Value) + 1
                Using fs As New FileStream(sFolder & "\" & xCall.<t:sPath>.Value & "\" & xCall.<t:sFile>.Value, FileMode.Open, FileAccess.Read)
                    fs.Position = Math.Min(fs.Length, (CLng(xCall.<t:nNum>.Value) - 1) * nBlock)
                    Dim b(CInt(Math.Min(nBlock, fs.Length - fs.Position)) - 1) As Byte
                    Dim nRead As Integer = 0
                    Do While nRead < b.Length
                        nRead += fs.Read(b, nRead, b.Length - nRead)
                    Loop
                    Return Convert.ToBase64String(b)
                End Using
        End Select
        Throw New ArgumentException("Unknown call " & xCall.Name.LocalName)
    End Function
End Module
