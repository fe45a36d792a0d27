' Reads and writes banknote denominations (BILLETES), shipments (ENVIOS with their ENVIOSDETALLE
' lines) and the banknote breakdown of a closing, all for a given company. Connections come from
' the ABD helper in two ways: some methods take a fresh connection from Abrir() and hand it back
' to Cerrar, while others open the shared sqlc and run the shared cmd built in New. Each write
' starts a named transaction, runs its statements, and then records an audit row through the
' Auditoria object on the same command, so the audit joins the transaction. It then commits, and
' any exception rolls back and yields False or 0. Connection, adapter, reader, transaction and
' result tables are fields rewritten by every call, so calls on one instance must not overlap.
Imports Funcion
Imports SentAuditoria
Imports System.Data.SqlClient
Imports BD

Public Class SentDesglose
    ''' <summary>
    ''' Holds the text of the latest statement; every method overwrites it before use.
    ''' </summary>
    Dim sql As String
    ''' <summary>
    ''' Supplies Maximo for the next banknote code and Descripcion_Tabla for the text written to the
    ''' audit.
    ''' </summary>
    Dim sentFuncion As New Funcion.Funcion
    ''' <summary>
    ''' Each write passes its own command to this object, so the audit insert runs on the same
    ''' connection and inside the same transaction as the data change.
    ''' </summary>
    Dim auditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' Created in New and reused by every method that works on sqlc. Each of them sets its
    ''' connection and text again before running it.
    ''' </summary>
    Dim cmd As SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As SqlConnection
    ''' <summary>
    ''' Transaction of the write in progress. Every Rollback call passes the same name that was
    ''' given to BeginTransaction.
    ''' </summary>
    Dim myTrans As SqlTransaction
    ''' <summary>
    ''' Created in New and filled only by DsRecorrerDescripcionEnv, which clears its rows on each
    ''' call and returns this same object.
    ''' </summary>
    Dim dtDescripcion As DataTable
    Dim dtCodigo As New DataTable
    Dim strFecha As String
    ''' <summary>
    ''' Culture used when the write methods parse the current time back into b.
    ''' </summary>
    Dim formato As New System.Globalization.CultureInfo("es-PY", True)
    Dim fecha As DateTime
    Dim b As DateTime
    ''' <summary>
    ''' Connection helper. Abrir() gives a connection the methods use as already open, Abrir(sqlc)
    ''' opens the shared one, and Cerrar closes either.
    ''' </summary>
    Dim ser As New ABD
    Dim sqlc As New SqlConnection

    ''' <summary>
    ''' Lists every banknote code of one company in a new DataSet. On an error the message is shown
    ''' and the DataSet comes back without tables, and the connection is closed in either case.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal cod_empresa As Long) As DataSet

        cnn = New SqlConnection
        cnn = ser.Abrir()
        da = New SqlDataAdapter
        ' The adapter built on the line above is replaced here. Only this one, bound to the query
        ' and the open connection, runs.
        da = New SqlDataAdapter("SELECT codbillete FROM BILLETES WHERE CODEMPRESA = " & cod_empresa & "", cnn)
        ds = New DataSet
        Try
            da.Fill(ds)
        Catch ex As Exception
            MsgBox(ex.ToString())
        Finally
            ser.Cerrar(cnn)
        End Try

        Return ds
    End Function


    Public Function DsRecorrerCodigoenvio(ByVal codigo As Long) As DataTable
        ' The returned table is the shared dtCodigo field, which DsRecorrerDesglose also fills.
        ' The next call to either method clears its rows, and columns from earlier fills remain
        ' because only rows are cleared. On an error the message is shown and the table comes back empty.
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT CODENVIO FROM ENVIOS WHERE CODEMPRESA = " & codigo & ""

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception
            MsgBox(ex.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtCodigo
    End Function


    ''' <summary>
    ''' Returns one banknote of one company together with its currency. The LEFT OUTER JOIN keeps a
    ''' banknote that has no currency, and in that case DESMONEDA and NUMMONEDA come back null while
    ''' MONEDA comes back 0 through ISNULL.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long, ByVal codigo_empresa As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir()
        da = New SqlDataAdapter
        sql = ""
        ' RTRIM strips trailing blanks so the caller gets the texts without padding. Both codes
        ' are numbers, so they are joined into the text directly.
        sql = "SELECT RTRIM(M.DESMONEDA) AS DESMONEDA, RTRIM(B.NUMBILLETE) AS NUMBILLETE, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(B.DESBILLETE) AS DESBILLETE, " _
        & "RTRIM(B.IMPORTE) AS IMPORTE, ISNULL(B.CODMONEDA, 0) AS MONEDA " _
        & "FROM BILLETES B LEFT OUTER JOIN MONEDA M ON B.CODMONEDA = M.CODMONEDA " _
        & "WHERE B.CODBILLETE = " & codigo_de_busqueda & "  AND B.CODEMPRESA = " & codigo_empresa & ""

        da = New SqlDataAdapter(sql, cnn)

        ds = New DataSet
        ' A failed query reaches the caller, after the connection is closed.
        Try
            da.Fill(ds)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function


    ''' <summary>
    ''' Returns one row per sale line of a shipment. Because every join is INNER, a shipment with no
    ''' ENVIOSDETALLE rows, or whose driver, packer, sale or voucher type is missing, yields no rows
    ''' at all. A failed query reaches the caller after the connection is closed.
    ''' </summary>
    Public Function DsRecorrerDescripcionenvios(ByVal codigo_de_busqueda As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir()
        da = New SqlDataAdapter
        sql = ""
        ' Style 103 formats the shipment date as day/month/year, for example 05/03/2024. TOTAL is
        ' exempt plus taxed plus tax minus discount, for example 100000+50000+5000-10000 = 145000.
        sql = "SELECT E.CODENVIO AS CODIGO, NUMENVIO AS NUMERO,ED.RENDICION AS RENDIDO, RTRIM( CONVERT(VARCHAR(10),E.FECHAENVIO,103)) AS FECHAENVIO," & vbCrLf &
        "TC.NUMTIPOCOMPRO,V.NUMVENTA AS FACTURA,V.CODVENTA, " _
        & "C.DESCHOFER AS CHOFER,C.NUMCHOFER AS NUMCHOFER, C.CODCHOFER AS CODCHOFER," & vbCrLf _
        & "EM.CODEMPAQUETADOR AS CODEMPAQUETADOR,EM.NUMEMPAQUETADOR AS NUMEMPAQUETADOR, EM.DESEMPAQUETADOR AS EMPAQUETADOR, E.VUELTO, ((TOTALEXENTA+TOTALGRAVADA+TOTALIVA)-TOTALDESCUENTO) AS TOTAL" & vbCrLf _
        & "FROM ENVIOS E" & vbCrLf _
        & "INNER JOIN CHOFERES C ON E.CODCHOFER=C.CODCHOFER" & vbCrLf _
        & "INNER JOIN ENVIOSDETALLE ED ON E.CODENVIO=ED.CODENVIO " & vbCrLf _
        & "INNER JOIN EMPAQUETADOR EM ON EM.CODEMPAQUETADOR=E.CODEMPAQUETADOR" & vbCrLf _
        & "INNER JOIN VENTAS V ON ED.CODVENTA=V.CODVENTA" & vbCrLf _
        & "INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE=TC.CODCOMPROBANTE  WHERE E.CODENVIO=" & codigo_de_busqueda & " "

        da = New SqlDataAdapter(sql, cnn)

        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function


    ''' <summary>
    ''' Same shipment lines as DsRecorrerDescripcionenvios, plus the client as "surname name", the
    ''' payment mode and the rendering date. RENDIDO comes back 0 when it is null, and
    ''' FECHARENDICION comes back as an empty string when no date is set.
    ''' </summary>
    Public Function DsRecorrerDescripcionEnv(ByVal codigo_de_busqueda As Long) As DataTable
        ser.Abrir(sqlc)
        ' Rows are cleared but columns stay, so the shared table keeps its schema across calls. A
        ' failed fill shows the message and returns the table empty.
        dtDescripcion.Rows.Clear()
        sql = ""
        sql = "SELECT E.CODENVIO AS CODIGO, NUMENVIO AS NUMERO, ISNULL(ED.RENDICION,0) AS RENDIDO,RTRIM( CONVERT(VARCHAR(10),E.FECHAENVIO,103)) AS FECHAENVIO,(rtrim(cL.apellido) + ' ' + rtrim(cL.nombre) ) AS CLIENTE," & vbCrLf &
        "TC.NUMTIPOCOMPRO,V.NUMVENTA AS FACTURA,V.CODVENTA, " _
        & "C.DESCHOFER AS CHOFER,C.NUMCHOFER AS NUMCHOFER, C.CODCHOFER AS CODCHOFER,V.MODALIDADPAGO AS MODALIDAD,ISNULL(RTRIM( CONVERT(VARCHAR(10),Ed.FECHARENDICION,103)),'') AS FECHARENDICION," & vbCrLf _
       & "EM.CODEMPAQUETADOR AS CODEMPAQUETADOR,EM.NUMEMPAQUETADOR AS NUMEMPAQUETADOR, EM.DESEMPAQUETADOR AS EMPAQUETADOR, E.VUELTO, ((TOTALEXENTA+TOTALGRAVADA+TOTALIVA)-TOTALDESCUENTO) AS TOTAL" & vbCrLf _
        & "FROM ENVIOS E" & vbCrLf _
        & "INNER JOIN CHOFERES C ON E.CODCHOFER=C.CODCHOFER" & vbCrLf _
        & "INNER JOIN ENVIOSDETALLE ED ON E.CODENVIO=ED.CODENVIO " & vbCrLf _
        & "INNER JOIN EMPAQUETADOR EM ON EM.CODEMPAQUETADOR=E.CODEMPAQUETADOR" & vbCrLf _
        & "INNER JOIN VENTAS V ON ED.CODVENTA=V.CODVENTA" & vbCrLf _
        & "INNER JOIN CLIENTES CL ON CL.CODCLIENTE=V.CODCLIENTE " & vbCrLf _
        & "INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE=TC.CODCOMPROBANTE  WHERE E.CODENVIO=" & codigo_de_busqueda & " "


        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)

            da.Fill(dtDescripcion)
        Catch ex As Exception
            MsgBox(ex.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function


    ''' <summary>
    ''' Deletes one banknote by its code and audits the change with flags 0,0,1, against 1,0,0 in
    ''' Insertar and 0,1,0 in Modificar. It returns True only after the commit.
    ''' </summary>
    Public Function Eliminar(ByVal valor_de_la_clave_primaria As Long, _
                             ByVal numbillete As String, _
                             ByVal desbillete As String, _
                             ByVal codusuario As Long, ByVal codempresa As Long) As Boolean
        cnn = New SqlConnection
        cnn = ser.Abrir()
        Dim myCommand As SqlCommand = cnn.CreateCommand()
        b = DateTime.Parse(Now, formato)
        strFecha = b
        ' The delete and the audit both run in this transaction, so either both persist or neither
        ' does.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "TipoBilleteEliminar")
        myCommand.Connection = cnn
        myCommand.Transaction = myTrans

        Try
            sql = ""
            sql = "DELETE FROM BILLETES WHERE CODBILLETE = " & valor_de_la_clave_primaria & ""
            myCommand.CommandText = sql
            myCommand.ExecuteNonQuery()
            'SentAuditoria
            auditoria.InsertarTabla("Denominación de Billetes", numbillete, desbillete, 0, 0, 1, codusuario, codempresa, myCommand)

            myTrans.Commit()
            Return True
        Catch e As Exception
            ' A rollback that fails with a SqlException still ends in False. Any other exception
            ' type raised by Rollback leaves the method, after Finally closes the connection.
            Try
                myTrans.Rollback("TipoBilleteEliminar")
            Catch ex2 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ' Runs after each Return above, so the connection is closed on success and on failure
            ' alike.
            ser.Cerrar(cnn)
        End Try
    End Function


    ''' <summary>
    ''' Updates the banknote that matches both number and company. When no row matches, the update
    ''' affects nothing, yet the audit is still written and True is returned. A string argument that
    ''' is Nothing is sent as an empty string.
    ''' </summary>
    Public Function Modificar(ByVal numbillete As String, _
                              ByVal desbillete As String, _
                              ByVal monto As String, _
                              ByVal moneda As String, _
                              ByVal usugra As Integer,
                              ByVal codempresa As Integer) As Boolean
        cnn = New SqlConnection
        cnn = ser.Abrir()

        Dim myCommand As SqlCommand = cnn.CreateCommand()
        b = DateTime.Parse(Now, formato)
        strFecha = b
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "TipoBilleteModificar")
        myCommand.Connection = cnn
        myCommand.Transaction = myTrans

        Try
            sql = ""
            sql = "UPDATE BILLETES SET " & _
            "DESBILLETE = @DESBILLETE, " & _
            "CODUSUARIO= " & usugra & ", " & _
            "CODEMPRESA=" & codempresa & ", " & _
            "CODMONEDA = @CODMONEDA, " & _
            "IMPORTE = @IMPORTE, " & _
            "FECGRA = GETDATE ()" & _
            " WHERE NUMBILLETE = @NUMBILLETE AND CODEMPRESA = " & codempresa & ""

            myCommand.CommandText = sql
            myCommand.Parameters.AddWithValue("@DESBILLETE", If(desbillete, ""))
            myCommand.Parameters.AddWithValue("@NUMBILLETE", If(numbillete, ""))
            myCommand.Parameters.AddWithValue("@CODMONEDA", If(moneda, ""))
            myCommand.Parameters.AddWithValue("@IMPORTE", If(monto, ""))
            myCommand.ExecuteNonQuery()
            ' The collection is emptied so InsertarTabla starts from a command that carries no
            ' parameters from this update.
            myCommand.Parameters.Clear()

            'SentAuditoria
            auditoria.InsertarTabla("Denominación de Billetes", numbillete, desbillete, 0, 1, 0, usugra, codempresa, myCommand)

            myTrans.Commit()
            Return True
        Catch e As Exception

            Try
                myTrans.Rollback("TipoBilleteModificar")
            Catch ex2 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function


    ''' <summary>
    ''' Inserts a banknote under the code that follows the current maximum and returns that code, or
    ''' 0 on any failure after showing the message. A caller must treat 0 as failure.
    ''' </summary>
    Public Function Insertar(ByVal numbillete As String, _
                             ByVal desbillete As String, _
                             ByVal monto As String, _
                             ByVal moneda As String, _
                             ByVal usugra As Integer,
                             ByVal codempresa As Integer) As Integer
        cnn = New SqlConnection
        cnn = ser.Abrir
        Dim myCommand As SqlCommand = cnn.CreateCommand
        ' The maximum is read before the transaction starts. For example, when the highest code is
        ' 41 the new banknote gets 42.
        Dim codigo As Long = sentFuncion.Maximo("codbillete", "billetes") + 1


        b = DateTime.Parse(Now, formato)
        strFecha = b
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "TipoBilleteInsertar")
        myCommand.Connection = cnn
        myCommand.Transaction = myTrans

        Try
            sql = ""
            sql = "INSERT INTO BILLETES " & _
            "(CODBILLETE, NUMBILLETE, " & _
            "DESBILLETE, IMPORTE, CODMONEDA, CODUSUARIO, CODEMPRESA, " & _
            "FECGRA) " & _
            " VALUES " & _
            "(" & codigo & ", @NUMBILLETE, " & _
            "@DESBILLETE, @IMPORTE,  @CODMONEDA," & usugra & "," & codempresa & ", getdate ())"

            myCommand.CommandText = sql
            myCommand.Parameters.AddWithValue("@NUMBILLETE", If(numbillete, ""))
            myCommand.Parameters.AddWithValue("@DESBILLETE", If(desbillete, ""))
            myCommand.Parameters.AddWithValue("@IMPORTE", If(monto, ""))
            myCommand.Parameters.AddWithValue("@CODMONEDA", If(moneda, ""))
            myCommand.ExecuteNonQuery()
            myCommand.Parameters.Clear()

            'SentAuditoria

            auditoria.InsertarTabla("Denominación de Billetes", numbillete, desbillete, 1, 0, 0, usugra, codempresa, myCommand)

            myTrans.Commit()

            ' The Long code is narrowed to Integer to match the return type.
            Return CInt(codigo)
        Catch e As Exception

            Try
                MsgBox(e.ToString)
                myTrans.Rollback("TipoBilleteInsertar")
            Catch ex2 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return 0
                End If
            End Try
            Return 0
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Creates a shipment in two batches on one transaction. The first batch writes the header and
    ''' the second writes one detail line per row of detalles, after which the audit is recorded and
    ''' the new shipment code is returned, or 0 on failure.
    ''' </summary>
    Public Function Insertarenv(ByVal fechaenvio As Date,
                             ByVal numenvio As String,
                             ByVal codchofer As Int64,
                             ByVal codempaquetador As Int64,
                             ByVal codUsuario As Long,
                             ByVal codEmpresa As Long,
                             ByVal codSucursal As Integer,
                             ByVal codComprobante As Integer,
                             ByVal detalles As DataTable,
                             ByVal codigo_ip As String) As Integer
        cnn = New SqlConnection
        cnn = ser.Abrir
        Dim myCommand As SqlCommand = cnn.CreateCommand
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "insertarEnvios")
        myCommand.Connection = cnn
        myCommand.Transaction = myTrans

        Try
            sql = ""
            ' A single batch takes MAX(CODENVIO)+1 (1 when ENVIOS is empty), inserts the header
            ' and sets DETPC.ULTIMO to the shipment number for this IP, company, branch and
            ' voucher type. It then selects the code and number back. Because @NUMENVIO is
            ' assigned to an INTEGER variable, a non-numeric number makes the batch fail and the
            ' method returns 0.
            sql = "DECLARE @NUMEROCOMPROBANTE INTEGER, @CODIGO AS NUMERIC(18) " &
                      "SET @CODIGO = (SELECT ISNULL(MAX(CODENVIO), 0) + 1 FROM ENVIOS) " &
                       "SET @NUMEROCOMPROBANTE = @NUMENVIO " &
                      "INSERT INTO ENVIOS (CODENVIO,CODCHOFER,CODUSUARIO,CODEMPRESA,CODEMPAQUETADOR, FECHAENVIO,CODCOMPROBANTE,NUMENVIO,  FECGRA)" & vbCrLf &
                      "VALUES (@CODIGO," & codchofer & ", " & codUsuario & ", " & vbCrLf &
                       "" & codEmpresa & ", " & codempaquetador & ", '" & fechaenvio & "', " & vbCrLf &
                        "" & codComprobante & ", @NUMENVIO, GETDATE()) " & vbCrLf &
                       "UPDATE DETPC SET ULTIMO =  @NUMEROCOMPROBANTE " & vbCrLf &
                      "WHERE IP = @IP AND CODEMPRESA = " & codEmpresa & " " & vbCrLf &
                        "AND CODSUCURSAL = " & codSucursal & " AND CODCOMPROBANTE = " & codComprobante & " " & vbCrLf &
                       "SELECT @CODIGO AS CODIGO, @NUMEROCOMPROBANTE AS NUMERO "

            myCommand.CommandText = sql
            myCommand.Parameters.Clear()
            myCommand.Parameters.AddWithValue("@NUMENVIO", If(numenvio, ""))
            myCommand.Parameters.AddWithValue("@IP", If(codigo_ip, ""))
            dr = myCommand.ExecuteReader()
            Dim codigo As Long
            Dim numero As String
            If dr.HasRows Then
                dr.Read()
                ' The code the server chose is read back here, and it ties every detail line below
                ' to this header.
                codigo = CType(dr("CODIGO"), Long)
                numero = CStr(dr("NUMERO"))
                dr.Close()
            End If
            Dim iy As Integer
            Dim codVenta As Integer
            Dim vuelto As String
            sql = "DECLARE @CODPRODUCTO INTEGER, @CODSUCURSAL INTEGER " & vbCrLf
            ' Each row adds its own statements and uses numbered parameters, so row 0 uses
            ' @CODPRODUCTO0 and @VUELTO0 and row 1 uses @CODPRODUCTO1 and @VUELTO1. All rows then
            ' run in one ExecuteNonQuery. With no rows only the DECLARE runs, and no detail is
            ' inserted.
            For iy = 0 To detalles.Rows.Count - 1
                codVenta = detalles.Rows(iy).Item("codventa")
                vuelto = detalles.Rows(iy).Item("vuelto")
                ' Turns the change amount from local format into one with a dot as the decimal
                ' mark. For example, "1.234,50" becomes "1234,50" and then "1234.50".
                vuelto = vuelto.Replace(".", "") 'REMUEVE EL SEPARADOR DE MILES
                vuelto = vuelto.Replace(",", ".") 'RE-EMPLAZA EL SEPARADOR DECIMAL
                sql = sql + "SET @CODPRODUCTO = @CODPRODUCTO" & iy & " " & vbCrLf &
                            "SET @CODSUCURSAL = " & codSucursal & " " & vbCrLf &
                                                     "INSERT INTO ENVIOSDETALLE (CODENVIO, CODVENTA, VUELTO)  " &
                                                     "VALUES (" & codigo & ", " & codVenta & ", @VUELTO" & iy & ")" & vbCrLf
                myCommand.Parameters.AddWithValue("@CODPRODUCTO" & iy, detalles.Rows(iy).Item("CODPRODUCTO"))
                myCommand.Parameters.AddWithValue("@VUELTO" & iy, If(vuelto, ""))
            Next

            myCommand.CommandText = sql
            myCommand.ExecuteNonQuery()
            myCommand.Parameters.Clear()
            'SentAuditoria
            auditoria.InsertarMovimiento("Envios",
                                         sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa),
                                             sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codComprobante, codEmpresa) & "  ",
                                             numero,
                                             "",
                                             "",
                                             "",
                                             fechaenvio,
                                             Now.ToShortDateString,
                                             "",
                                             0,
                                             detalles.Rows.Count,
                                             1,
                                             0,
                                             0,
                                             codUsuario,
                                             codEmpresa,
                                             myCommand)

            myTrans.Commit()

            Return CInt(codigo)
        Catch e As Exception

            Try
                MsgBox(e.ToString)
                myTrans.Rollback("insertarEnvios")
            Catch ex2 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return 0
                End If
            End Try
            Return 0
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Variant of Insertarenv on the shared sqlc and cmd. Here the change amount is stored once on
    ''' the header, each detail line holds only the sale code, and the code is returned as a Long,
    ''' or 0 on failure.
    ''' </summary>
    Public Function InsertarEnvio(ByVal fechaenvio As Date,
                         ByVal numenvio As String,
                         ByVal codchofer As Int64,
                         ByVal codempaquetador As Int64,
                         ByVal codUsuario As Long,
                         ByVal codEmpresa As Long,
                         ByVal codSucursal As Integer,
                         ByVal codComprobante As Integer,
                         ByVal detalles As DataTable,
                         ByVal vuelto As String,
                                  ByVal codigo_ip As String) As Long

        ser.Abrir(sqlc)

        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "insertarEnvios")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""

            ' The header number is inserted from @NUMEROCOMPROBANTE, which is the integer form of
            ' @NUMENVIO, and the same value goes into DETPC.ULTIMO.
            sql = "DECLARE @NUMEROCOMPROBANTE INTEGER, @CODIGO AS NUMERIC(18) " &
                     "SET @CODIGO = (SELECT ISNULL(MAX(CODENVIO), 0) + 1 FROM ENVIOS) " &
                      "SET @NUMEROCOMPROBANTE = @NUMENVIO " &
                     "INSERT INTO ENVIOS (CODENVIO,CODCHOFER,CODUSUARIO,CODEMPRESA,CODEMPAQUETADOR, FECHAENVIO,CODCOMPROBANTE,NUMENVIO, FECGRA, VUELTO)" & vbCrLf &
                     "VALUES (@CODIGO," & codchofer & ", " & codUsuario & ", " & vbCrLf &
                      "" & codEmpresa & ", " & codempaquetador & ", '" & fechaenvio & "', " & vbCrLf &
                       "" & codComprobante & ", @NUMEROCOMPROBANTE, GETDATE(), @VUELTO) " & vbCrLf &
                      "UPDATE DETPC SET ULTIMO =  @NUMEROCOMPROBANTE " & vbCrLf &
                     "WHERE IP = @IP AND CODEMPRESA = " & codEmpresa & " " & vbCrLf &
                       "AND CODSUCURSAL = " & codSucursal & " AND CODCOMPROBANTE = " & codComprobante & " " & vbCrLf &
                      "SELECT @CODIGO AS CODIGO, @NUMEROCOMPROBANTE AS NUMERO "

            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IP", If(codigo_ip, ""))
            cmd.Parameters.AddWithValue("@NUMENVIO", If(numenvio, ""))
            cmd.Parameters.AddWithValue("@VUELTO", If(vuelto, ""))
            dr = cmd.ExecuteReader
            Dim codigo As Long
            Dim numero As String
            If dr.HasRows Then
                dr.Read()
                codigo = CType(dr("CODIGO"), Long)
                numero = CStr(dr("NUMERO"))

                dr.Close()
            End If
            ' The header parameters are removed so the detail batch and the audit run on a command
            ' without them.
            cmd.Parameters.Clear()


            sql = ""

            ' With no rows in detalles the command text stays empty, which ExecuteNonQuery
            ' rejects. The whole shipment is then rolled back and 0 is returned.
            For iy As Integer = 0 To detalles.Rows.Count - 1
                Dim codVenta As Integer
                codVenta = detalles.Rows(iy).Item("codventa")
                sql = sql + "INSERT INTO ENVIOSDETALLE (CODENVIO, CODVENTA)  VALUES (" & codigo & ", " & codVenta & ")" & vbCrLf
            Next


            cmd.CommandText = sql
            cmd.ExecuteNonQuery()


            auditoria.InsertarMovimiento("Envios",
                                        sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa),
                                            sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codComprobante, codEmpresa) & "  ",
                                            numero,
                                            "",
                                            "",
                                            "",
                                            fechaenvio,
                                            Now.ToShortDateString,
                                            "",
                                            0,
                                            detalles.Rows.Count,
                                            1,
                                            0,
                                            0,
                                            codUsuario,
                                            codEmpresa,
                                            cmd)

            myTrans.Commit()
            Return codigo
        Catch e As Exception
            MsgBox(e.ToString)
            Try
                myTrans.Rollback("insertarEnvios")
            Catch ex2 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return 0
                End If
            End Try
            Return 0
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Marks sale lines of a shipment as rendered. For each detalles row whose RENDIDO is True, it
    ''' sets RENDICION to 1 and FECHARENDICION to the given date, then audits with flags 0,1,0 and
    ''' returns the shipment code, or 0 on failure.
    ''' </summary>
    Public Function ModificarEnvio(ByVal codenvio As Integer,
                               ByVal numenvio As String,
                               ByVal fecha As String,
                               ByVal usugra As Integer,
                                 ByVal codempresa As Integer,
                                 ByVal detalles As DataTable) As Long

        ser.Abrir(sqlc)

        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "RendirEnvios")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            Dim i As Integer
            i = 1

            sql = ""
            ' The statements are appended one after another, and they all share the single @FECHA
            ' parameter. If no row is marked, the text stays empty, ExecuteNonQuery throws, and
            ' the method rolls back and returns 0.
            For iy As Integer = 0 To detalles.Rows.Count - 1
                Dim codVenta As Integer
                If detalles.Rows(iy).Item("RENDIDO") = True Then
                    codVenta = detalles.Rows(iy).Item("codventa")

                    sql = sql + "UPDATE ENVIOSDETALLE SET RENDICION = " & i & ",FECHARENDICION = @FECHA WHERE CODENVIO = " & codenvio & " AND CODVENTA=  " & codVenta & ""

                End If


            Next


            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@FECHA", If(fecha, ""))
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            'SentAuditoria
            auditoria.InsertarTabla("Rendicion de Envios", numenvio, numenvio, 0, 1, 0, usugra, codempresa, cmd)

            myTrans.Commit()

            Return codenvio
        Catch e As Exception

            Try
                myTrans.Rollback("RendirEnvios")
            Catch ex2 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return 0
                End If
            End Try
            Return 0
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a shipment with its detail lines and audits the removal with flags 0,0,1, returning
    ''' True after the commit and False on failure.
    ''' </summary>
    Public Function EliminarEnv(ByVal fechaenvio As Date,
                             ByVal codenvio As String,
                                ByVal numenvio As String,
                                 ByVal codchofer As Int64,
                                 ByVal codempaquetador As Int64,
                                 ByVal codUsuario As Long,
                                 ByVal codEmpresa As Long,
                                 ByVal codSucursal As Integer,
                                 ByVal codComprobante As Integer,
                                 ByVal detalles As DataTable,
                                 ByVal codigo_ip As String) As Boolean
        cnn = New SqlConnection
        cnn = ser.Abrir()
        Dim myCommand As SqlCommand = cnn.CreateCommand()
        b = DateTime.Parse(Now, formato)
        strFecha = b
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarEnvios")
        myCommand.Connection = cnn
        myCommand.Transaction = myTrans

        Try
            sql = ""
            ' Detail rows are deleted before the header, so no line is left pointing at a removed
            ' shipment. The @CODENVIO parameter added here stays on the command and is reused by
            ' the second delete.
            sql = "DELETE FROM ENVIOSDETALLE WHERE CODENVIO = @CODENVIO"
            myCommand.CommandText = sql
            myCommand.Parameters.AddWithValue("@CODENVIO", If(codenvio, ""))
            myCommand.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM ENVIOS WHERE CODENVIO = @CODENVIO"
            myCommand.CommandText = sql
            myCommand.ExecuteNonQuery()
            ' Cleared only after both deletes, because both rely on the same @CODENVIO.
            myCommand.Parameters.Clear()
            'SentAuditoria

            auditoria.InsertarMovimiento("Envios",
                                           sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa),
                                               sentFuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codComprobante, codEmpresa) & "  ",
                                               codenvio,
                                               "",
                                               "",
                                               "",
                                               fechaenvio,
                                               Now.ToShortDateString,
                                               "",
                                               0,
                                               detalles.Rows.Count,
                                               0,
                                               0,
                                               1,
                                               codUsuario,
                                               codEmpresa,
                                               myCommand)
            myTrans.Commit()
            Return True
        Catch e As Exception
            Try
                myTrans.Rollback("EliminarEnvios")
            Catch ex2 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Builds the shared command, connection and description table that the sqlc-based methods use,
    ''' so those methods depend on this constructor having run. It replaces the ser and sqlc created
    ''' by the field initializers.
    ''' </summary>
    Public Sub New()
        ser = New ABD
        cmd = New SqlCommand
        sqlc = New SqlConnection
        dtDescripcion = New DataTable
    End Sub

    Public Function DsRecorrerDesglose(ByVal NumCierre As String, ByVal CodMoneda As Long) As DataTable
        ' This is the same shared dtCodigo as DsRecorrerCodigoenvio, so a table returned earlier
        ' loses its rows here. An error is shown and leaves it empty.
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' Breakdown of one closing in one currency, with one row per banknote line. LINEACOBRO and
        ' LINEADETALLE are always 0. VALOR is the unit amount, and IMPORTE is the amount times the
        ' quantity, for example 50000 × 3 = 150000.
        sql = "SELECT 0 AS LINEACOBRO,0 AS LINEADETALLE, DB.CODDESGLOSE AS CODDESGLOSE, DD.CODBILLETE ,RTRIM(DESBILLETE)AS BILLETE, DD.CANTIDAD, " & vbCrLf & _
              " (DD.IMPORTE) AS VALOR, (DD.IMPORTE * DD.CANTIDAD) AS IMPORTE " & vbCrLf & _
              " FROM DESGLOSEBILLETE DB " & vbCrLf & _
              "INNER JOIN DESGLOSEBILLETEDET DD ON DB.CODDESGLOSE = DD.CODDESGLOSE " & vbCrLf & _
              "INNER JOIN BILLETES B ON DD.CODBILLETE = B.CODBILLETE " & vbCrLf & _
              "WHERE DB.NUMCIERRE = @NUMCIERRE AND DD.CODMONEDA = " & CodMoneda & " "

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@NUMCIERRE", If(NumCierre, ""))
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch e As Exception
            MsgBox(e.ToString())
        Finally
            ' Clearing in Finally means the shared cmd carries no @NUMCIERRE into the next method
            ' that uses it, even when the fill fails.
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try

        Return dtCodigo
    End Function

End Class
