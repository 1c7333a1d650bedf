Imports System.Data.SQLite

Public Class SATPruebas
    ''' <summary>
    ''' Every instance gets its own random temporary folder, and xUnit builds a new instance per
    ''' test. Each test therefore sees an empty database and its own files.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Private ReadOnly db As String
    Private ReadOnly sat As New SAT

    ''' <summary>
    ''' Cada prueba trabaja sobre una base nueva creada con el esquema que se distribuye.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(dir)
        db = Path.Combine(dir, "sat.db")
        ' Opening a connection to a missing file creates it. The whole SAT.sql script is then run
        ' as one command.
        Using cnx As New SQLiteConnection("Data Source=" & db)
            cnx.Open()
            Using cmd As New SQLiteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SAT.sql")), cnx)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Writes each argument as one line of a new uniquely named file and returns its path.
    ''' </summary>
    Private Function Archivo(ByVal ParamArray lineas() As String) As String
        Dim ruta As String = Path.Combine(dir, Guid.NewGuid().ToString("N") & ".txt")
        File.WriteAllLines(ruta, lineas)
        Return ruta
    End Function

    ''' <summary>
    ''' Returns the first column of the first row. SQLite integers come back as Long, hence the CLng
    ''' in the asserts.
    ''' </summary>
    Private Function Consulta(ByVal sql As String) As Object
        Using cnx As New SQLiteConnection("Data Source=" & db)
            cnx.Open()
            Using cmd As New SQLiteCommand(sql, cnx)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Field order expected by CargaCSD. The first line of a file is skipped whatever it contains.
    ''' </summary>
    Private Const Encabezado As String = "NoSerie|FechaInicial|FechaFinal|RFC|Estado"

    <Fact>
    Public Sub CargaCSDYVerificaCertificado()
        ' cError is passed as the assertion message, so a failure shows the library's reason.
        ' 2012-06-15 lies inside the 2011–2013 validity.
        Assert.True(sat.CargaCSD(Archivo(Encabezado, "30001000000100000800|2011-01-01 00:00:00|2013-01-01 00:00:00|AAA010101AAA|A"), db), sat.cError)
        Assert.True(sat.VerificaCertificado("AAA010101AAA", "30001000000100000800", "2012-06-15 10:00:00", db), sat.cError)
    End Sub

    <Fact>
    Public Sub CargaFoliosYVerificaFolio()
        Assert.True(sat.CargaFolios(Archivo("RFC|NoAprobacion|Anio|Serie|Inicial|Final", "AAA010101AAA|123|2011|A|1|500"), db), sat.cError)
        ' Argument order here is RFC, folio, approval, series, year, unlike the file's
        ' RFC|NoAprobacion|Anio|Serie|Inicial|Final. Folio 250 falls in 1–500.
        Assert.True(sat.VerificaFolio("AAA010101AAA", "250", "123", "A", "2011", db), sat.cError)
    End Sub

    <Fact>
    Public Sub CargaOmiteEncabezadoYLineasCortas()
        ' The first line is taken as a header even though it is data, and the four-field line is
        ' dropped. Only NoSerie "3" remains.
        Assert.True(sat.CargaCSD(Archivo("1|2011-01-01|2013-01-01|AAA010101AAA|A", "2|2011-01-01|2013-01-01|AAA010101AAA", "3|2011-01-01|2013-01-01|AAA010101AAA|A"), db))
        ' Same rule for folios: the five-field line is dropped, leaving approval 3.
        Assert.True(sat.CargaFolios(Archivo("AAA010101AAA|1|2011|A|1|10", "AAA010101AAA|2|2011|A|1", "AAA010101AAA|3|2011|A|1|10"), db))
        Assert.Equal(CLng(1), Consulta("select count(*) from CSD"))
        Assert.Equal("3", Consulta("select NoSerie from CSD"))
        Assert.Equal(CLng(1), Consulta("select count(*) from Folios"))
        ' NoAprobacion comes back as a number while NoSerie came back as text "3".
        Assert.Equal(CLng(3), Consulta("select NoAprobacion from Folios"))
    End Sub

    <Fact>
    Public Sub RecargaCSDSoloCambiaEstado()
        sat.CargaCSD(Archivo(Encabezado, "1|2011-01-01|2013-01-01|AAA010101AAA|A"), db)
        ' Same NoSerie with new dates, RFC and state: the asserts show only EstadoCer changes.
        Assert.True(sat.CargaCSD(Archivo(Encabezado, "1|2014-01-01|2015-01-01|BBB010101BBB|C"), db))
        Assert.Equal("C", Consulta("select EstadoCer from CSD"))
        Assert.Equal("AAA010101AAA", Consulta("select RFC from CSD"))
        ' The file had "2013-01-01", yet the stored value carries a time, so dates are normalized
        ' on load.
        Assert.Equal("2013-01-01 00:00:00", Consulta("select fechaFinalCer from CSD"))
    End Sub

    <Fact>
    Public Sub VerificaCertificadoInforma()
        sat.CargaCSD(Archivo(Encabezado, "1|2011-01-01|2013-01-01|AAA010101AAA|A"), db)
        ' 2013-01-02 is one day past FechaFinal. The expected text, including its double space
        ' before REF, must match exactly.
        Assert.False(sat.VerificaCertificado("AAA010101AAA", "1", "2013-01-02", db))
        Assert.Equal("El certificado ya no es vigente  REF:AAA010101AAA/1/2013-01-02", sat.cError)
        ' The date is valid, so only the RFC mismatch is reported; the next case uses an unknown
        ' serial.
        Assert.False(sat.VerificaCertificado("BBB010101BBB", "1", "2012-01-01", db))
        Assert.Equal("El certificado no corresponde al RFC REF:BBB010101BBB/1", sat.cError)
        Assert.False(sat.VerificaCertificado("AAA010101AAA", "2", "2012-01-01", db))
        Assert.Equal("El certificado no se encuentra registrado REF:AAA010101AAA/2", sat.cError)
    End Sub

    <Fact>
    Public Sub VerificaFolioLimites()
        sat.CargaFolios(Archivo("encabezado", "AAA010101AAA|123|2011|A|1|500"), db)
        ' Both limits are inclusive: 1 and 500 pass and 501 fails.
        Assert.True(sat.VerificaFolio("AAA010101AAA", "1", "123", "A", "2011", db))
        Assert.True(sat.VerificaFolio("AAA010101AAA", "500", "123", "A", "2011", db))
        Assert.False(sat.VerificaFolio("AAA010101AAA", "501", "123", "A", "2011", db))
        Assert.Equal("El folio esta fuera de rango, REF: AAA010101AAA A 501", sat.cError)
        ' A non-numeric folio fails with some message whose text is not fixed.
        Assert.False(sat.VerificaFolio("AAA010101AAA", "abc", "123", "A", "2011", db))
        Assert.NotEqual("", sat.cError)
        Assert.False(sat.VerificaFolio("AAA010101AAA", "1", "124", "A", "2011", db))
        Assert.Equal("El folio no esta registrado, REF: AAA010101AAA A 1", sat.cError)
    End Sub

    <Fact>
    Public Sub CargaSinArchivo()
        ' A malformed final date "201" makes the whole load fail.
        Assert.False(sat.CargaCSD(Archivo(Encabezado, "1|2011-01-01|201|AAA010101AAA|A"), db))
        Assert.NotEqual("", sat.cError)
        Assert.False(sat.CargaCSD(Path.Combine(dir, "no.txt"), db))
        Assert.Equal("No existe archivo", sat.cError)
        Assert.False(sat.CargaFolios(Path.Combine(dir, "no.txt"), db))
        Assert.Equal("No existe archivo", sat.cError)
    End Sub
End Class
