Imports System.Web.Services
Imports System.Web.Services.Description
Imports System.Web.Services.Protocols

''' <summary>
''' Client of the update web service WebServicesVerChecker.asmx. RAcess is its SOAP 1.1 proxy;
''' the dialog sets its Url before the first call.
''' </summary>
Public Class RA
    ''' <summary>
    ''' Each RA owns one proxy, and its calls are synchronous HTTP requests, so a caller on the UI
    ''' thread waits until the reply arrives or the request fails.
    ''' </summary>
    Public RAcess As New WebServicesVerChecker
End Class

''' <summary>
''' Every call below is document/literal wrapped: the arguments go as child elements of an element
''' named after the method, and the result comes back in a &lt;Method&gt;Result element inside
''' &lt;Method&gt;Response, all in the one namespace.
''' </summary>
<WebServiceBinding(Name:="WebServicesVerCheckerSoap", [Namespace]:="http://tempuri.org/")>
Public Class WebServicesVerChecker
    Inherits SoapHttpClientProtocol

    <SoapDocumentMethod("http://tempuri.org/test", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
    Public Sub test()
        ' Sends an empty request and ignores the reply. Invoke throws a SoapException on a SOAP
        ' fault and a WebException when the server can't be reached, so a normal return shows that
        ' the service answers.
        Me.Invoke("test", New Object() {})
    End Sub

    <SoapDocumentMethod("http://tempuri.org/VerCheck", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
    Public Function VerCheck(ByVal sBz As String, ByVal sSc As String, ByVal sPath As String, <Xml.Serialization.XmlElement(DataType:="base64Binary")> ByVal bData() As Byte, ByVal sEnd As String, ByVal sOther() As String) As <Xml.Serialization.XmlElement(DataType:="base64Binary")> Byte()
        ' Invoke puts the return value first in its object array. bData and the result travel as
        ' base64 text, which the serializer turns back into bytes.
        Return CType(Me.Invoke("VerCheck", New Object() {sBz, sSc, sPath, bData, sEnd, sOther})(0), Byte())
    End Function

    <SoapDocumentMethod("http://tempuri.org/DownloadFileBybyte", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
    Public Function DownloadFileBybyte(ByVal sPath As String, ByVal sFile As String, ByVal buffer As Long, ByVal nNum As Long) As <Xml.Serialization.XmlElement(DataType:="base64Binary")> Byte()
        Return CType(Me.Invoke("DownloadFileBybyte", New Object() {sPath, sFile, buffer, nNum})(0), Byte())
    End Function

    <SoapDocumentMethod("http://tempuri.org/FileLength", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
    Public Function FileLength(ByVal sPath As String, ByVal sFile As String) As Long
        ' The serializer has already made the result a Long, so CType only unboxes it.
        Return CType(Me.Invoke("FileLength", New Object() {sPath, sFile})(0), Long)
    End Function
End Class
