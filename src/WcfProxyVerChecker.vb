Imports System.ServiceModel

Namespace Global.WcfProxyVerChecker
    ''' <summary>
    ''' WCF client of the version checker service, which the dialog keeps in myCodsClient and
    ''' closes in CloseClient.
    ''' </summary>
    <ServiceContract()>
    Public Interface IService1
    End Interface

    Public Class Service1Client
        Inherits ClientBase(Of IService1)
    End Class
End Namespace
