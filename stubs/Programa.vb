' Arranque del sustituto local del servicio de timbrado y cancelacion (ver Servidor.vb).
Module Programa
    Sub Main(ByVal args() As String)
        If args.Length < 3 Then
            Console.Error.WriteLine("Uso: mono ServicioTimbrado.exe PUERTO USUARIO CLAVE")
            Environment.Exit(1)
        End If
        Dim servidor As New Servidor(CInt(args(0)), args(1), args(2))
        servidor.Inicia()
        Console.WriteLine("Sustituto del servicio de timbrado en http://localhost:" & args(0) & "/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
