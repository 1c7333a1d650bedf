' Implements the client side of a SOAP cancellation call. CancelaService sends a byte array,
' base64-encoded in the request, to the CancelaCFDIs operation and returns the string reply.
' Before calling, the caller assigns an AuthenticationHeader carrying user name and password to
' AuthenticationHeaderValue, which the SoapHeader attribute writes into the request. The
' asynchronous path starts in CancelaCFDIsAsync, returns through OnCancelaCFDIsOperationCompleted
' and reaches the caller as the CancelaCFDIsCompleted event with CancelaCFDIsCompletedEventArgs.
' Url and UseDefaultCredentials are shadowed so that default credentials enabled for a local
' address are disabled again when the address moves elsewhere.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WSCancela

    ''' <summary>
    ''' SOAP client for the cancellation service. Its address comes from the
    ''' SYRELIN_CFD_WSCancela_CancelaService application setting.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CancelaServiceSoap", [Namespace]:="https://cfdi.stamp-service.example/cancelacfdi/")>  _
    Public Class CancelaService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' The SoapHeader attribute refers to this value through the property name
        ''' "AuthenticationHeaderValue", so the attribute and the property name must stay in sync.
        ''' </summary>
        Private authenticationHeaderValueField As AuthenticationHeader

        ''' <summary>
        ''' Created on the first asynchronous call and reused for all later ones.
        ''' </summary>
        Private CancelaCFDIsOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' This is False only when the constructor itself enabled default credentials for a local
        ''' address. That is what lets the Url setter undo the choice.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean

        Public Sub New()
            MyBase.New
            Me.Url = Global.SYRELIN.CFD.My.MySettings.Default.SYRELIN_CFD_WSCancela_CancelaService
            ' Local means host localhost on port 1024 or higher. The flag is reset after the
            ' assignment because the UseDefaultCredentials setter always marks the choice as
            ' explicit.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub

        Public Property AuthenticationHeaderValue() As AuthenticationHeader
            Get
                Return Me.authenticationHeaderValueField
            End Get
            Set(ByVal value As AuthenticationHeader)
                Me.authenticationHeaderValueField = value
            End Set
        End Property

        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set(ByVal value As String)
                ' Example: the client is built on a localhost address at port 8080 and is then
                ' pointed at a remote host, without the caller ever setting credentials; default
                ' credentials are switched off before the new address is stored. If the caller had
                ' set UseDefaultCredentials, that setting is kept.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property

        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set(ByVal value As Boolean)
                MyBase.UseDefaultCredentials = value
                ' Any assignment, including the one in the constructor, marks the choice as
                ' explicit.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property

        Public Event CancelaCFDIsCompleted As CancelaCFDIsCompletedEventHandler

        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationHeaderValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://cfdi.stamp-service.example/cancelacfdi/CancelaCFDIs", RequestNamespace:="https://cfdi.stamp-service.example/cancelacfdi/", ResponseNamespace:="https://cfdi.stamp-service.example/cancelacfdi/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CancelaCFDIs(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal xmlBytes() As Byte) As String
            ' Invoke blocks until the reply arrives and throws on a SOAP fault or transport error.
            ' The first element of the reply is the string result.
            Dim results() As Object = Me.Invoke("CancelaCFDIs", New Object() {xmlBytes})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub CancelaCFDIsAsync(ByVal xmlBytes() As Byte)
            Me.CancelaCFDIsAsync(xmlBytes, Nothing)
        End Sub

        Public Overloads Sub CancelaCFDIsAsync(ByVal xmlBytes() As Byte, ByVal userState As Object)
            If (Me.CancelaCFDIsOperationCompleted Is Nothing) Then
                Me.CancelaCFDIsOperationCompleted = AddressOf Me.OnCancelaCFDIsOperationCompleted
            End If
            ' Returns at once. userState identifies this call for CancelAsync and comes back in
            ' the event arguments.
            Me.InvokeAsync("CancelaCFDIs", New Object() {xmlBytes}, Me.CancelaCFDIsOperationCompleted, userState)
        End Sub

        Private Sub OnCancelaCFDIsOperationCompleted(ByVal arg As Object)
            ' CancelaCFDIsCompletedEvent is the delegate that backs the event; with no handler
            ' attached, the result is discarded.
            If (Not (Me.CancelaCFDIsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CancelaCFDIsCompleted(Me, New CancelaCFDIsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub

        ''' <summary>
        ''' A localhost address on port 8080 counts as local; port 80, or any other host, does not.
        ''' A non-empty string that is not an absolute URI makes the Uri constructor throw.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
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

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://cfdi.stamp-service.example/cancelacfdi/"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="https://cfdi.stamp-service.example/cancelacfdi/", IsNullable:=false)>  _
    Public Class AuthenticationHeader
        Inherits System.Web.Services.Protocols.SoapHeader

        Private userNameField As String

        Private passwordField As String

        ''' <summary>
        ''' Collects attributes on the header element that do not map to UserName or Password.
        ''' </summary>
        Private anyAttrField() As System.Xml.XmlAttribute

        Public Property UserName() As String
            Get
                Return Me.userNameField
            End Get
            Set(ByVal value As String)
                Me.userNameField = value
            End Set
        End Property

        Public Property Password() As String
            Get
                Return Me.passwordField
            End Get
            Set(ByVal value As String)
                Me.passwordField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(ByVal value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CancelaCFDIsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                ' Rethrows the call's exception, or throws if the call was cancelled, before the
                ' result is read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub CancelaCFDIsCompletedEventHandler(ByVal sender As Object, ByVal e As CancelaCFDIsCompletedEventArgs)
End Namespace
