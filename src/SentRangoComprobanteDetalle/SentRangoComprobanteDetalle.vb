' Manages the DETPC rows that link a company, branch and workstation IP to a comprobante code,
' holding its number range, last used number, printer, timbrado number, validity, active flag and
' discount limits. Every method opens the shared connection through ser, builds SQL text from its
' arguments, runs it on the one shared command and closes the connection in a Finally block.
' Writes run in a named ReadUncommitted transaction and return True on commit or False after
' rollback. Connection, command, reader, transaction and result table are instance fields, so one
' instance must not run two calls at once.
Imports System.Data.SqlClient
Public Class SentRangoComprobanteDetalle
    ''' <summary>
    ''' Used only to turn branch and comprobante codes into display text for the audit entries
    ''' written by Insertar, Eliminar and Modificar.
    ''' </summary>
    Dim funcion As New Funcion.Funcion
    Dim Auditoria As New SentAuditoria.Auditoria
    Dim ser As New BD.ABD
    ''' <summary>
    ''' A single connection object reused by every method; each call opens it through ser.Abrir and
    ''' closes it through ser.Cerrar, except Ultimo, which leaves it open with its reader.
    ''' </summary>
    Dim sqlc As SqlConnection
    ''' <summary>
    ''' Shared command whose Connection, CommandText, Transaction and Parameters are overwritten by
    ''' each method, which is why the parameterised methods clear Parameters before and after use.
    ''' </summary>
    Dim cmd As SqlCommand
    Dim myTrans As SqlTransaction
    Dim sql As String
    Dim dtCodigo As New DataTable("CODIGO")
    Dim dtDescripcion As New DataTable("DESCRIPCION")
    ''' <summary>
    ''' Holds the reader of the most recent query; Ultimo hands it to the caller still open.
    ''' </summary>
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim ds As DataSet
    ''' <summary>
    ''' Returned by CargarDetPc itself, so a table held by a caller has its rows replaced on the
    ''' next CargarDetPc call on the same instance.
    ''' </summary>
    Dim dt As New DataTable("Resultado")

    ''' <summary>
    ''' Command and connection are created once here and reused for the whole life of the instance.
    ''' </summary>
    Public Sub New()
        cmd = New SqlCommand
        sqlc = New SqlConnection
    End Sub

    'Registrar DetPc
    Public Function Insertar(ByVal Codigo_Empresa As Long, ByVal Codigo_Sucursal As Long, ByVal Codigo_Ip As String, _
                            ByVal Codigo_Comprobante As Long, ByVal Rango1 As Long, ByVal Rango2 As Long, ByVal ULTIMO As Long, _
                            ByVal Impresora As String, ByVal Codigo_Usuario As Long, ByVal timbrado As String, ByVal validez As String) As Boolean
        ' BeginTransaction needs an open connection, so the connection is opened before the
        ' transaction starts.
        ser.Abrir(sqlc)
        ' The transaction name is repeated in the Rollback call so the rollback targets this
        ' transaction.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadUncommitted, "InsertarDetPc")

        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' Text arguments are embedded as SQL literals with single quotes doubled, so an IP of
            ' PC'1 becomes 'PC''1'. VALIDEZ is always inserted as NULL here and filled only by the
            ' optional UPDATE below.
            sql = "INSERT INTO DETPC(CODEMPRESA,CODSUCURSAL, IP,CODCOMPROBANTE, RANGO1, RANGO2, ULTIMO, IMPRESORA,NROTIMBRADO,VALIDEZ) VALUES ( " & _
                  Codigo_Empresa & ", " & _
                  Codigo_Sucursal & ", '" & _
                  Replace(Codigo_Ip, "'", "''") & "', " & _
                  Codigo_Comprobante & " ," & _
                  Rango1 & ", " & _
                  Rango2 & "," & _
                  ULTIMO & ",'" & _
                  Replace(Impresora, "'", "''") & "','" & _
                  Replace(timbrado, "'", "''") & "', NULL)"

            ' With an empty validez only the INSERT runs and VALIDEZ stays NULL; otherwise an
            ' UPDATE keyed on the same company, branch, IP, comprobante and both range ends is
            ' appended to the batch, so both statements run in one ExecuteNonQuery inside the
            ' transaction.
            If validez <> "" Then
                sql = sql & vbCrLf & _
                " UPDATE DETPC SET VALIDEZ = '" & Replace(validez, "'", "''") & "'" & _
                " WHERE CODEMPRESA = " & Codigo_Empresa & _
                "  and CODSUCURSAL = " & Codigo_Sucursal & _
                " and IP = '" & Replace(Codigo_Ip, "'", "''") & "'" & _
                " and CODCOMPROBANTE = " & Codigo_Comprobante & _
                " and  RANGO1 =  " & Rango1 & _
                " and RANGO2 = " & Rango2 & ""
            End If

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' The audit call comes before Commit, so an exception from it or from either
            ' Descripcion_Tabla lookup sends control to the Catch and rolls back the insert. The
            ' flags 1, 0, 0 mark this entry as an insert, and cmd still carries the open
            ' transaction.
            Auditoria.InsertarTabla("Rango Comprobante", "Sucursal: " & funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CStr(Codigo_Sucursal), Codigo_Empresa), "Ip:" & Codigo_Ip & "Comprobante: " & funcion.Descripcion_Tabla("NUMTIPOCOMPRO", "TIPOCOMPROBANTE", "CODCOMPROBANTE", CStr(Codigo_Comprobante), Codigo_Empresa) & " Rango1: " & Rango1 & " Rango2: " & Rango2 & " Ultimo: " & ULTIMO, 1, 0, 0, Codigo_Usuario, Codigo_Empresa, cmd)

            myTrans.Commit()
            Return True
        Catch ex As Exception
            ' If Rollback itself raises a SqlException the method still returns False, whether or
            ' not the transaction keeps its connection. Any other exception from Rollback
            ' propagates to the caller after the Finally closes the connection.
            Try
                myTrans.Rollback("InsertarDetPc")
            Catch ex2 As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    'Verificamos si ya existe la pc
    Public Function ExisteDetPc(ByVal Codigo_Ip As String, ByVal Codigo_Sucursal As Long, ByVal Codigo_Empresa As Long, ByVal Codigo_Comprobante As Long) As Boolean

        ser.Abrir(sqlc)
        sql = ""
        ' The CASE turns the row count into the text 'True' or 'False' in column Existe. A count
        ' of 0 gives 'False', and 2 matching rows give 'True'. Range values are not part of the
        ' match, so any row for this IP, branch, company and comprobante counts.
        sql = "select case when (SELECT count(*) as cantidad FROM DETPC where codempresa = " & _
            Codigo_Empresa & " and ip = '" & Replace(Codigo_Ip, "'", "''") & "' and codsucursal = " & _
            Codigo_Sucursal & " and codcomprobante = " & Codigo_Comprobante & ") <= 0  then 'False' when (SELECT count(*) as cantidad FROM DETPC where codempresa = " & _
            Codigo_Empresa & " and ip = '" & Replace(Codigo_Ip, "'", "''") & "' and codsucursal = " & _
            Codigo_Sucursal & " and codcomprobante = " & Codigo_Comprobante & ") > 0  then 'True' end as Existe "

        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                ' If Read finds no row or the comparison throws, the empty Catch swallows the
                ' error and the function ends without a Return, yielding False.
                If dr("Existe") = "True" Then
                    Return True
                Else
                    Return False
                End If
            Catch
            Finally
                ' The reader is closed before the connection, and the outer Finally calls Cerrar
                ' again on the same connection.
                dr.Close()
                ser.Cerrar(sqlc)
            End Try
        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function


    'Eliminar Rango Comprobante
    Public Function Eliminar(ByVal Codigo_Usuario As Long, ByVal Codigo_Empresa As Long, ByVal Codigo_Sucursal As Long, ByVal Codigo_Ip As String, ByVal Codigo_Comprobante As Long, ByVal Rango1 As String, ByVal Rango2 As String, ByVal Ultimo As String) As Boolean

        ser.Abrir(sqlc)

        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadUncommitted, "EliminarDetPc")

        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' Deletes every row for this IP, company, branch and comprobante regardless of range.
            ' Rango1, Rango2 and Ultimo arrive as strings and are used only in the audit text.
            sql = "DELETE FROM DETPC WHERE IP = '" & Replace(Codigo_Ip, "'", "''") & "' AND " & _
                  "CODEMPRESA = " & Codigo_Empresa & " AND " & _
                  "CODSUCURSAL = " & Codigo_Sucursal & " AND " & _
                  "CODCOMPROBANTE = " & Codigo_Comprobante & ""

            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' The flags 0, 0, 1 mark this audit entry as a deletion; it is written before Commit,
            ' so a failure here undoes the delete.
            Auditoria.InsertarTabla("Rango Comprobante", "Sucursal: " & funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CStr(Codigo_Sucursal), Codigo_Empresa), _
                                    "Ip:" & Codigo_Ip & " Comprobante: " & funcion.Descripcion_Tabla("NUMTIPOCOMPRO", "TIPOCOMPROBANTE", "CODCOMPROBANTE", CStr(Codigo_Comprobante), _
                                        Codigo_Empresa) & " Rango1: " & Rango1 & " Rango2: " & Rango2 & " Ultimo: " & Ultimo, _
                                        0, 0, 1, Codigo_Usuario, Codigo_Empresa, cmd)

            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarDetPc")
            Catch ex2 As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    Public Function Modificar(ByVal Codigo_Empresa As Long, ByVal Codigo_Sucursal As Long, ByVal Codigo_Ip As String, _
                            ByVal Codigo_Comprobante As Long, ByVal Rango1 As Long, ByVal Rango2 As Long, ByVal ultimo As Long, ByVal Impresora As String, ByVal Codigo_Usuario As Long, ByVal TIMBRADO As String, ByVal VALIDEZ As String) As Boolean
        ser.Abrir(sqlc)

        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadUncommitted, "ModificarPc")

        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' Unlike Insertar, VALIDEZ is always written from the argument, even when it is empty.
            ' The row is located by IP, company, branch and comprobante, so all four key values
            ' must match the stored row.
            sql = "UPDATE DETPC SET RANGO1 = " & Rango1 & ", RANGO2 = " & Rango2 & ",ULTIMO = " & ultimo & ", IMPRESORA = '" & Replace(Impresora, "'", "''") & "', NROTIMBRADO = '" & Replace(TIMBRADO, "'", "''") & "', VALIDEZ = '" & Replace(VALIDEZ, "'", "''") & "' WHERE IP = '" & Replace(Codigo_Ip, "'", "''") & "' AND " & _
                  "CODEMPRESA = " & Codigo_Empresa & " AND " & _
                  "CODSUCURSAL = " & Codigo_Sucursal & " AND " & _
                  "CODCOMPROBANTE = " & Codigo_Comprobante & ""

            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' The flags 0, 1, 0 mark this audit entry as a modification, logged inside the
            ' transaction before Commit.
            Auditoria.InsertarTabla("Rango Comprobante", "Sucursal: " & funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CStr(Codigo_Sucursal), Codigo_Empresa), _
                                    "Ip:" & Codigo_Ip & "Comprobante: " & funcion.Descripcion_Tabla("NUMTIPOCOMPRO", "TIPOCOMPROBANTE", "CODCOMPROBANTE", CStr(Codigo_Comprobante), _
                                        Codigo_Empresa) & " Rango1: " & Rango1 & " Rango2: " & Rango2 & " Ultimo: " & ultimo, _
                                        0, 1, 0, Codigo_Usuario, Codigo_Empresa, cmd)

            myTrans.Commit()
            Return True
        Catch ex As Exception
            ' Only this write method shows the exception text to the user before rolling back.
            MsgBox(ex.ToString)

            Try
                myTrans.Rollback("ModificarPc")
            Catch ex2 As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Clearing rows rather than replacing the table keeps the columns built by the first Fill, and
    ''' Fill then appends the fresh rows into that same schema.
    ''' </summary>
    Public Function CargarDetPc(ByVal Codigo_empresa As Long, ByVal Codigo_Ip As String, ByVal Codigo_Sucursal As Long) As System.Data.DataTable
        'cargamos los comprobantes ya asignados para el comprobante.

        dt.Rows.Clear()

        ser.Abrir(sqlc)
        sql = ""

        ' The inner join keeps only rows whose comprobante exists in TIPOCOMPROBANTE. VALIDEZ is
        ' formatted with style 103, giving day/month/year text, and a NULL VALIDEZ or NROTIMBRADO
        ' comes back as an empty string.
        sql = "SELECT ISNULL(D.CODCOMPROBANTE,0) AS CODCOMPROBANTE, " & _
         "RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE, " & _
         "RTRIM(D.IMPRESORA) AS IMPRESORA, " & _
         "D.RANGO1, D.RANGO2, D.ULTIMO, D.CODSUCURSAL, D.IP, isnull(NROTIMBRADO,'') as NROTIMBRADO, " & _
         "isnull((CONVERT(VARCHAR(10),VALIDEZ,103)),'')AS VALIDEZ " & _
         "FROM DETPC D INNER JOIN TIPOCOMPROBANTE T ON D.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
         "WHERE D.CODEMPRESA = " & Codigo_empresa & " AND D.CODSUCURSAL = " & Codigo_Sucursal & "  AND D.IP = '" & Replace(Codigo_Ip, "'", "''") & "'"

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)

        Catch ex As Exception
            ' On error the message is shown and the table is still returned, empty because its
            ' rows were cleared above.
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try

        ' The returned object is the instance field dt, not a copy.
        Return dt

    End Function

    ''' <summary>
    ''' Returns an open reader over ULTIMO and IMPRESORA for one comprobante. The connection stays
    ''' open and the reader unclosed, so the caller must read and close it before any other call on
    ''' this instance.
    ''' </summary>
    Public Function Ultimo(ByVal Codigo_comprobante As Long, ByVal Codigo_Ip As String, ByVal Codigo_empresa As Long, ByVal Codigo_Sucursal As Long) As SqlDataReader
        'mostramos el ultimo nro de comprobante del comprobante correspondiente.

        ser.Abrir(sqlc)
        sql = ""

        ' ISNULL makes a NULL ULTIMO read as 0 and a NULL printer as an empty string. No matching
        ' row gives a reader whose first Read returns False.
        sql = "SELECT ISNULL(D.ULTIMO,0) AS ULTIMO, ISNULL(RTRIM(D.IMPRESORA),'') AS IMPRESORA " & _
              "FROM DETPC D WHERE D.CODEMPRESA = " & Codigo_empresa & " AND D.CODSUCURSAL = " & Codigo_Sucursal & " AND D.IP = '" & Replace(Codigo_Ip, "'", "''") & "' AND D.CODCOMPROBANTE = " & Codigo_comprobante & ""

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader()
            Return dr
        Finally

        End Try
    End Function


    Public Function UltimoEnvio(ByVal Codempresa As Long) As String
        'buscamos el ultimo nro transacion de envio.
        Dim Ultimo As Long

        ser.Abrir(sqlc)
        sql = ""

        ' MAX over CODENVIO wrapped in ISNULL gives 0 when the company has no ENVIOS rows. With
        ' codes 3 and 7 the result is 7.
        sql = "SELECT  ISNULL(MAX(CODENVIO), 0) AS ULTIMO FROM ENVIOS WHERE CODEMPRESA = " & Codempresa & ""

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader()
            ' The aggregate query yields exactly one row, so the loop assigns once.
            Do While dr.Read()
                Ultimo = dr("ULTIMO")
            Loop

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dr IsNot Nothing Then dr.Close()
            ser.Cerrar(sqlc)
        End Try
        ' The Long is converted to String on return, so 7 becomes "7". After an error the value
        ' stays at its default and "0" is returned.
        Return Ultimo

    End Function

    ''' <summary>
    ''' Only ULTIMO is changed and no audit entry is written, unlike Modificar.
    ''' </summary>
    Public Function ModificarUltimo(ByVal Codigo_Empresa As Long, ByVal Codigo_Sucursal As Long, ByVal Codigo_Ip As String, _
                                    ByVal Codigo_Comprobante As Long, ByVal ultimo As Long) As Boolean
        'modificamos los ultimos numeros de comprobantes usados..
        'para cada pc y para cada comprobante correspondiente.

        ser.Abrir(sqlc)
        'Inicia Transacion
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadUncommitted, "ModificarUltimoPc")

        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' Matches by IP, company, branch and comprobante, so every range row for that pair
            ' gets the same ULTIMO.
            sql = "UPDATE DETPC SET ULTIMO = " & ultimo & " WHERE IP = '" & Replace(Codigo_Ip, "'", "''") & "' AND " & _
                  "CODEMPRESA = " & Codigo_Empresa & " AND " & _
                  "CODSUCURSAL = " & Codigo_Sucursal & " AND " & _
                  "CODCOMPROBANTE = " & Codigo_Comprobante & ""

            cmd.CommandText = sql
            cmd.Connection = sqlc
            cmd.ExecuteNonQuery()

            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarUltimoPc")
            Catch ex2 As SqlException
                If myTrans.Connection IsNot Nothing Then

                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Discount values arrive as strings and are sent as parameters, leaving their conversion to
    ''' the column types to the server. The user code is concatenated into USUDESCUENTO.
    ''' </summary>
    Public Function ModificarDescuento(ByVal Codigo_Empresa As Long, ByVal Codigo_Sucursal As Long, ByVal Codigo_Ip As String, _
                                    ByVal Codigo_Comprobante As Long, ByVal descuento As String, ByVal totaldescuento As String, ByVal Codigo_Usuario As Long) As Boolean

        ser.Abrir(sqlc)
        'Inicia Transacion
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadUncommitted, "ModificarDescuento")

        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            sql = "UPDATE DETPC SET DESCUENTO = @descuento, TOTALDESCUENTO = @totaldescuento, USUDESCUENTO =  " & Codigo_Usuario & " WHERE IP = '" & Replace(Codigo_Ip, "'", "''") & "' AND " & _
                  "CODEMPRESA = " & Codigo_Empresa & " AND " & _
                  "CODSUCURSAL = " & Codigo_Sucursal & " AND " & _
                  "CODCOMPROBANTE = " & Codigo_Comprobante & ""

            cmd.CommandText = sql
            cmd.Connection = sqlc
            ' Parameters are cleared before adding, so values left by an earlier call on the
            ' shared command cannot collide with these names. They are cleared again after
            ' execution, so later text-only statements carry no leftover parameters.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@descuento", descuento)
            cmd.Parameters.AddWithValue("@totaldescuento", totaldescuento)
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarDescuento")
            Catch ex2 As SqlException
                If myTrans.Connection IsNot Nothing Then

                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    'Verificamos si ya existe la pc activa
    Public Function ActivoDetPc(ByVal Codigo_Ip As String, ByVal Codigo_Sucursal As Long, ByVal Codigo_Empresa As Long, ByVal Codigo_Comprobante As Long) As Boolean

        ser.Abrir(sqlc)
        sql = ""
        ' Same CASE pattern as ExisteDetPc, restricted to rows with activo=1 and with the IP
        ' passed as the @ip parameter. Both subqueries reference the one parameter.
        sql = "select case when (SELECT count(*) as cantidad FROM DETPC where codempresa = " & _
            Codigo_Empresa & " and ip = @ip and codsucursal = " & _
            Codigo_Sucursal & " and codcomprobante = " & Codigo_Comprobante & " and activo=1) <= 0  then 'False' when (SELECT count(*) as cantidad FROM DETPC where codempresa = " & _
            Codigo_Empresa & " and ip = @ip and codsucursal = " & _
            Codigo_Sucursal & " and codcomprobante = " & Codigo_Comprobante & " and activo=1) > 0  then 'True' end as Existe "

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ip", Codigo_Ip)
            dr = cmd.ExecuteReader
            ' The query has already run at this point, so clearing the parameters does not affect
            ' the open reader.
            cmd.Parameters.Clear()
            Try
                dr.Read()
                ' No row or a read error ends in the empty Catch and returns False by default.
                If dr("Existe") = "True" Then
                    Return True
                Else
                    Return False
                End If
            Catch
            Finally
                dr.Close()
                ser.Cerrar(sqlc)
            End Try
        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Same check as ActivoDetPc but across all comprobantes. One active row for this IP, branch
    ''' and company is enough to return True.
    ''' </summary>
    Public Function ActivoDetPc_sincomprobante(ByVal Codigo_Ip As String, ByVal Codigo_Sucursal As Long, ByVal Codigo_Empresa As Long) As Boolean

        ser.Abrir(sqlc)
        sql = ""
        sql = "select case when (SELECT count(*) as cantidad FROM DETPC where codempresa = " & _
            Codigo_Empresa & " and ip = @ip and codsucursal = " & _
            Codigo_Sucursal & " and activo=1) <= 0  then 'False' when (SELECT count(*) as cantidad FROM DETPC where codempresa = " & _
            Codigo_Empresa & " and ip = @ip and codsucursal = " & _
            Codigo_Sucursal & " and activo=1) > 0  then 'True' end as Existe "

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ip", Codigo_Ip)
            dr = cmd.ExecuteReader
            cmd.Parameters.Clear()
            Try
                dr.Read()
                If dr("Existe") = "True" Then
                    Return True
                Else
                    Return False
                End If
            Catch
            Finally
                dr.Close()
                ser.Cerrar(sqlc)
            End Try
        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' activo selects the statement. Case 0 deactivates and also resets DESCUENTO and
    ''' TOTALDESCUENTO to 0 and USUDESCUENTO to NULL. Case 1 only sets ACTIVO.
    ''' </summary>
    Public Function ModificarActivoDetpc(ByVal Codigo_Empresa As Long, ByVal Codigo_Sucursal As Long, ByVal Codigo_Ip As String, _
                                    ByVal Codigo_Comprobante As Long, ByVal Codigo_Usuario As Long, ByVal activo As Long) As Boolean

        ser.Abrir(sqlc)
        'Inicia Transacion
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadUncommitted, "ModificarActivoDetpc")

        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            Select Case activo
                Case 0
                    sql = ""
                    ' A comprobante code of 0 or below drops that condition, so every DETPC row
                    ' for this IP, branch and company is updated at once. A code of 5 updates only
                    ' the rows for comprobante 5.
                    If Codigo_Comprobante > 0 Then
                        sql = "UPDATE DETPC SET ACTIVO = " & activo & ", DESCUENTO = 0, TOTALDESCUENTO = 0, USUDESCUENTO = NULL WHERE IP = '" & Replace(Codigo_Ip, "'", "''") & "' AND " & _
                          "CODEMPRESA = " & Codigo_Empresa & " AND " & _
                          "CODSUCURSAL = " & Codigo_Sucursal & " AND " & _
                          "CODCOMPROBANTE = " & Codigo_Comprobante & ""
                    Else
                        sql = "UPDATE DETPC SET ACTIVO = " & activo & ", DESCUENTO = 0, TOTALDESCUENTO = 0, USUDESCUENTO = NULL WHERE IP = '" & Replace(Codigo_Ip, "'", "''") & "' AND " & _
                                  "CODEMPRESA = " & Codigo_Empresa & " AND " & _
                                  "CODSUCURSAL = " & Codigo_Sucursal & " "
                    End If
                Case 1
                    sql = ""
                    If Codigo_Comprobante > 0 Then
                        sql = "UPDATE DETPC SET ACTIVO = " & activo & " WHERE IP = '" & Replace(Codigo_Ip, "'", "''") & "' AND " & _
                         "CODEMPRESA = " & Codigo_Empresa & " AND " & _
                         "CODSUCURSAL = " & Codigo_Sucursal & " AND " & _
                         "CODCOMPROBANTE = " & Codigo_Comprobante & ""
                    Else
                        sql = "UPDATE DETPC SET ACTIVO = " & activo & " WHERE IP = '" & Replace(Codigo_Ip, "'", "''") & "' AND " & _
                         "CODEMPRESA = " & Codigo_Empresa & " AND " & _
                         "CODSUCURSAL = " & Codigo_Sucursal & " "
                    End If
            End Select

            ' No audit entry is written for activation changes.
            cmd.CommandText = sql
            cmd.Connection = sqlc
            cmd.ExecuteNonQuery()

            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarActivoDetpc")
            Catch ex2 As SqlException
                If myTrans.Connection IsNot Nothing Then

                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Runs the same count as ActivoDetPc_sincomprobante, returning True when any active row exists
    ''' for this IP, branch and company.
    ''' </summary>
    Public Function ActivoPc(ByVal Codigo_Ip As String, ByVal Codigo_Sucursal As Long, ByVal Codigo_Empresa As Long) As Boolean

        ser.Abrir(sqlc)
        sql = ""
        sql = "select case when (SELECT count(*) as cantidad FROM DETPC where codempresa = " & _
            Codigo_Empresa & " and ip = @ip and codsucursal = " & _
            Codigo_Sucursal & " and activo=1) <= 0  then 'False' when (SELECT count(*) as cantidad FROM DETPC where codempresa = " & _
            Codigo_Empresa & " and ip = @ip and codsucursal = " & _
            Codigo_Sucursal & " and activo=1) > 0  then 'True' end as Existe "

        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ip", Codigo_Ip)
            dr = cmd.ExecuteReader
            cmd.Parameters.Clear()
            Try
                dr.Read()
                If dr("Existe") = "True" Then
                    Return True
                Else
                    Return False
                End If
            Catch
            Finally
                dr.Close()
                ser.Cerrar(sqlc)
            End Try
        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function
    ''' <summary>
    ''' Reads TOTALDESCUENTO for one comprobante, with NULL read as 0. The Decimal result comes from
    ''' converting the returned column value.
    ''' </summary>
    Public Function MaximoDescuento(ByVal Codigo_comprobante As Long, ByVal Codigo_Ip As String, ByVal Codigo_empresa As Long, ByVal Codigo_Sucursal As Long) As Decimal
        'mostramos el maximo descuento del comprobante correspondiente.

        ser.Abrir(sqlc)
        sql = ""

        sql = "SELECT ISNULL(D.TOTALDESCUENTO,0) AS MAXIMO FROM DETPC D WHERE D.CODEMPRESA = " & Codigo_empresa & " AND D.CODSUCURSAL = " & Codigo_Sucursal & " AND D.IP = '" & Replace(Codigo_Ip, "'", "''") & "' AND D.CODCOMPROBANTE = " & Codigo_comprobante & ""

        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            dr = cmd.ExecuteReader()
            ' When no row matches, Read returns False and the column access throws. The exception
            ' reaches the caller after the Finally closes the reader and connection.
            dr.Read()
            ' Column lookup by name is not case sensitive here, so "maximo" finds the MAXIMO
            ' alias.
            Return dr("maximo")
        Finally
            If dr IsNot Nothing Then dr.Close()
            ser.Cerrar(sqlc)
        End Try
    End Function

    Public Function MaximaComision(ByVal Codigo_comprobante As Long, ByVal Codigo_Ip As String, ByVal Codigo_empresa As Long, ByVal Codigo_Sucursal As Long) As Decimal
        'mostramos la maxima comision del comprobante correspondiente.

        ser.Abrir(sqlc)
        sql = ""

        ' Same shape as MaximoDescuento but reads TOTALCOMISION, with NULL read as 0. No matching
        ' row makes the column access throw to the caller.
        sql = "SELECT isnull(D.TOTALCOMISION,0) AS MAXIMO FROM DETPC D WHERE D.codempresa = " & Codigo_empresa & " And D.CODSUCURSAL = " & Codigo_Sucursal & " AND D.IP = '" & Replace(Codigo_Ip, "'", "''") & "' AND D.CODCOMPROBANTE = " & Codigo_comprobante & ""

        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            dr = cmd.ExecuteReader()
            dr.Read()
            Return dr("maximo")
        Finally
            ' The Finally runs after the return value is read, so the reader and connection are
            ' closed whether the read succeeds or throws.
            If dr IsNot Nothing Then dr.Close()
            ser.Cerrar(sqlc)
        End Try
    End Function
End Class
