''' <summary>
''' Los clientes SOAP contra el sustituto de stubs/, arrancado en un puerto libre de localhost.
''' </summary>
Public Class ServiciosPruebas
    Implements IDisposable

    Private ReadOnly servidor As ServicioTimbrado.Servidor
    Private ReadOnly url As String
    Private ReadOnly tfd As XNamespace = "http://www.sat.gob.mx/TimbreFiscalDigital"
    ''' <summary>
    ''' The root has Sello but no Complemento, so the stub must create Complemento, and UUID later
    ''' checks that Sello was copied.
    ''' </summary>
    Private ReadOnly comprobante() As Byte = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""UTF-8""?><cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/3"" Version=""3.3"" Sello=""SELLO123"" Total=""100""/>")

    Public Sub New()
        ' Port 0 asks the system for a free loopback port. It is released right away so the stub
        ' can bind it.
        Dim libre As New TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        Dim puerto As Integer = CType(libre.LocalEndpoint, IPEndPoint).Port
        libre.Stop()
        servidor = New ServicioTimbrado.Servidor(puerto, "usuario", "clave")
        servidor.Inicia()
        ' The stub answers any path, so the /cfdi/ segment carries no meaning.
        url = "http://localhost:" & puerto & "/cfdi/"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener makes GetContext throw, which ends the stub's background loop.
        servidor.Detiene()
    End Sub

    ''' <summary>
    ''' El UUID del timbre que el servicio agrego al comprobante enviado.
    ''' </summary>
    Private Function UUID(ByVal timbrado As String) As String
        ' Single fails if the timbre is missing or repeated. SelloCFD must equal the comprobante's
        ' Sello.
        Dim timbre As XElement = XDocument.Parse(timbrado).Descendants(tfd + "TimbreFiscalDigital").Single()
        Assert.Equal("SELLO123", CStr(timbre.Attribute("SelloCFD")))
        Return CStr(timbre.Attribute("UUID"))
    End Function

    Private Function Produccion(ByVal clave As String) As WSTimbrado.Service1
        ' Url replaces the configured address. The password is a parameter so a wrong one can be
        ' tested.
        Return New WSTimbrado.Service1 With {.Url = url, .AuthenticationHeaderValue = New WSTimbrado.AuthenticationHeader With {.UserName = "usuario", .Password = clave}}
    End Function

    Private Function Pruebas() As WSTimbradoTST.ServicioTimbradoPruebas
        Return New WSTimbradoTST.ServicioTimbradoPruebas With {.Url = url, .AuthenticationHeaderValue = New WSTimbradoTST.AuthenticationHeader With {.UserName = "usuario", .Password = "clave"}}
    End Function

    Private Function Cancela(ByVal ParamArray uuids() As String) As String
        Dim cliente As New WSCancela.CancelaService With {.Url = url, .AuthenticationHeaderValue = New WSCancela.AuthenticationHeader With {.UserName = "usuario", .Password = "clave"}}
        ' Unqualified names: the stub finds UUID by local name and builds the acuse in the root's
        ' empty namespace, which is why Estatus queries EstatusUUID without a namespace.
        Dim solicitud As New XElement("Cancelacion", From u In uuids Select New XElement("Folios", New XElement("UUID", u)))
        Return cliente.CancelaCFDIs(Text.Encoding.UTF8.GetBytes(solicitud.ToString()))
    End Function

    Private Function Estatus(ByVal acuse As String) As String()
        Return XDocument.Parse(acuse).Descendants("EstatusUUID").Select(Function(e) e.Value).ToArray()
    End Function

    <Fact>
    Public Sub TimbraProduccion()
        Dim cliente As WSTimbrado.Service1 = Produccion("clave")
        Assert.NotEmpty(UUID(cliente.GeneraTimbre(comprobante)))
        ' No Error header came back, so ErrorValue stays Nothing.
        Assert.Null(cliente.ErrorValue)
    End Sub

    <Fact>
    Public Sub TimbraPruebas()
        Dim cliente As WSTimbradoTST.ServicioTimbradoPruebas = Pruebas()
        Assert.NotEmpty(UUID(cliente.GeneraTimbre(comprobante)))
    End Sub

    <Fact>
    Public Sub TimbraSPPruebas()
        Dim cliente As New WSTimbradoSP_TST.TimbreSPPruebas With {.Url = url, .AuthenticationHeaderValue = New WSTimbradoSP_TST.AuthenticationHeader With {.UserName = "usuario", .Password = "clave"}}
        Assert.NotEmpty(UUID(cliente.GeneraTimbreSP(comprobante)))
    End Sub

    <Fact>
    Public Sub CancelaTimbrado()
        Dim uuidTimbrado As String = UUID(Produccion("clave").GeneraTimbre(comprobante))
        Assert.Equal({"201"}, Estatus(Cancela(uuidTimbrado)))
    End Sub

    <Fact>
    Public Sub CancelaDosVecesYNoTimbrado()
        Dim uuidTimbrado As String = UUID(Produccion("clave").GeneraTimbre(comprobante))
        ' The stub updates its record inside the loop, so the first copy gives 201 and the second
        ' 202. A fresh Guid was never stamped and gives 205.
        Assert.Equal({"201", "202", "205"}, Estatus(Cancela(uuidTimbrado, uuidTimbrado, Guid.NewGuid().ToString())))
    End Sub

    <Fact>
    Public Sub ClaveIncorrectaLlenaErrorValue()
        Dim cliente As WSTimbrado.Service1 = Produccion("otra")
        ' The stub sends an Error header with code 401 and no result element, so the call returns
        ' Nothing instead of throwing.
        Assert.Null(cliente.GeneraTimbre(comprobante))
        Assert.Equal("Usuario o clave incorrectos", cliente.ErrorValue.DescripcionError)
        Assert.NotEmpty(cliente.ErrorValue.Codigo)
    End Sub

    <Fact>
    Public Async Function TimbraAsincrono() As Task
        Dim cliente As WSTimbradoTST.ServicioTimbradoPruebas = Pruebas()
        Dim fin As New TaskCompletionSource(Of String)
        ' The completion event hands its result to the TaskCompletionSource so the test can await
        ' it.
        AddHandler cliente.GeneraTimbreCompleted, Sub(sender, e) fin.SetResult(e.Result)
        cliente.GeneraTimbreAsync(comprobante)
        ' The 20-second delay keeps the test from hanging if the event never fires. Same confirms
        ' the event finished first, so Result below does not block.
        Assert.Same(fin.Task, Await Task.WhenAny(fin.Task, Task.Delay(20000)))
        Assert.NotEmpty(UUID(fin.Task.Result))
    End Function
End Class
