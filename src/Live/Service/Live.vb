Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Live.Service
    
    ''' <summary>
    ''' The binding attribute ties every SOAP method in this class to the LiveSoap binding and its
    ''' namespace. The inherited SoapHttpClientProtocol serializes the arguments to XML and posts
    ''' them to Url.
    ''' </summary>
    <System.Web.Services.WebServiceBindingAttribute(Name:="LiveSoap", [Namespace]:="http://tempuri.org/ServiceLive/Live"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Live
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' The endpoint is chosen once, at construction. An appSettings entry named URL overrides
        ''' the built-in address, and callers can still reassign the public Url property afterwards.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("URL")
            ' When the key is absent, AppSettings returns Nothing, so the else branch supplies the
            ' default address.
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = String.Concat(urlSetting, "")
            Else
                Me.Url = "https://www.restaurant-service.example/Live/Service/Live.asmx"
            End If
        End Sub
        
        ''' <summary>
        ''' The action URI and namespaces identify the operation to the server. Literal, wrapped
        ''' style puts the parameters inside one element named after the method.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ServiceLive/Live/RetonaConsulta", RequestNamespace:="http://tempuri.org/ServiceLive/Live", ResponseNamespace:="http://tempuri.org/ServiceLive/Live", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RetonaConsulta(ByVal QueryCMD As String) As System.Data.DataSet
            ' Invoke blocks until the response arrives and returns the response values in an
            ' array, with the method's return value at index 0. A SOAP fault from the server is
            ' raised here as an exception rather than returned.
            Dim results() As Object = Me.Invoke("RetonaConsulta", New Object() {QueryCMD})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' BeginInvoke sends the same request as RetonaConsulta without blocking. The caller must
        ''' later pass the returned IAsyncResult to EndRetonaConsulta to get the DataSet.
        ''' </summary>
        Public Function BeginRetonaConsulta(ByVal QueryCMD As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("RetonaConsulta", New Object() {QueryCMD}, callback, asyncState)
        End Function
        
        Public Function EndRetonaConsulta(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            ' EndInvoke waits if the call has not finished yet and rethrows any error the request
            ' produced.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ServiceLive/Live/TablesCupomGeral", RequestNamespace:="http://tempuri.org/ServiceLive/Live", ResponseNamespace:="http://tempuri.org/ServiceLive/Live", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function TablesCupomGeral(ByVal dsC As System.Data.DataSet, ByVal NumeroSerie As String, ByVal CupomDel As Boolean, ByVal User_Live As String, ByVal Pass_Live As String, ByVal Version_Live As String, ByVal Release_Live As String, ByVal itemLoja As String) As Boolean
            ' Invoke maps the values in the object array by position onto this method's
            ' parameters. Their order must therefore match the signature exactly, or arguments
            ' land in the wrong SOAP elements.
            Dim results() As Object = Me.Invoke("TablesCupomGeral", New Object() {dsC, NumeroSerie, CupomDel, User_Live, Pass_Live, Version_Live, Release_Live, itemLoja})
            Return CType(results(0),Boolean)
        End Function
        
        Public Function BeginTablesCupomGeral(ByVal dsC As System.Data.DataSet, ByVal NumeroSerie As String, ByVal CupomDel As Boolean, ByVal User_Live As String, ByVal Pass_Live As String, ByVal Version_Live As String, ByVal Release_Live As String, ByVal itemLoja As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The array must have the same eight values in the same order as the synchronous call,
            ' with callback and asyncState passed separately.
            Return Me.BeginInvoke("TablesCupomGeral", New Object() {dsC, NumeroSerie, CupomDel, User_Live, Pass_Live, Version_Live, Release_Live, itemLoja}, callback, asyncState)
        End Function
        
        Public Function EndTablesCupomGeral(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The Boolean comes from element 0 of the response values, the same as in the
            ' synchronous TablesCupomGeral.
            Return CType(results(0),Boolean)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ServiceLive/Live/RetonaCripto", RequestNamespace:="http://tempuri.org/ServiceLive/Live", ResponseNamespace:="http://tempuri.org/ServiceLive/Live", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RetonaCripto(ByVal TextoCripto As String, ByVal emCripto As Boolean) As String
            ' Both the text and the emCripto flag are sent to the server, and the returned string
            ' is taken directly from the response.
            Dim results() As Object = Me.Invoke("RetonaCripto", New Object() {TextoCripto, emCripto})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginRetonaCripto(ByVal TextoCripto As String, ByVal emCripto As Boolean, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("RetonaCripto", New Object() {TextoCripto, emCripto}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' This method expects the IAsyncResult from BeginRetonaCripto, because the base class uses
        ''' it to find that pending request and its results.
        ''' </summary>
        Public Function EndRetonaCripto(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
    
End Namespace
