' Ejemplo de uso de SYRELIN.CFD: corre un trabajo de la biblioteca por comando. Las direcciones de los
' servicios vienen de App.config.
Module Programa
    ''' <summary>
    ''' Printed to standard error whenever the command name or argument count matches no case. Each
    ''' line lists the arguments that follow the command.
    ''' </summary>
    Private Const Uso As String = "Uso: mono Ejemplo.exe COMANDO ARGUMENTOS" & vbLf & _
        "  carga-csd ARCHIVO DB" & vbLf & _
        "  verifica-certificado RFC SERIE FECHA DB" & vbLf & _
        "  carga-folios ARCHIVO DB" & vbLf & _
        "  verifica-folio RFC FOLIO NOAPROBACION SERIE ANIO DB" & vbLf & _
        "  timbra produccion|pruebas|sp ARCHIVO USUARIO CLAVE" & vbLf & _
        "  cancela ARCHIVO USUARIO CLAVE"

    Function Main(ByVal args() As String) As Integer
        Dim sat As New SYRELIN.CFD.SAT
        Dim correcto As Boolean
        Try
            ' The key joins the command with the total argument count, including the command
            ' itself. For example, "carga-csd a.txt sat.db" becomes "carga-csd/3", and the same
            ' command with an extra argument falls to Case Else. With no arguments the key is "/0"
            ' rather than an index error.
            Select Case If(args.Length > 0, args(0), "") & "/" & args.Length
                Case "carga-csd/3"
                    correcto = sat.CargaCSD(args(1), args(2))
                Case "verifica-certificado/5"
                    correcto = sat.VerificaCertificado(args(1), args(2), args(3), args(4))
                Case "carga-folios/3"
                    correcto = sat.CargaFolios(args(1), args(2))
                Case "verifica-folio/7"
                    correcto = sat.VerificaFolio(args(1), args(2), args(3), args(4), args(5), args(6))
                Case "timbra/5"
                    ' Timbra prints its own result and picks its own exit code, so the correcto
                    ' reporting below is skipped. A missing file still reaches the Catch and exits
                    ' with 1.
                    Return Timbra(args(1), File.ReadAllBytes(args(2)), args(3), args(4))
                Case "cancela/4"
                    ' The file's bytes go as the cancellation request, and the credentials travel
                    ' in the SOAP header.
                    Dim cliente As New SYRELIN.CFD.WSCancela.CancelaService
                    cliente.AuthenticationHeaderValue = New SYRELIN.CFD.WSCancela.AuthenticationHeader With {.UserName = args(2), .Password = args(3)}
                    ' The returned acuse is printed as is, and the command exits with 0 whatever
                    ' statuses it holds.
                    Console.WriteLine(cliente.CancelaCFDIs(File.ReadAllBytes(args(1))))
                    Return 0
                Case Else
                    Console.Error.WriteLine(Uso)
                    Return 2
            End Select
        Catch ex As Exception
            ' Any failure, such as a missing file, a SOAP fault or a network error, is printed to
            ' standard output and gives exit code 1.
            Console.WriteLine(ex.Message)
            Return 1
        End Try
        ' Reached only by the four SAT commands. It prints True or False, and cError only when the
        ' check or load failed.
        Console.WriteLine(correcto)
        If Not correcto Then Console.WriteLine(sat.cError)
        Return If(correcto, 0, 1)
    End Function

    ''' <summary>
    ''' Imprime el comprobante timbrado, o el Codigo y la DescripcionError del encabezado Error.
    ''' </summary>
    Private Function Timbra(ByVal servicio As String, ByVal xml() As Byte, ByVal usuario As String, ByVal clave As String) As Integer
        Dim timbrado As String
        Dim falla As Object
        Select Case servicio
            Case "produccion"
                Dim cliente As New SYRELIN.CFD.WSTimbrado.Service1
                cliente.AuthenticationHeaderValue = New SYRELIN.CFD.WSTimbrado.AuthenticationHeader With {.UserName = usuario, .Password = clave}
                timbrado = cliente.GeneraTimbre(xml)
                falla = cliente.ErrorValue
            Case "pruebas"
                Dim cliente As New SYRELIN.CFD.WSTimbradoTST.ServicioTimbradoPruebas
                cliente.AuthenticationHeaderValue = New SYRELIN.CFD.WSTimbradoTST.AuthenticationHeader With {.UserName = usuario, .Password = clave}
                timbrado = cliente.GeneraTimbre(xml)
                falla = cliente.ErrorValue
            Case "sp"
                Dim cliente As New SYRELIN.CFD.WSTimbradoSP_TST.TimbreSPPruebas
                cliente.AuthenticationHeaderValue = New SYRELIN.CFD.WSTimbradoSP_TST.AuthenticationHeader With {.UserName = usuario, .Password = clave}
                ' The SP test service exposes GeneraTimbreSP instead of GeneraTimbre.
                timbrado = cliente.GeneraTimbreSP(xml)
                falla = cliente.ErrorValue
            Case Else
                Console.Error.WriteLine(Uso)
                Return 2
        End Select
        ' An Error header wins over any returned text. The tests show it arriving with a Nothing
        ' result when the password is wrong.
        If falla IsNot Nothing Then
            Console.WriteLine(falla.Codigo & " " & falla.DescripcionError)
            Return 1
        End If
        Console.WriteLine(timbrado)
        Return 0
    End Function
End Module
