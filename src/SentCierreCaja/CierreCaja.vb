' Records, checks and removes cash-register closings in SQL Server through the connection helper
' `ser`. RealizarCierre and RealizarCierreBillete take the next closing number, then, inside one
' named transaction, insert a CAJACIERRE header, one CAJASALDO row per balance row and an audit
' entry before committing; the billete variant also writes banknote breakdowns. EliminarCierre and
' EliminarCierreBillete delete those rows in dependent-first order under their own transaction.
' The Verificar methods are read-only existence checks, and the two Recorrer methods return open
' readers. The class fields (cnn, myTrans, sql, the row values) are shared by all methods, so each
' call overwrites what the previous one left.
Imports System.Data.SqlClient
Public Class CierreCaja
    ''' <summary>
    ''' Every method gets its open connection from ser.Abrir and hands it back to ser.Cerrar in
    ''' Finally.
    ''' </summary>
    Private ser As New BD.ABD
    ''' <summary>
    ''' Used only for MaximoMas1; sentFuncion, of the same type, is used only for Descripcion_Tabla.
    ''' </summary>
    Private max As New Funcion.Funcion
    Private sentFuncion As New Funcion.Funcion
    Private auditoria As New SentAuditoria.Auditoria
    Private sql As String
    Private sql2 As String
    ''' <summary>
    ''' Replaced by each write method; its name must match the name passed to Rollback in that
    ''' method's Catch.
    ''' </summary>
    Private myTrans As SqlTransaction
    Private cmd As SqlCommand
    Private ds As DataSet
    Private dr As SqlDataReader
    Private da As SqlDataAdapter
    Private cnn As SqlConnection
    Private strFecha As String
    Private formato As New System.Globalization.CultureInfo("es-PY", True)
    Private fecha As Date
    Private b As Date
    Private cotizacion1 As String
    Private cotizacion2 As String
    ''' <summary>
    ''' Besides feeding the closing audit, this value is also passed to the audit by both Eliminar
    ''' methods, which never assign it, so there it carries whatever an earlier closing on this
    ''' instance left.
    ''' </summary>
    Private importe As String
    Private moneda As String
    Private i As Integer
    Public Function RealizarCierre(ByVal numCaja As Long, ByVal codCobrador As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long,
                                   ByVal fechaCierre As String, ByVal dtSaldo As DataTable, ByVal codsucursal As Long) As Boolean
        Dim cmd As New SqlCommand()
        cnn = New SqlConnection()
        cnn = ser.Abrir
        ' Read on the open connection before the transaction begins. A result of 0 is treated as
        ' the first closing and becomes 1.
        Dim numCierre As Long = max.MaximoMas1("NUMCIERRE", "CAJACIERRE", cnn)
        If numCierre = 0 Then
            numCierre = 1
        End If

        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CierreCaja")

        cmd.Connection = cnn
        ' SqlClient refuses to run a command on a connection with a pending local transaction
        ' unless the command carries that transaction, so every statement below goes through this
        ' one cmd.
        cmd.Transaction = myTrans
        ' Added once and reused by every statement run on cmd; a Nothing date is sent as an empty
        ' string.
        cmd.Parameters.AddWithValue("@FECHACIERRE", If(fechaCierre, ""))

        Try
            sql = ""
            ' @ULTIMAFECHA is the FECCIERRE of the highest-numbered earlier closing for this
            ' register and company, passed through style 103 (dd/mm/yyyy) text. FECAPERTURA takes
            ' it, or falls back to the new closing date when no earlier closing exists, so a first
            ' closing opens and closes on the same day.
            sql = "DECLARE @ULTIMAFECHA AS DATETIME " &
                  "SET @ULTIMAFECHA = (SELECT CONVERT(VARCHAR(10), CC.FECCIERRE, 103) " &
                  "FROM CAJACIERRE CC WHERE CC.NUMCIERRE = (SELECT MAX(CCI.NUMCIERRE) " &
                  "FROM CAJACIERRE CCI WHERE CCI.NUMCAJA = " & numCaja & " " &
                  "AND CCI.CODEMPRESA = " & codEmpresa & "))" &
                  "INSERT INTO CAJACIERRE(NUMCIERRE, NUMCAJA, CODUSUARIO, CODEMPRESA, CODCOBRADOR, FECAPERTURA, FECCIERRE, " &
                  "FECGRA) VALUES(" & numCierre & ", " & numCaja & ", " & codUsuario & ", " & codEmpresa & ", " & codCobrador & ", " &
                  "ISNULL(@ULTIMAFECHA, @FECHACIERRE), @FECHACIERRE, " &
                  "GETDATE()) "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            'INSERTA EN SALDOCIERRE LAS FORMAS DE COBRO
            For i = 0 To dtSaldo.Rows.Count - 1

                ' Turns local-format text into invariant decimal text: "1.234,50" loses the dot
                ' and becomes "1234,50", then the comma becomes a point, giving "1234.50". The
                ' same conversion is applied to each amount below.
                cotizacion1 = dtSaldo.Rows(i)("Cotizacion1")
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")

                cotizacion2 = dtSaldo.Rows(i)("Cotizacion2")
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")

                importe = dtSaldo.Rows(i)("Importe")
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")
                ' Kept only so the audit below can describe the currency of the last row.
                moneda = dtSaldo.Rows(i)("CodMoneda")

                sql = ""
                ' The opening balance is the IMPORTE of the CAJAINGRESOS row with the same payment
                ' method, currency, register and date whose TIPOEGRESO has PRIORIDAD 1, or 0 when
                ' there is none. Because the subquery is scalar, two matching rows make the
                ' statement fail and roll back the whole closing.
                sql = "DECLARE @SALDOINICIAL NUMERIC(18,5) " &
                "SET @SALDOINICIAL = ISNULL((SELECT CI.IMPORTE  AS SALDOINICIAL FROM CAJAINGRESOS CI INNER JOIN " &
                "TIPOEGRESO TE ON TE.CODTIPOEGRESO = CI.CODTIPOEGRESO WHERE CI.CODFORCOBRO = @CODFORCOBRO " &
                "AND CI.CODMONEDA = @CODMONEDA " &
                "AND CI.NUMCAJA = " & numCaja & " " &
                "AND CI.FECINGRESO = CAST(@FECHACIERRE AS DATETIME) " &
                "AND TE.PRIORIDAD = 1), 0) " &
                "INSERT INTO CAJASALDO(NUMCIERRE, CODFORCOBRO, CODMONEDA, COTIZACION1, COTIZACION2, " &
                "SALDOINICIAL, SALDOCIERRE) " &
                "VALUES(" & numCierre & ", @CODFORCOBRO, @CODMONEDA, @COTIZACION1, @COTIZACION2, " &
                "@SALDOINICIAL, @IMPORTE) "
                ' cmd is reused on every iteration, so each name is replaced rather than appended,
                ' leaving exactly one value per parameter for this row.
                AsignarParametro(cmd, "@CODFORCOBRO", dtSaldo.Rows(i)("CodForCobro"))
                AsignarParametro(cmd, "@CODMONEDA", dtSaldo.Rows(i)("CodMoneda"))
                AsignarParametro(cmd, "@COTIZACION1", cotizacion1)
                AsignarParametro(cmd, "@COTIZACION2", cotizacion2)
                AsignarParametro(cmd, "@IMPORTE", importe)
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

            Next i

            ' cmd is handed to the audit call still enlisted in myTrans, with its parameter list
            ' emptied first.
            cmd.Parameters.Clear()
            ' moneda, cotizacion1, cotizacion2 and importe hold the values of the last dtSaldo row
            ' processed, and dtSaldo.Rows.Count records how many balances were written.
            auditoria.InsertarMovimiento("Cierre de Caja", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codsucursal, codEmpresa),
                                    "", " Cierre Nro.: " & numCierre, sentFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", moneda, codEmpresa),
                                    cotizacion1, cotizacion2, fechaCierre, "", "", importe, dtSaldo.Rows.Count, 1, 0, 0, codUsuario, codEmpresa, cmd)

            ' Nothing is committed until the header, every balance row and the audit call have
            ' succeeded.
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("CierreCaja")
            Catch
                ' If Rollback itself throws while the transaction still has a connection, False is
                ' returned without showing the message. Finally still closes the connection.
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.Message)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Same flow as RealizarCierre, with two differences. SALDOINICIAL uses SUM, so several
    ''' matching income rows add up instead of failing. Each balance row whose CodForCobro is 1 also
    ''' gets a banknote breakdown built from dtBilletes.
    ''' </summary>
    Public Function RealizarCierreBillete(ByVal numCaja As Long, ByVal codCobrador As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long,
                                   ByVal fechaCierre As String, ByVal dtSaldo As DataTable, ByVal codsucursal As Long, ByVal dtBilletes As DataTable) As Boolean
        Dim cmd As New SqlCommand()
        cnn = New SqlConnection()
        cnn = ser.Abrir
        Dim numCierre As Long = max.MaximoMas1("NUMCIERRE", "CAJACIERRE", cnn)
        If numCierre = 0 Then
            numCierre = 1
        End If

        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CierreCaja")

        cmd.Connection = cnn
        cmd.Transaction = myTrans
        cmd.Parameters.AddWithValue("@FECHACIERRE", If(fechaCierre, ""))

        ' Receives the breakdown code generated by the header insert below and is spliced into
        ' every detail insert.
        Dim codDesglose As Long

        Dim idx As Integer
        Dim Importe_DG As String

        Try
            sql = ""
            sql = "DECLARE @ULTIMAFECHA AS DATETIME " &
                  "SET @ULTIMAFECHA = (SELECT CONVERT(VARCHAR(10), CC.FECCIERRE, 103) " &
                  "FROM CAJACIERRE CC WHERE CC.NUMCIERRE = (SELECT MAX(CCI.NUMCIERRE) " &
                  "FROM CAJACIERRE CCI WHERE CCI.NUMCAJA = " & numCaja & " " &
                  "AND CCI.CODEMPRESA = " & codEmpresa & "))" &
                  "INSERT INTO CAJACIERRE(NUMCIERRE, NUMCAJA, CODUSUARIO, CODEMPRESA, CODCOBRADOR, FECAPERTURA, FECCIERRE, " &
                  "FECGRA) VALUES(" & numCierre & ", " & numCaja & ", " & codUsuario & ", " & codEmpresa & ", " & codCobrador & ", " &
                  "ISNULL(@ULTIMAFECHA, @FECHACIERRE), @FECHACIERRE, " &
                  "GETDATE()) "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            'INSERTA EN SALDOCIERRE LAS FORMAS DE COBRO
            For i = 0 To dtSaldo.Rows.Count - 1

                cotizacion1 = dtSaldo.Rows(i)("Cotizacion1")
                cotizacion1 = cotizacion1.Replace(".", "")
                cotizacion1 = cotizacion1.Replace(",", ".")

                cotizacion2 = dtSaldo.Rows(i)("Cotizacion2")
                cotizacion2 = cotizacion2.Replace(".", "")
                cotizacion2 = cotizacion2.Replace(",", ".")

                importe = dtSaldo.Rows(i)("Importe")
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")
                moneda = dtSaldo.Rows(i)("CodMoneda")

                sql = ""
                sql = "DECLARE @SALDOINICIAL NUMERIC(18,5) " &
                "SET @SALDOINICIAL = ISNULL((SELECT SUM(CI.IMPORTE)  AS SALDOINICIAL FROM CAJAINGRESOS CI INNER JOIN " &
                "TIPOEGRESO TE ON TE.CODTIPOEGRESO = CI.CODTIPOEGRESO WHERE CI.CODFORCOBRO = @CODFORCOBRO " &
                "AND CI.CODMONEDA = @CODMONEDA " &
                "AND CI.NUMCAJA = " & numCaja & " " &
                "AND CI.FECINGRESO = CAST(@FECHACIERRE AS DATETIME) " &
                "AND TE.PRIORIDAD = 1), 0) " &
                "INSERT INTO CAJASALDO(NUMCIERRE, CODFORCOBRO, CODMONEDA, COTIZACION1, COTIZACION2, " &
                "SALDOINICIAL, SALDOCIERRE) " &
                "VALUES(" & numCierre & ", @CODFORCOBRO, @CODMONEDA, @COTIZACION1, @COTIZACION2, " &
                "@SALDOINICIAL, @IMPORTE) "
                AsignarParametro(cmd, "@CODFORCOBRO", dtSaldo.Rows(i)("CodForCobro"))
                AsignarParametro(cmd, "@CODMONEDA", dtSaldo.Rows(i)("CodMoneda"))
                AsignarParametro(cmd, "@COTIZACION1", cotizacion1)
                AsignarParametro(cmd, "@COTIZACION2", cotizacion2)
                AsignarParametro(cmd, "@IMPORTE", importe)
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                ' Only rows whose payment-method code equals 1 get a breakdown. An empty
                ' dtBilletes skips it entirely.
                If dtSaldo.Rows(i)("CodForCobro") = 1 Then

                    If dtBilletes.Rows.Count > 0 Then

                        idx = 0

                        ' Only the first dtBilletes row supplies the single DESGLOSEBILLETEDETALLE
                        ' amount, using the same dot/comma conversion.
                        Importe_DG = dtBilletes.Rows(idx)("importe")
                        Importe_DG = Importe_DG.Replace(".", "")
                        Importe_DG = Importe_DG.Replace(",", ".")
                        AsignarParametro(cmd, "@IMPORTE_DG", Importe_DG)

                        sql = ""
                        ' The new code is computed inside the transaction as the current maximum
                        ' plus one (a maximum of 41 gives 42, an empty table gives 1). Header and
                        ' one detail row are inserted, and the final SELECT returns the code to
                        ' the client.
                        sql = "DECLARE @CODDESGLOSE NUMERIC(9) " & vbCrLf &
                                " SET @CODDESGLOSE = (SELECT ISNULL(MAX(CODDESGLOSE),0) + 1 FROM DESGLOSEBILLETE) " & vbCrLf &
                                " INSERT INTO DESGLOSEBILLETE (CODDESGLOSE, MON_CODMONEDA, CODFORCOBRO, CODEMPRESA, CODUSUARIO, FECGRA,NUMCIERRE) " & vbCrLf &
                                " VALUES(@CODDESGLOSE, @CODMONEDA, @CODFORCOBRO, " & codEmpresa & ", " & vbCrLf &
                                " " & codUsuario & ", GETDATE()," & numCierre & ") " & vbCrLf &
                                " INSERT INTO DESGLOSEBILLETEDETALLE (CODDESGLOSE, CODMONEDA, IMPORTE) " & vbCrLf &
                                " VALUES(@CODDESGLOSE, @CODMONEDA, @IMPORTE_DG ) " & vbCrLf &
                                " SELECT @CODDESGLOSE  AS CODDESGLOSE "
                        cmd.CommandText = sql
                        dr = cmd.ExecuteReader()

                        ' The batch yields one row, so the loop just keeps its CODDESGLOSE.
                        While dr.Read()
                            codDesglose = CLng(dr("CODDESGLOSE"))
                        End While
                        sql = ""
                        'Recorro la tabla dtBilletes
                        Dim Valor As String
                        ' Builds one multi-statement batch with numbered parameter names. Three
                        ' banknote rows produce @CODBILLETE0..2, @CANTIDAD0..2 and @VALOR0..2, all
                        ' sent in a single ExecuteNonQuery. sql was reset just above, so a later
                        ' row with code 1 starts a fresh batch.
                        For idx = 0 To dtBilletes.Rows.Count - 1

                            Valor = dtBilletes.Rows(idx)("VALOR")
                            Valor = Valor.Replace(".", "")
                            Valor = Valor.Replace(",", ".")

                            sql = sql & vbCrLf &
                    " INSERT INTO DESGLOSEBILLETEDET(CODDESGLOSE, CODMONEDA, CODBILLETE, CANTIDAD, IMPORTE) " & vbCrLf &
                    " VALUES (" & codDesglose & ", @CODMONEDA, @CODBILLETE" & idx & "," & vbCrLf &
                    " @CANTIDAD" & idx & ", @VALOR" & idx & ") "
                            AsignarParametro(cmd, "@CODBILLETE" & idx, dtBilletes.Rows(idx)("CODBILLETE"))
                            AsignarParametro(cmd, "@CANTIDAD" & idx, dtBilletes.Rows(idx)("CANTIDAD"))
                            AsignarParametro(cmd, "@VALOR" & idx, Valor)

                        Next
                        ' The reader must be closed before cmd runs again, since the connection
                        ' cannot execute another command while a reader on it is open.
                        dr.Close()
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()

                    End If


                End If
            Next i

            cmd.Parameters.Clear()
            auditoria.InsertarMovimiento("Cierre de Caja", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codsucursal, codEmpresa),
                                    "", " Cierre Nro.: " & numCierre, sentFuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", moneda, codEmpresa),
                                    cotizacion1, cotizacion2, fechaCierre, "", "", importe, dtSaldo.Rows.Count, 1, 0, 0, codUsuario, codEmpresa, cmd)

            myTrans.Commit()
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Try
                myTrans.Rollback("CierreCaja")
            Catch
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.Message)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Returns True when this register and company have at least one closing and the given date,
    ''' compared with `forma`, holds against their latest FECCIERRE. For example, "&lt;=" is True
    ''' when the date is not after the latest closing.
    ''' </summary>
    Public Function VerificarCierre(ByVal numCaja As Long, ByVal codEmpresa As Long, ByVal fechaCierre As String, ByVal forma As String) As Boolean
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader
        sql = ""
        ' `forma` is spliced into the SQL, so only the listed operators pass. Nothing or anything
        ' else throws ArgumentException before a connection is opened. The match ignores case, but
        ' the text is inserted as given.
        Dim operador As String = If(forma, "").Trim()
        Select Case operador.ToUpperInvariant()
            Case "=", "<>", "!=", "<", ">", "<=", ">=", "!<", "!>", "IN", "NOT IN"
            Case Else
                Throw New ArgumentException("Operador de comparación no válido.", "forma")
        End Select
        sql = "SELECT C.NUMCIERRE " &
              "FROM CAJACIERRE C " &
              "WHERE C.NUMCAJA = " & numCaja & " AND C.CODEMPRESA = " & codEmpresa & " " &
              "AND ( CAST(@FECHACIERRE AS DATETIME) " & operador & " (SELECT MAX(CC.FECCIERRE) " &
              "FROM CAJACIERRE CC " &
              " WHERE CC.NUMCAJA = " & numCaja & " AND CC.CODEMPRESA = " & codEmpresa & " )) "
        Try
            cnn = New SqlConnection()
            cnn = ser.Abrir
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@FECHACIERRE", If(fechaCierre, ""))
            dr = cmd.ExecuteReader
            ' Only the presence of a row matters. Errors also return False, just like no match.
            If dr.HasRows = True Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        Finally
            If dr IsNot Nothing Then dr.Close()
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Works in two phases. First it picks a shift and cutoff time from the server clock. Then it
    ''' looks for sales of the company with ESTADO 0, MODALIDADPAGO 0 and FECHAVENTA equal to the
    ''' date, that fall inside that shift and have no ENVIOSDETALLE or CAJAFACTURASCOBRADAS rows. It
    ''' returns True if any such sale exists.
    ''' </summary>
    Public Function VerificaFacturasPendientes(ByVal numCaja As Long, ByVal codEmpresa As Long, ByVal fechaCierre As String) As Boolean
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader
        Dim cmd2 As New SqlCommand
        Dim dr2 As SqlDataReader
        Dim cnnTurno As New SqlConnection
        Dim horario As String
        Dim turno As Integer

        Try
            sql2 = ""
            ' A server time before 13:00:00 gives shift 1, otherwise shift 2; HORARIO is
            ' "13:00:00" either way. At 09:30 shift 1 keeps sales recorded before 13:00:00, and at
            ' 15:00 shift 2 keeps those at or after it. Style 108 yields fixed-width hh:mi:ss
            ' text, so string comparison orders times correctly.
            sql2 = "SELECT CASE WHEN CONVERT(VARCHAR(10),GETDATE(),108)< '13:00:00' THEN 1
ELSE 2 END AS TURNO,CASE WHEN CONVERT(VARCHAR(10),GETDATE(),108)< '13:00:00' THEN '13:00:00' ELSE '13:00:00' END AS HORARIO "

            cnnTurno = New SqlConnection()
            cnnTurno = ser.Abrir

            cmd2.Connection = cnnTurno
            cmd2.CommandText = sql2

            dr2 = cmd2.ExecuteReader
            ' Register 7 is fixed to shift 1 with a 13:00:00 cutoff, whatever the clock says.
            If numCaja = 7 Then
                horario = "13:00:00"
                turno = 1
            Else
                While dr2.Read
                    horario = dr2("HORARIO")
                    turno = dr2("TURNO")
                End While
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dr2 IsNot Nothing Then dr2.Close()
            ser.Cerrar(cnnTurno)
        End Try
        ' If the shift lookup failed, turno is still 0 and horario is Nothing. The second branch
        ' then runs with an empty cutoff, which every time text satisfies.
        If turno = 1 Then
            sql = ""
            sql = "SELECT V.CODVENTA AS CONTADOR
FROM VENTAS V 
WHERE V.CODEMPRESA=" & codEmpresa & " AND V.ESTADO=0 AND V.MODALIDADPAGO=0
AND FECHAVENTA= @FECHACIERRE 
AND CONVERT(VARCHAR(10),V.FECGRA,108)< '" & horario & "' 
AND (SELECT COUNT(CODVENTA)FROM ENVIOSDETALLE WHERE CODVENTA=V.CODVENTA)=0 
AND (SELECT COUNT(CODVENTA)FROM CAJAFACTURASCOBRADAS WHERE CODVENTA=V.CODVENTA)=0 "
        Else
            sql = ""
            sql = "SELECT V.CODVENTA AS CONTADOR
FROM VENTAS V 
WHERE V.CODEMPRESA=" & codEmpresa & " AND V.ESTADO=0 AND V.MODALIDADPAGO=0
AND FECHAVENTA= @FECHACIERRE 
AND CONVERT(VARCHAR(10),V.FECGRA,108)>= '" & horario & "' 
AND (SELECT COUNT(CODVENTA)FROM ENVIOSDETALLE WHERE CODVENTA=V.CODVENTA)=0 
AND (SELECT COUNT(CODVENTA)FROM CAJAFACTURASCOBRADAS WHERE CODVENTA=V.CODVENTA)=0 "
        End If

        Try
            cnn = New SqlConnection()
            cnn = ser.Abrir
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@FECHACIERRE", If(fechaCierre, ""))
            dr = cmd.ExecuteReader
            If dr.HasRows = True Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        Finally
            If dr IsNot Nothing Then dr.Close()
            ser.Cerrar(cnn)
        End Try
    End Function
    'RETORNAR LAS COTIZACIONES DE LA TABLA COTIZACION DEL SISTEMA
    Public Function RecorrerCotizacion(codigo_empresa As Integer) As SqlDataReader
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader
        sql = ""
        ' For each currency of the company, returns the COTIZACION row with that currency's latest
        ' FECHAMOVIMIENTO. Currencies with no quote drop out of the join, and two quotes on the
        ' same latest date both appear. Null factors come back as 0 and the date as dd/mm/yyyy
        ' text.
        sql = "SELECT RTRIM(M.DESMONEDA) AS DESMONEDA, ISNULL(C.FACTORCOBRO, 0) AS FACTORCOBRO, ISNULL(C.FACTORVENTA, 0) AS FACTORVENTA, " &
              "ISNULL(CONVERT(VARCHAR(10), C.FECHAMOVIMIENTO, 103), '') AS FECHA " &
              "FROM MONEDA M, COTIZACION C " &
              "WHERE(M.CODMONEDA = C.CODMONEDA) " &
              "AND M.CODEMPRESA = " & codigo_empresa &
              " AND C.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) FROM COTIZACION CO WHERE CO.CODMONEDA = M.CODMONEDA)"
        Try
            cnn = New SqlConnection()
            cnn = ser.Abrir
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' The reader is returned open, and closing it closes the connection. On an error the
            ' connection is closed, the message is shown and Nothing is returned.
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Deletes the closing whose FECCIERRE equals `fecha` exactly, together with its breakdowns and
    ''' balances, in one transaction. Returns False and rolls back on any error.
    ''' </summary>
    Public Function EliminarCierre(ByVal numCaja As Long, ByVal fecha As String, ByVal codSucursal As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean
        Dim cmd As New SqlCommand()
        cnn = New SqlConnection
        cnn = ser.Abrir
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarCierreCaja")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        cmd.Parameters.AddWithValue("@FECHACIERRE", If(fecha, ""))

        Try
            ' The breakdowns (one per cash row) are deleted detail-first, then their headers, so no
            ' detail row is left pointing at a removed header. The closing is found by exact
            ' FECCIERRE, register and company.
            sql = "DECLARE @NUMCIERRE NUMERIC(9) " & _
                " SET @NUMCIERRE = (SELECT NUMCIERRE FROM CAJACIERRE WHERE FECCIERRE = CAST(@FECHACIERRE AS DATETIME) AND NUMCAJA = '" & numCaja & "' AND CODEMPRESA = @CODEMPRESA) " & _
                "DELETE FROM DESGLOSEBILLETEDET WHERE CODDESGLOSE IN (SELECT CODDESGLOSE FROM DESGLOSEBILLETE WHERE NUMCIERRE = @NUMCIERRE) " & _
                "DELETE FROM DESGLOSEBILLETEDETALLE WHERE CODDESGLOSE IN (SELECT CODDESGLOSE FROM DESGLOSEBILLETE WHERE NUMCIERRE = @NUMCIERRE) " & _
                " DELETE FROM DESGLOSEBILLETE WHERE NUMCIERRE = @NUMCIERRE "
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            ' T-SQL variables live only for one batch, so @NUMCIERRE is resolved again here.
            ' Balances go before the header. If no closing matches, @NUMCIERRE is NULL, "= NULL"
            ' matches nothing and the method still commits and returns True. If two closings
            ' match, the scalar subquery fails and everything rolls back.
            sql = "DECLARE @NUMCIERRE NUMERIC(9) " &
                "SET @NUMCIERRE = (SELECT NUMCIERRE FROM CAJACIERRE WHERE FECCIERRE = CAST(@FECHACIERRE AS DATETIME) AND NUMCAJA = " & numCaja & " AND CODEMPRESA = " & codEmpresa & ") " &
                " DELETE FROM CAJASALDO WHERE NUMCIERRE = @NUMCIERRE " &
                " DELETE FROM CAJACIERRE WHERE NUMCIERRE = @NUMCIERRE "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            cmd.Parameters.Clear()
            ' The audit gets the date in both date positions and runs on cmd, still enlisted in
            ' myTrans, so it commits or rolls back with the deletes.
            auditoria.InsertarMovimiento("Eliminar Cierre de Caja", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa),
                                         "", "", "", "", "", fecha, fecha, "Eliminacion de cierre de Caja", importe, "", 0, 0, 1, codUsuario, codEmpresa, cmd)

            myTrans.Commit()

            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarCierreCaja")
            Catch
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.Message)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Same as EliminarCierre without the breakdown tables. Only CAJASALDO and then CAJACIERRE are
    ''' removed, and the audit is labelled "Cierre de Caja".
    ''' </summary>
    Public Function EliminarCierreBillete(ByVal numCaja As Long, ByVal fecha As String, ByVal codSucursal As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean
        Dim cmd As New SqlCommand()
        cnn = New SqlConnection
        cnn = ser.Abrir
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarCierreCaja")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        cmd.Parameters.AddWithValue("@FECHACIERRE", If(fecha, ""))

        Try
            sql = ""
            sql = "DECLARE @NUMCIERRE NUMERIC(9) " &
                "SET @NUMCIERRE = (SELECT NUMCIERRE FROM CAJACIERRE WHERE FECCIERRE = CAST(@FECHACIERRE AS DATETIME) AND NUMCAJA = " & numCaja & " AND CODEMPRESA = " & codEmpresa & ") " &
                " DELETE FROM CAJASALDO WHERE NUMCIERRE = @NUMCIERRE " &
                " DELETE FROM CAJACIERRE WHERE NUMCIERRE = @NUMCIERRE "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            cmd.Parameters.Clear()
            auditoria.InsertarMovimiento("Cierre de Caja", sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa),
                                         "", "", "", "", "", fecha, fecha, "Eliminacion de cierre de Caja", importe, "", 0, 0, 1, codUsuario, codEmpresa, cmd)

            myTrans.Commit()

            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarCierreCaja")
            Catch
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            MsgBox(ex.Message)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    Public Function DsRecorrerFormasCobroCierre(ByVal numcaja As Long, ByVal codigo_empresa As Long, ByVal Fecha_cierre As String) As SqlDataReader
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader
        'Recorremos el detalle dependiendo de los items
        sql = ""
        ' One row per CAJASALDO balance of the closing with exactly this FECCIERRE, register and
        ' company, with SALDOCIERRE returned as IMPORTE. Inner joins drop balances whose currency
        ' or payment method has no lookup row.
        sql = " SELECT CCI.NUMCIERRE, CS.CODFORCOBRO, RTRIM(TF.DESFORCOBRO) AS FORCOBRO, RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, CS.CODMONEDA, " &
              "RTRIM(M.NUMMONEDA) AS MONEDA, CS.COTIZACION1, CS.COTIZACION2, CS.SALDOCIERRE AS IMPORTE  " &
              "FROM CAJACIERRE CCI INNER JOIN CAJASALDO CS ON CCI.NUMCIERRE = CS.NUMCIERRE " &
              "INNER JOIN MONEDA M ON CS.CODMONEDA = M.CODMONEDA INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CS.CODFORCOBRO " &
              "WHERE CCI.NUMCAJA = " & numcaja & " AND CCI.CODEMPRESA = " & codigo_empresa & " " &
              "AND CCI.FECCIERRE = CAST(@FECHACIERRE AS DATETIME) "

        Try
            cnn = New SqlConnection()
            cnn = ser.Abrir
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@FECHACIERRE", If(Fecha_cierre, ""))
            ' The reader is returned open; closing it closes its connection.
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

            Return dr
        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Replace-or-add keeps a single parameter per name on a command reused across loop iterations,
    ''' so each statement sees only the current row's value.
    ''' </summary>
    Private Sub AsignarParametro(ByVal comando As SqlCommand, ByVal nombre As String, ByVal valor As Object)
        If comando.Parameters.Contains(nombre) Then
            comando.Parameters.RemoveAt(nombre)
        End If
        comando.Parameters.AddWithValue(nombre, valor)
    End Sub
End Class
