' Sustituto local del servicio de timbrado y cancelacion de comprobantes, no el servicio real: atiende
' por HTTP en localhost, en cualquier ruta, las operaciones SOAP 1.1 GeneraTimbre, GeneraTimbreSP y
' CancelaCFDIs tal como las envian los clientes de SYRELIN.CFD. Solo cancela lo que timbro desde que
' arranco.
' Uso: mono ServicioTimbrado.exe PUERTO USUARIO CLAVE

''' <summary>
''' Atiende una solicitud a la vez hasta que se llama Detiene.
''' </summary>
Public Class Servidor
    Private Shared ReadOnly soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Shared ReadOnly tfd As XNamespace = "http://www.sat.gob.mx/TimbreFiscalDigital"
    ''' <summary>
    ''' Certificado con el que este sustituto dice timbrar.
    ''' </summary>
    Private Const NoCertificadoSAT As String = "00001000000000000001"
    ''' <summary>
    ''' El servicio de produccion devuelve el comprobante en GeneraTimbreResult; los de pruebas, en
    ''' xmlTimbrado.
    ''' </summary>
    Private Const NsProduccion As String = "https://cfdi.stamp-service.example/cfdi/"

    Private ReadOnly escucha As New HttpListener
    Private ReadOnly usuario, clave As String
    ''' <summary>
    ''' UUID timbrados desde el arranque; True cuando ya se cancelo.
    ''' </summary>
    Private ReadOnly timbrados As New Dictionary(Of String, Boolean)

    Public Sub New(ByVal puerto As Integer, ByVal usuario As String, ByVal clave As String)
        Me.usuario = usuario
        Me.clave = clave
        escucha.Prefixes.Add("http://localhost:" & puerto & "/")
    End Sub

    Public Sub Inicia()
        escucha.Start()
        Dim hilo As New Threading.Thread(AddressOf Atiende)
        hilo.IsBackground = True
        hilo.Start()
    End Sub

    Public Sub Detiene()
        escucha.Close()
    End Sub

    Private Sub Atiende()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = escucha.GetContext()
            Catch ex As Exception
                Exit Do
            End Try
            Responde(ctx)
        Loop
    End Sub

    ''' <summary>
    ''' Un error de timbrado va en el encabezado Error, en el espacio de nombres del
    ''' AuthenticationHeader recibido; cualquier otro fallo es un SOAP Fault.
    ''' </summary>
    Private Sub Responde(ByVal ctx As HttpListenerContext)
        Dim estado As Integer = 200
        Dim encabezado As XElement = Nothing
        Dim cuerpo As XElement
        Try
            Dim sobre As XDocument = XDocument.Load(ctx.Request.InputStream)
            Dim operacion As XElement = sobre.Root.Element(soap + "Body").Elements().First()
            Dim ns As XNamespace = operacion.Name.Namespace
            Dim auth As XElement = sobre.Root.Elements(soap + "Header").Elements().FirstOrDefault(Function(e) e.Name.LocalName = "AuthenticationHeader")
            Dim valido As Boolean = auth IsNot Nothing AndAlso Texto(auth, "UserName") = usuario AndAlso Texto(auth, "Password") = clave
            Dim bytes() As Byte = Convert.FromBase64String(Texto(operacion, "xmlBytes"))
            cuerpo = New XElement(ns + (operacion.Name.LocalName & "Response"))
            Select Case operacion.Name.LocalName
                Case "GeneraTimbre", "GeneraTimbreSP"
                    Dim nsError As XNamespace = If(auth Is Nothing, ns, auth.Name.Namespace)
                    Dim resultado As String = If(ns.NamespaceName = NsProduccion, "GeneraTimbreResult", "xmlTimbrado")
                    If Not valido Then
                        encabezado = Falla(nsError, "401", "Usuario o clave incorrectos")
                    Else
                        Try
                            cuerpo.Add(New XElement(ns + resultado, Timbra(bytes)))
                        Catch ex As Xml.XmlException
                            encabezado = Falla(nsError, "301", "El comprobante no es un XML valido: " & ex.Message)
                        End Try
                    End If
                Case "CancelaCFDIs"
                    If Not valido Then Throw New UnauthorizedAccessException("Usuario o clave incorrectos")
                    cuerpo.Add(New XElement(ns + "CancelaCFDIsResult", Cancela(bytes)))
                Case Else
                    Throw New NotSupportedException("Operacion desconocida: " & operacion.Name.LocalName)
            End Select
        Catch ex As Exception
            estado = 500
            cuerpo = New XElement(soap + "Fault", New XElement("faultcode", "soap:Client"), New XElement("faultstring", ex.Message))
        End Try
        Dim respuesta As New XElement(soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", soap.NamespaceName), _
            If(encabezado Is Nothing, Nothing, New XElement(soap + "Header", encabezado)), New XElement(soap + "Body", cuerpo))
        Dim datos() As Byte = Text.Encoding.UTF8.GetBytes(respuesta.ToString(SaveOptions.DisableFormatting))
        ctx.Response.StatusCode = estado
        ctx.Response.ContentType = "text/xml; charset=utf-8"
        ctx.Response.ContentLength64 = datos.Length
        ctx.Response.OutputStream.Write(datos, 0, datos.Length)
        ctx.Response.Close()
    End Sub

    Private Shared Function Texto(ByVal padre As XElement, ByVal nombre As String) As String
        Dim hijo As XElement = padre.Elements().FirstOrDefault(Function(e) e.Name.LocalName = nombre)
        Return If(hijo Is Nothing, "", hijo.Value)
    End Function

    Private Shared Function Falla(ByVal ns As XNamespace, ByVal codigo As String, ByVal descripcion As String) As XElement
        Return New XElement(ns + "Error", New XElement(ns + "DescripcionError", descripcion), New XElement(ns + "Codigo", codigo))
    End Function

    ''' <summary>
    ''' Agrega el tfd:TimbreFiscalDigital al cfdi:Complemento del comprobante, y crea este si falta.
    ''' </summary>
    Private Function Timbra(ByVal bytes() As Byte) As String
        Dim comprobante As XDocument = XDocument.Load(New MemoryStream(bytes), LoadOptions.PreserveWhitespace)
        Dim raiz As XElement = comprobante.Root
        Dim complemento As XElement = raiz.Element(raiz.Name.Namespace + "Complemento")
        If complemento Is Nothing Then
            complemento = New XElement(raiz.Name.Namespace + "Complemento")
            raiz.Add(complemento)
        End If
        Dim uuid As String = Guid.NewGuid().ToString().ToUpper()
        complemento.Add(New XElement(tfd + "TimbreFiscalDigital", _
            New XAttribute(XNamespace.Xmlns + "tfd", tfd.NamespaceName), _
            New XAttribute("Version", "1.1"), _
            New XAttribute("UUID", uuid), _
            New XAttribute("FechaTimbrado", Date.Now.ToString("yyyy-MM-ddTHH:mm:ss")), _
            New XAttribute("SelloCFD", If(CStr(raiz.Attribute("Sello")), If(CStr(raiz.Attribute("sello")), ""))), _
            New XAttribute("NoCertificadoSAT", NoCertificadoSAT)))
        timbrados(uuid) = False
        Return If(comprobante.Declaration Is Nothing, "", comprobante.Declaration.ToString()) & comprobante.ToString(SaveOptions.DisableFormatting)
    End Function

    ''' <summary>
    ''' EstatusUUID por cada UUID de la solicitud: 201 cancelado ahora, 202 ya estaba cancelado, 205
    ''' no lo timbro este servicio.
    ''' </summary>
    Private Function Cancela(ByVal bytes() As Byte) As String
        Dim solicitud As XDocument = XDocument.Load(New MemoryStream(bytes))
        Dim ns As XNamespace = solicitud.Root.Name.Namespace
        Dim acuse As New XElement(ns + "Acuse", New XAttribute("Fecha", Date.Now.ToString("yyyy-MM-ddTHH:mm:ss")))
        For Each folio As XElement In solicitud.Descendants().Where(Function(e) e.Name.LocalName = "UUID")
            Dim uuid As String = folio.Value.Trim().ToUpper()
            Dim estatus As String = "205"
            If timbrados.ContainsKey(uuid) Then
                estatus = If(timbrados(uuid), "202", "201")
                timbrados(uuid) = True
            End If
            acuse.Add(New XElement(ns + "Folios", New XElement(ns + "UUID", uuid), New XElement(ns + "EstatusUUID", estatus)))
        Next
        Return acuse.ToString(SaveOptions.DisableFormatting)
    End Function
End Class
