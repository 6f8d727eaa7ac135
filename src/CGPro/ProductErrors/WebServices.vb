' Two SOAP client classes, built on SoapHttpClientProtocol, send calls to remote web services. One
' reports a product error with its product name and version and gets an Integer back. The other
' submits a processor ID, serial number and purchase number and gets a String back. Each operation
' is offered both as a blocking call and as a Begin/End pair, and an End call must receive the
' IAsyncResult that its matching Begin returned. Each constructor sets a default endpoint, which
' callers may replace through Url before calling.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ProductErrors
    
    ''' <summary>
    ''' The binding name and namespace, together with each method's SOAP action, fix the XML element
    ''' names and SOAPAction header, so changing them stops the server from matching requests.
    ''' </summary>
    <System.Web.Services.WebServiceBindingAttribute(Name:="ProductErrorsSoap", [Namespace]:="http://tempuri.org/ProductRegistration/ProductErrors"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ProductErrors
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' This is only the default endpoint; assigning Url after construction sends calls
            ' elsewhere.
            Me.Url = "http://updates.example/producterrors/producterrors.asmx"
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ProductRegistration/ProductErrors/InsertProductErrors", RequestNamespace:="http://tempuri.org/ProductRegistration/ProductErrors", ResponseNamespace:="http://tempuri.org/ProductRegistration/ProductErrors", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function InsertProductErrors(ByVal pProduct As String, ByVal pProductVersion As String, ByVal pError As String) As Integer
            ' Invoke serializes the three arguments in this order as wrapped literal elements,
            ' blocks until the reply arrives, and raises a SoapException on a SOAP fault.
            Dim results() As Object = Me.Invoke("InsertProductErrors", New Object() {pProduct, pProductVersion, pError})
            ' The reply carries a single return value at index 0, which is unboxed to Integer.
            Return CType(results(0),Integer)
        End Function
        
        '''<remarks/>
        Public Function BeginInsertProductErrors(ByVal pProduct As String, ByVal pProductVersion As String, ByVal pError As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Sends the same request without blocking; the callback runs on completion, and
            ' asyncState comes back through the IAsyncResult.
            Return Me.BeginInvoke("InsertProductErrors", New Object() {pProduct, pProductVersion, pError}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndInsertProductErrors(ByVal asyncResult As System.IAsyncResult) As Integer
            ' EndInvoke waits if the call is still running and rethrows any error the request hit.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Integer)
        End Function
    End Class
    
End Namespace

Namespace ActivationWS
    
    ''' <summary>
    ''' Follows the same binding pattern as ProductErrors, but for the activation service's
    ''' namespace.
    ''' </summary>
    <System.Web.Services.WebServiceBindingAttribute(Name:="ActivationSoap", [Namespace]:="http://tempuri.org/Activation/Activation"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Activation
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            Me.Url = "http://updates.example/activation/activation.asmx"
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Activation/Activation/Insert", RequestNamespace:="http://tempuri.org/Activation/Activation", ResponseNamespace:="http://tempuri.org/Activation/Activation", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Insert(ByVal pProcessorID As String, ByVal pSerialNo As String, ByVal pPurchaseNumber As String) As String
            ' The three values go out in this order, and the String at index 0 of the reply is
            ' returned unchanged.
            Dim results() As Object = Me.Invoke("Insert", New Object() {pProcessorID, pSerialNo, pPurchaseNumber})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Function BeginInsert(ByVal pProcessorID As String, ByVal pSerialNo As String, ByVal pPurchaseNumber As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Insert", New Object() {pProcessorID, pSerialNo, pPurchaseNumber}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndInsert(ByVal asyncResult As System.IAsyncResult) As String
            ' Must be given the IAsyncResult from BeginInsert; it blocks until that request
            ' finishes.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
    
End Namespace
