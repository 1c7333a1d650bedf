' Calls the GeneraTimbre SOAP operation, which sends XML document bytes and returns a string read
' from the xmlTimbrado element. Before each call the caller puts credentials in
' AuthenticationHeaderValue, and afterwards an Error header in the reply, if present, lands in
' ErrorValue. A synchronous call returns directly from Invoke. An asynchronous call goes through
' InvokeAsync to OnGeneraTimbreOperationCompleted, which raises GeneraTimbreCompleted with args
' that rethrow a failure from Result. The endpoint comes from application settings, and a shared
' flag lets default credentials follow a localhost endpoint until the caller sets them explicitly.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WSTimbradoTST
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ServicioTimbradoPruebasSoap", [Namespace]:="https://test.cfdi-provider.example/cfdi/"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ServicioTimbradoPruebas
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Credentials header attached to each GeneraTimbre request.
        ''' </summary>
        Private authenticationHeaderValueField As AuthenticationHeader
        
        ''' <summary>
        ''' Receives the Error header of a response; never sent, because its direction is Out.
        ''' </summary>
        Private errorValueField As [Error]
        
        ''' <summary>
        ''' Lazily created completion delegate, shared by all asynchronous calls.
        ''' </summary>
        Private GeneraTimbreOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were chosen automatically for a local URL; the Url
        ''' setter may then turn them off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' The base URL is still Nothing here, so the Url setter just stores the value without
            ' touching credentials.
            Me.Url = My.MySettings.Default.SYRELIN_CFD_WSTimbradoTST_ServicioTimbradoPruebas
            ' A localhost endpoint on port 1024 or higher gets default credentials. The flag is
            ' reset right after, because the setter above set it, so this choice stays automatic.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A non-local endpoint leaves credentials to the caller, and Url changes will not
                ' alter them.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Property AuthenticationHeaderValue() As AuthenticationHeader
            Get
                Return Me.authenticationHeaderValueField
            End Get
            Set
                Me.authenticationHeaderValueField = value
            End Set
        End Property
        
        Public Property ErrorValue() As [Error]
            Get
                Return Me.errorValueField
            End Get
            Set
                Me.errorValueField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Overloads Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Switches default credentials off only when leaving a local URL for a non-local
                ' one while credentials are still automatic. Example: built for localhost on port
                ' 8080 and then given a remote host, UseDefaultCredentials becomes False; given
                ' localhost on port 9000 instead, it stays True.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Uses MyBase so the explicit flag is not set by this automatic change.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        '''<remarks/>
        Public Overloads Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Marks credentials as chosen by the caller; later Url changes leave them alone.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event GeneraTimbreCompleted As GeneraTimbreCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ErrorValue",Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://test.cfdi-provider.example/cfdi/GeneraTimbre", RequestNamespace:="https://test.cfdi-provider.example/cfdi/", ResponseNamespace:="https://test.cfdi-provider.example/cfdi/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationHeaderValue")>  _
        Public Function GeneraTimbre(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal xmlBytes() As Byte) As <System.Xml.Serialization.XmlElementAttribute("xmlTimbrado")> String
            ' The operation name has to match this method so its SOAP attributes apply. xmlBytes
            ' goes out as base64Binary, and a SOAP fault or a network error surfaces as an
            ' exception from Invoke.
            Dim results() As Object = Me.Invoke("GeneraTimbre", New Object() {xmlBytes})
            ' The first result is the xmlTimbrado string from the response.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GeneraTimbreAsync(ByVal xmlBytes() As Byte)
            ' Uses Nothing as the user state, so concurrent calls cannot be told apart by
            ' UserState.
            Me.GeneraTimbreAsync(xmlBytes, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GeneraTimbreAsync(ByVal xmlBytes() As Byte, ByVal userState As Object)
            ' The callback is created on the first asynchronous call only, and every later call
            ' reuses it.
            If (Me.GeneraTimbreOperationCompleted Is Nothing) Then
                Me.GeneraTimbreOperationCompleted = AddressOf Me.OnGeneraTimbreOperationCompleted
            End If
            ' Does not wait for the reply; completion is reported through
            ' OnGeneraTimbreOperationCompleted.
            Me.InvokeAsync("GeneraTimbre", New Object() {xmlBytes}, Me.GeneraTimbreOperationCompleted, userState)
        End Sub
        
        Private Sub OnGeneraTimbreOperationCompleted(ByVal arg As Object)
            ' GeneraTimbreCompletedEvent is VB's backing field for the event. If no handler is
            ' attached, the result and any error are silently discarded.
            If (Not (Me.GeneraTimbreCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Errors and cancellation are carried in the args rather than thrown, and appear
                ' when Result is read.
                RaiseEvent GeneraTimbreCompleted(Me, New GeneraTimbreCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Delegates to the base class to cancel the pending call started with this userState.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns True only when the host is localhost, in any letter case, and the port is at
        ''' least 1024. For example, localhost on port 8080 is local, but localhost on port 80 is
        ''' not.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing and the String.Empty reference short-circuit to False. Other strings are
            ' parsed as absolute URIs, and the Uri constructor throws if parsing fails.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://test.cfdi-provider.example/cfdi/"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="https://test.cfdi-provider.example/cfdi/", IsNullable:=false),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class [Error]
        Inherits System.Web.Services.Protocols.SoapHeader
        
        ''' <summary>
        ''' Error description, read from the response header.
        ''' </summary>
        Private descripcionErrorField As String
        
        ''' <summary>
        ''' Error code, stored as text.
        ''' </summary>
        Private codigoField As String
        
        ''' <summary>
        ''' Holds attributes of the Error element that map to no property.
        ''' </summary>
        Private anyAttrField() As System.Xml.XmlAttribute
        
        '''<remarks/>
        Public Property DescripcionError() As String
            Get
                Return Me.descripcionErrorField
            End Get
            Set
                Me.descripcionErrorField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Codigo() As String
            Get
                Return Me.codigoField
            End Get
            Set
                Me.codigoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set
                Me.anyAttrField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://test.cfdi-provider.example/cfdi/"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="https://test.cfdi-provider.example/cfdi/", IsNullable:=false),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class AuthenticationHeader
        Inherits System.Web.Services.Protocols.SoapHeader
        
        ''' <summary>
        ''' User name and password are sent as plain header text, exactly as assigned.
        ''' </summary>
        Private userNameField As String
        
        Private passwordField As String
        
        ''' <summary>
        ''' Extra attributes serialized along with the authentication element.
        ''' </summary>
        Private anyAttrField() As System.Xml.XmlAttribute
        
        '''<remarks/>
        Public Property UserName() As String
            Get
                Return Me.userNameField
            End Get
            Set
                Me.userNameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Password() As String
            Get
                Return Me.passwordField
            End Get
            Set
                Me.passwordField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set
                Me.anyAttrField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GeneraTimbreCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Results of the finished call; element 0 is the string returned by GeneraTimbre.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Only this assembly can construct these args; the error, cancellation and state values
        ''' are stored by the base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws for a failed or cancelled call, so the results array is read only on
                ' success.
                Me.RaiseExceptionIfNecessary
                ' Converted at run time under Option Strict Off; a Nothing element returns
                ' Nothing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub GeneraTimbreCompletedEventHandler(ByVal sender As Object, ByVal e As GeneraTimbreCompletedEventArgs)
End Namespace
