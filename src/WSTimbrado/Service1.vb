' Implements the client side of a SOAP stamping call. Service1 sends a byte array, base64-encoded
' in the request, to the GeneraTimbre operation and returns the string reply. It sends an
' AuthenticationHeaderValue header with each call, and the framework fills ErrorValue from the
' response's error header. Asynchronous calls start in GeneraTimbreAsync and come back as the
' GeneraTimbreCompleted event.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WSTimbrado

    ''' <summary>
    ''' SOAP client for the stamping service. Its address comes from the
    ''' SYRELIN_CFD_WSTimbrado_Service1 application setting.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="Service1Soap", [Namespace]:="https://cfdi.stamp-service.example/cfdi/")>  _
    Public Class Service1
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Must be assigned before GeneraTimbre for the credentials to travel in the request
        ''' header.
        ''' </summary>
        Private authenticationHeaderValueField As AuthenticationHeader

        ''' <summary>
        ''' The Out header attribute on GeneraTimbre makes the framework fill this from the
        ''' response, so it is read after a call, never sent.
        ''' </summary>
        Private errorValueField As [Error]

        Private GeneraTimbreOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' This is False only when the constructor enabled default credentials for a local address,
        ''' which allows the Url setter to turn them off later.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean

        Public Sub New()
            MyBase.New
            Me.Url = Global.SYRELIN.CFD.My.MySettings.Default.SYRELIN_CFD_WSTimbrado_Service1
            ' Local means host localhost on port 1024 or higher. The flag is reset because the
            ' UseDefaultCredentials setter marks every assignment as explicit.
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

        Public Property ErrorValue() As [Error]
            Get
                Return Me.errorValueField
            End Get
            Set(ByVal value As [Error])
                Me.errorValueField = value
            End Set
        End Property

        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set(ByVal value As String)
                ' Default credentials switch off only when moving from a local address to a
                ' non-local one while the caller never chose credentials. Moving from a localhost
                ' address at port 8080 to a remote host is one such case.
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
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property

        Public Event GeneraTimbreCompleted As GeneraTimbreCompletedEventHandler

        <System.Web.Services.Protocols.SoapHeaderAttribute("AuthenticationHeaderValue"),  _
         System.Web.Services.Protocols.SoapHeaderAttribute("ErrorValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://cfdi.stamp-service.example/cfdi/GeneraTimbre", RequestNamespace:="https://cfdi.stamp-service.example/cfdi/", ResponseNamespace:="https://cfdi.stamp-service.example/cfdi/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GeneraTimbre(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal xmlBytes() As Byte) As String
            ' Blocks until the reply arrives and throws on a fault or transport error. ErrorValue
            ' should be inspected after this returns.
            Dim results() As Object = Me.Invoke("GeneraTimbre", New Object() {xmlBytes})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub GeneraTimbreAsync(ByVal xmlBytes() As Byte)
            Me.GeneraTimbreAsync(xmlBytes, Nothing)
        End Sub

        Public Overloads Sub GeneraTimbreAsync(ByVal xmlBytes() As Byte, ByVal userState As Object)
            If (Me.GeneraTimbreOperationCompleted Is Nothing) Then
                Me.GeneraTimbreOperationCompleted = AddressOf Me.OnGeneraTimbreOperationCompleted
            End If
            ' Returns immediately. The completion callback raises GeneraTimbreCompleted only when
            ' a handler is attached.
            Me.InvokeAsync("GeneraTimbre", New Object() {xmlBytes}, Me.GeneraTimbreOperationCompleted, userState)
        End Sub

        Private Sub OnGeneraTimbreOperationCompleted(ByVal arg As Object)
            If (Not (Me.GeneraTimbreCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GeneraTimbreCompleted(Me, New GeneraTimbreCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub

        ''' <summary>
        ''' The host comparison ignores case, and Nothing or an empty string gives False. A string
        ''' that is not an absolute URI makes the Uri constructor throw.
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

End Namespace
