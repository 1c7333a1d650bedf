' Loads certificate and folio lists from pipe-delimited text files into a SQLite database, and
' checks a given certificate or folio against those tables. Each public method first points the
' shared connection string lStrCnt at the database path it receives. It then reads through
' EjecutaSQL, which returns a DataSet, or writes through EjecutaSQLCmd, which returns the affected
' row count or -1. Errors never escape: they end up as text in cError and the method returns
' False, so callers check the Boolean and then read cError.
Imports System.Text
Imports System.Data.SQLite

Public Class SAT
    ''' <summary>
    ''' Connection string used by both private helpers. It stays empty until a public method builds
    ''' it as "Data Source=" plus the database path, and each public call overwrites it.
    ''' </summary>
    Private lStrCnt As String = ""
    ''' <summary>
    ''' Both helpers run SQL only when this equals "SQLite". For any other value, EjecutaSQL returns
    ''' an empty DataSet and EjecutaSQLCmd returns 0.
    ''' </summary>
    Private _Tipo As String = "SQLite"
    ''' <summary>
    ''' EjecutaSQL clears this on every call, so after a multi-line load it holds only messages
    ''' raised since the latest query.
    ''' </summary>
    Private _cError As String = ""
    Private _cErrorDetalle As String = ""

    Public Property cError() As String
        Get
            Return _cError
        End Get
        Set(ByVal value As String)
            _cError = value
        End Set
    End Property

    Public Property cErrorDetalle() As String
        Get
            Return _cErrorDetalle
        End Get
        Set(ByVal value As String)
            _cErrorDetalle = value
        End Set
    End Property
    ''' <summary>
    ''' Funcion utilizada para cargar los Certificados de Sellos Digitales posterior a la firma del documento SAT
    ''' </summary>
    ''' <param name="Archivo">Archivo de Certificados</param>
    ''' <param name="DB">Base de datos</param>
    Public Function CargaCSD(ByVal Archivo As String, ByVal DB As String) As Boolean
        Dim Valor, Cont, ActStd, NoActStd As Integer
        Dim lista() As String
        CargaCSD = False
        Cont = 0 : NoActStd = 0 : ActStd = 0
        ' Must be set before any helper call below, because both helpers open their connection
        ' from lStrCnt.
        lStrCnt = "Data Source=" & DB
        Try
            If System.IO.File.Exists(Archivo) Then
                Using MiArchivo As New System.IO.StreamReader(Archivo, System.Text.Encoding.Default)
                    Do While MiArchivo.Peek >= 0
                        lista = MiArchivo.ReadLine.Split("|"c)
                        ' Cont is 0 only for the first line, which is skipped as a header. Lines
                        ' with fewer than five fields are skipped silently, and fields after the
                        ' fifth are ignored.
                        If Cont > 0 AndAlso lista.Length >= 5 Then 'Para poder procesar no debe existir menos de 5 campos
                            Dim NoSerie As String = lista(0).Trim
                            Dim fechaInicio As String = lista(1).Trim
                            Dim fechaFinal As String = lista(2).Trim
                            Dim RFC As String = lista(3).Trim
                            Dim Estado As String = lista(4).Trim
                            Dim Ds As DataSet
                            ' This is a string comparison of the first four characters of the end
                            ' date: "2012" passes, while "2009" or anything lower is ignored. An
                            ' end date shorter than four characters makes Substring throw, which
                            ' ends the whole load in the Catch with False; rows already written
                            ' stay in the database.
                            If fechaFinal.Substring(0, 4) > "2009" Then
                                Ds = EjecutaSQL("Select EstadoCer from CSD where NoSerie=@NoSerie", 1, New Object() {New SQLiteParameter("@NoSerie", CambiaCorchetes(NoSerie))})
                                ' A failed query comes back as a DataSet with no tables. So
                                ' anything but exactly one table counts as an access failure for
                                ' this line, and the loop continues.
                                If Ds.Tables.Count = 1 Then
                                    Dim sql As New StringBuilder
                                    ' The serial is new, so it is inserted. datetime() stores the
                                    ' dates in SQLite's datetime text form so VerificaCertificado
                                    ' can compare them with BETWEEN; a date SQLite cannot parse is
                                    ' stored as NULL.
                                    If Ds.Tables(0).Rows.Count = 0 Then
                                        sql.Append("Insert Into CSD (NoSerie,fechaInicialCer,fechaFinalCer,RFC,EstadoCer) values ")
                                        sql.Append("(@NoSerie,datetime(@fechaInicio),datetime(@fechaFinal),@RFC,@Estado)")
                                        Valor = EjecutaSQLCmd(sql.ToString, 5, New Object() { _
                                            New SQLiteParameter("@NoSerie", CambiaCorchetes(NoSerie)), _
                                            New SQLiteParameter("@fechaInicio", CambiaCorchetes(fechaInicio)), _
                                            New SQLiteParameter("@fechaFinal", CambiaCorchetes(fechaFinal)), _
                                            New SQLiteParameter("@RFC", CambiaCorchetes(RFC)), _
                                            New SQLiteParameter("@Estado", CambiaCorchetes(Estado))})
                                        ' EjecutaSQLCmd reports a failed statement as -1, leaving
                                        ' its message in cError, so one bad line does not stop the
                                        ' loop.
                                        If Valor = -1 Then
                                            NoActStd += 1
                                        Else
                                            ActStd += 1
                                        End If
                                    Else
                                        ' For a serial that already exists, only the status is
                                        ' updated, and only when the trimmed stored status differs
                                        ' from the file's. The stored dates are kept.
                                        If Not Ds.Tables(0).Rows(0)("EstadoCer").ToString.Trim = Estado Then
                                            sql.Append("Update CSD Set EstadoCer=@Estado where NoSerie=@NoSerie")
                                            Valor = EjecutaSQLCmd(sql.ToString, 2, New Object() {New SQLiteParameter("@Estado", Estado), New SQLiteParameter("@NoSerie", CambiaCorchetes(NoSerie))})
                                            If Valor = -1 Then
                                                NoActStd += 1
                                            Else
                                                ActStd += 1
                                            End If
                                        End If
                                    End If
                                Else
                                    cError = "No se puede accesar información de certificados"
                                End If
                            End If

                        End If
                        Cont += 1
                    Loop
                    ' Reached once the whole file is read, so True means the file was processed,
                    ' not that every line was stored.
                    CargaCSD = True
                End Using
            Else
                cError = "No existe archivo"
            End If
        Catch ex As Exception
            cError = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Funcion que valida el estado del Certificado de Sellos Digitales posterior a la firma del documento SAT
    ''' </summary>
    ''' <param name="RFC">RFC del certificado</param>
    ''' <param name="Serie">Serie del certificado</param>
    ''' <param name="db">Base de datos</param>
    Public Function VerificaCertificado(ByVal RFC As String, ByVal serie As String, ByVal fecha As String, ByVal db As String) As Boolean
        Dim ds As DataSet
        VerificaCertificado = False
        lStrCnt = "Data Source=" & db
        Try
            ds = New DataSet
            Using objds As DataSet = ds
                Dim sql As New Text.StringBuilder
                ' Vigente is computed in SQL: it is 1 when datetime(@fecha) lies between the
                ' stored start and end, both inclusive. If fecha cannot be parsed, datetime()
                ' yields NULL, BETWEEN is not true, and Vigente is 0.
                sql.Append("select RFC,EstadoCer,Case When datetime(@fecha)  BETWEEN fechaInicialCer  and fechaFinalCer  Then 1 Else 0 End as Vigente")
                sql.Append(" from CSD where NoSerie=@serie")
                ds = EjecutaSQL(sql.ToString, 2, New Object() {New SQLiteParameter("@fecha", fecha), New SQLiteParameter("@serie", CambiaCorchetes(serie))})
                ' Checks run in order: registered, then RFC match, then validity. Only the first
                ' failure is reported, and only the first returned row is examined.
                If ds.Tables.Count = 1 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    ' The stored RFC is trimmed but the argument is not, so callers must pass it
                    ' without surrounding spaces and in the stored case.
                    If ds.Tables(0).Rows(0)("RFC").ToString.Trim = RFC Then
                        If ds.Tables(0).Rows(0)("Vigente") = 1 Then
                            VerificaCertificado = True
                        Else
                            _cError = "El certificado ya no es vigente  REF:" & RFC & "/" & serie & "/" & fecha
                        End If
                    Else
                        _cError = "El certificado no corresponde al RFC REF:" & RFC & "/" & serie
                    End If
                Else
                    _cError = "El certificado no se encuentra registrado REF:" & RFC & "/" & serie
                End If
            End Using
        Catch ex As Exception
            _cError = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Loads folio ranges from a pipe-delimited file with a header line, and needs at least six
    ''' fields per line: RFC, approval number, approval year, serie, first folio and last folio. A
    ''' line whose first four values already exist in Folios is left untouched, so the stored range
    ''' is never replaced.
    ''' </summary>
    Public Function CargaFolios(ByVal Archivo As String, ByVal DB As String) As Boolean
        Dim ds As DataSet
        Dim Valor, Cont, ActStd, NoActStd As Integer
        Dim lista() As String
        Dim FolioIni, FolioFin, NoApro As Integer
        CargaFolios = False
        Cont = 0 : ActStd = 0 : NoActStd = 0 : Valor = 0
        lStrCnt = "Data Source=" & DB
        Try
            If System.IO.File.Exists(Archivo) Then
                Using MiArchivo As New System.IO.StreamReader(Archivo, System.Text.Encoding.Default)
                    Do While MiArchivo.Peek >= 0
                        lista = MiArchivo.ReadLine.Split("|"c)
                        If Cont > 0 AndAlso lista.Length >= 6 Then
                            Dim RFC As String = lista(0).Trim
                            ' NoApro, FolioIni and FolioFin are Integers, so a non-numeric value
                            ' throws and ends the load with False; earlier inserts remain.
                            NoApro = lista(1).Trim
                            Dim AnioApro As String = lista(2).Trim
                            Dim Serie As String = lista(3).Trim
                            FolioIni = lista(4).Trim
                            FolioFin = lista(5).Trim
                            Dim sql As New Text.StringBuilder
                            sql.Append("Select RFC from Folios where RFC=@RFC and NoAprobacion=@NoApro and AnoAprobacion=@AnioApro and Serie=@Serie")
                            ds = EjecutaSQL(sql.ToString, 4, New Object() { _
                                New SQLiteParameter("@RFC", RFC), _
                                New SQLiteParameter("@NoApro", NoApro), _
                                New SQLiteParameter("@AnioApro", AnioApro), _
                                New SQLiteParameter("@Serie", Serie)})
                            If ds.Tables.Count = 1 Then
                                sql = New Text.StringBuilder
                                If ds.Tables(0).Rows.Count = 0 Then
                                    sql.Append("Insert Into Folios (RFC,NoAprobacion,AnoAprobacion,Serie,FolioInicial,FolioFinal) values ")
                                    sql.Append("(@RFC,@NoApro,@AnioApro,@Serie,@FolioIni,@FolioFin)")
                                    Valor = EjecutaSQLCmd(sql.ToString, 6, New Object() { _
                                        New SQLiteParameter("@RFC", RFC), _
                                        New SQLiteParameter("@NoApro", NoApro), _
                                        New SQLiteParameter("@AnioApro", AnioApro), _
                                        New SQLiteParameter("@Serie", Serie), _
                                        New SQLiteParameter("@FolioIni", FolioIni), _
                                        New SQLiteParameter("@FolioFin", FolioFin)})
                                    If Valor = -1 Then
                                        NoActStd += 1
                                    Else
                                        ActStd += 1
                                    End If
                                End If
                            Else
                                cError = "No se puede accesar información de certificados"
                            End If
                        End If
                        Cont += 1
                    Loop
                    CargaFolios = True
                End Using
            Else
                cError = "No existe archivo"
            End If
        Catch ex As Exception
            cError = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' The four key values are trimmed before lookup, matching the trimming CargaFolios applies
    ''' when loading.
    ''' </summary>
    Public Function VerificaFolio(ByVal RFC As String, ByVal Folio As String, ByVal NoApro As String, ByVal Serie As String, ByVal AnioAprobacion As String, ByVal DB As String) As Boolean
        Dim ds As New DataSet
        VerificaFolio = False
        lStrCnt = "Data Source=" & DB
        Dim sql As New StringBuilder
        Dim lDouFolio As Double
        With sql
            .Append("Select FolioInicial, FolioFinal From Folios Where RFC = @RFC and NoAprobacion = @NoApro and Serie = @Serie and AnoAprobacion = @AnioAprobacion")
        End With
        Dim parametros() As Object = New Object() { _
            New SQLiteParameter("@RFC", RFC.Trim), _
            New SQLiteParameter("@NoApro", NoApro.Trim), _
            New SQLiteParameter("@Serie", Serie.Trim), _
            New SQLiteParameter("@AnioAprobacion", AnioAprobacion.Trim)}
        Try
            Using objDs As DataSet = ds
                ds = EjecutaSQL(sql.ToString, 4, parametros)
                If ds.Tables.Count = 1 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    ' A non-numeric folio fails this conversion and lands in the Catch, which
                    ' returns False with the conversion message.
                    lDouFolio = Folio
                    ' Both bounds are inclusive. With FolioInicial 1 and FolioFinal 500, folio
                    ' "500" passes and "501" fails.
                    If lDouFolio >= ds.Tables(0).Rows(0)(0) And lDouFolio <= ds.Tables(0).Rows(0)(1) Then
                        VerificaFolio = True
                    Else
                        _cError = "El folio esta fuera de rango, REF: " & RFC & " " & Serie & " " & Folio
                    End If
                Else
                    _cError = "El folio no esta registrado, REF: " & RFC & " " & Serie & " " & Folio
                End If
            End Using
        Catch ex As Exception
            _cError = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Stored serials and looked-up serials both pass through this replacement, so they agree.
    ''' Nothing throws here, which the callers' Catch blocks turn into a cError message.
    ''' </summary>
    Private Function CambiaCorchetes(ByVal valor As String) As String
        Return valor.Replace("[", "{").Replace("]", "}")
    End Function

    ''' <summary>
    ''' The first pNoParametros items of parmArray become parameters, so the count must not exceed
    ''' the array length. On any failure the message goes to _cError and the returned DataSet may
    ''' have no tables, which is how callers detect the failure.
    ''' </summary>
    Private Function EjecutaSQL(ByVal pStrSql As String, Optional ByVal pNoParametros As Integer = 0, Optional ByVal parmArray() As Object = Nothing) As DataSet
        Dim lDs As New DataSet
        _cError = ""

        Try
            If _Tipo = "SQLite" Then
                Dim lCnx As New SQLiteConnection(lStrCnt)
                Dim dad As New SQLiteDataAdapter(pStrSql, lCnx)
                Dim i As Integer
                Using lCnx
                    Using dad
                        If pNoParametros > 0 Then
                            For i = 0 To pNoParametros - 1
                                dad.SelectCommand.Parameters.Add(parmArray(i))
                            Next
                        End If
                        lCnx.Open()
                        dad.Fill(lDs)
                    End Using
                End Using
            End If
        Catch ex As Exception
            _cError = ex.Message
        End Try
        Return lDs
    End Function
    ''' <summary>
    ''' Returns the affected row count, or -1 on any exception with the message in _cError. Unlike
    ''' EjecutaSQL, it does not clear _cError first.
    ''' </summary>
    Private Function EjecutaSQLCmd(ByVal pStrSql As String, Optional ByVal pNoParametros As Integer = 0, Optional ByVal parmArray() As Object = Nothing) As Integer
        Dim lRegAfec As Integer = 0
        Try
            If _Tipo = "SQLite" Then
                Dim lCnx As New SQLiteConnection()
                Dim LCmd As New SQLiteCommand()
                Dim i As Integer
                Using lCnx
                    Using LCmd
                        lCnx.ConnectionString = lStrCnt
                        lCnx.Open()
                        LCmd.CommandText = pStrSql
                        If pNoParametros > 0 Then
                            For i = 0 To pNoParametros - 1
                                LCmd.Parameters.Add(parmArray(i))
                            Next
                        End If
                        LCmd.Connection = lCnx
                        lRegAfec = LCmd.ExecuteNonQuery()
                    End Using
                End Using
            End If
        Catch ex As Exception
            _cError = ex.Message
            lRegAfec = -1
        End Try
        Return lRegAfec
    End Function
End Class
