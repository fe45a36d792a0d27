Imports System.Data.SqlClient
Imports System.Globalization

''' <summary>
''' Instance fields such as cnn, myTrans, sql, ds and da are reassigned by every method. Because of
''' that, one instance runs only one call at a time.
''' </summary>
Public Class Egresos

    'para que puedas utilizar la capa de acceso a datos
    Dim ser As New BD.ABD

    'para usar la clase que contiene funciones genéricas
    Dim max As New Funcion.Funcion
    Dim sentfuncion As New Funcion.Funcion
    Dim auditoria As New SentAuditoria.Auditoria

    'servirá para pasarle la consulta a la base de datos
    Dim sql As String

    'para almacenar la transacción de una petición de acción de
    '                           cancelar / retroceder acciones
    Dim myTrans As SqlTransaction
    'servirá para pasar la petición de acciones a la base de datos
    Private cmd As SqlCommand
    'servirá para pasar la consulta y guardar en un dataset
    Dim ds As DataSet
    'servirá para recorrer la tabla dentro del dataset
    Dim dr As SqlDataReader
    'para que pueda recorrer hacia adelante y hacia atrás el dataset
    '                          si es que hay más de un registro
    Dim da As SqlDataAdapter
    'objeto de la clases Connection, es una referencia a la base de datos
    Dim cnn As SqlConnection

    Dim strFecha As String
    Dim formato As New CultureInfo("es-PY", True)
    Dim fecha As Date
    Dim b As Date


    ''' <summary>
    ''' This variant records a cashed cheque in one transaction. It inserts the egreso, links the
    ''' cheque to it and inserts the matching ingreso, then writes two audit entries.
    ''' </summary>
    Public Function Insertarcopia(ByVal codTipoEgreso As Long, ByVal numeroCuota As Integer, ByVal codCompra As Long,
                              ByVal numCaja As Long, ByVal importe As String, ByVal codMoneda As Long,
                              ByVal cotizacion1 As String, ByVal cotizacion2 As String,
                              ByVal fechaMovimiento As String, ByVal observacion As String,
                              ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal codForCobro As Long, ByVal numcheque As String) As Boolean

        Dim cmdTmp As New SqlCommand
        cnn = New SqlConnection
        cnn = ser.Abrir

        'para que no salte el Foreign Key
        Dim nulo As String
        Dim nulo1 As String
        Dim cod As Long
        Dim codinger As Long

        ' A zero code is written as the SQL literal NULL, and any other value as its digits. For
        ' example, codCompra 0 gives NULL in VALUES and codCompra 57 gives 57. numeroCuota follows
        ' the same rule.
        If codCompra = 0 Then
            nulo = "NULL"
        Else
            nulo = codCompra
        End If

        If numeroCuota = 0 Then
            nulo1 = "NULL"
        Else
            nulo1 = numeroCuota
        End If

        ' cod and codinger are taken before the transaction begins. cod is used as the egreso key,
        ' in the cheque update, in the ingreso's CODEGRESO and in observacionauto.
        cod = max.MaximoMas1("CODEGRESO", "CAJAEGRESOS", cnn)
        codinger = max.MaximoMas1("CODINGRESO", "CAJAINGRESOS", cnn)
        Dim observacionauto As String

        ' With numcheque "123" and cod 45 this gives "Ingreso automatico efectivizacion del cheque
        ' N° 123 , Egreso N° 45 ".
        observacionauto = "Ingreso automatico efectivizacion del cheque N° " & numcheque & " , Egreso N° " & cod & " "

        'guarda en la variable myTrans la transacción generada
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarEgreso")
        'asigna a la commando de la transacción la conexión
        cmdTmp.Connection = cnn
        'negocia la commando de la transacción en la petición de acción de la BD
        cmdTmp.Transaction = myTrans

        Try

            ' These parameters are added once and shared by all three statements. Each statement
            ' uses only the names it needs.
            cmdTmp.Parameters.AddWithValue("@IMPORTE", importe)
            cmdTmp.Parameters.AddWithValue("@COTIZACION1", cotizacion1)
            cmdTmp.Parameters.AddWithValue("@COTIZACION2", cotizacion2)
            cmdTmp.Parameters.AddWithValue("@FECHAMOVIMIENTO", fechaMovimiento)
            cmdTmp.Parameters.AddWithValue("@OBSERVACION", observacion)
            cmdTmp.Parameters.AddWithValue("@NUMCHEQUE", numcheque)
            cmdTmp.Parameters.AddWithValue("@OBSERVACIONAUTO", observacionauto)
            cmdTmp.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)

            sql = ""
            sql = "INSERT INTO CAJAEGRESOS(CODEGRESO, CODTIPOEGRESO, NUMEROCUOTA, " _
                & "CODCOMPRA, NUMCAJA, IMPORTE, " _
                & "CODMONEDA, COTIZACION1, COTIZACION2, " _
                & "FECHAMOVIMIENTO, OBSERVACION, " _
                & "CODUSUARIO, CODEMPRESA, " _
                & "FECGRA, CODFORCOBRO) " _
                & "VALUES(" & cod & ", " & codTipoEgreso & ", " & nulo1 & ", " _
                & nulo & ", " & numCaja & ", @IMPORTE, " _
                & codMoneda & ", @COTIZACION1, @COTIZACION2, " _
                & "@FECHAMOVIMIENTO, @OBSERVACION, " _
                & codUsuario & ", " & codEmpresa & ", GETDATE(), " & codForCobro & ")"

            cmdTmp.CommandText = sql
            cmdTmp.ExecuteNonQuery()

            sql = ""
            ' The company's cheque of that number that no egreso has cashed yet is linked to the new
            ' egreso through CODEGRESO. The ingreso below carries the same CODEGRESO, and
            ' Eliminarcopia finds both rows through that value.
            sql = "UPDATE CHEQUERECIBIDO SET CODEGRESO = " & cod & " WHERE NUMCHEQUE = @NUMCHEQUE AND CODEMPRESA = @CODEMPRESA AND CODEGRESO IS NULL "
            cmdTmp.CommandText = sql
            cmdTmp.ExecuteNonQuery()

            sql = ""


            ' TIPOINGRESO 1 and CODFORCOBRO 2 are fixed for the automatic ingreso. It reuses
            ' @IMPORTE, @FECHAMOVIMIENTO and the quotes, so it mirrors the egreso's amount and
            ' date.
            sql = "INSERT INTO CAJAINGRESOS(CODINGRESO, TIPOINGRESO, CODTIPOEGRESO, CODUSUARIO, CODEMPRESA, NUMCAJA, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE, FECINGRESO, FECGRA, OBSERVACION, CODFORCOBRO,CODEGRESO) " _
                & "VALUES(" & codinger & ",1, " & codTipoEgreso & ", " & codUsuario & ", " & codEmpresa & ", " _
                & numCaja & ", " & codMoneda & ", @COTIZACION1, @COTIZACION2, " _
                & "@IMPORTE, @FECHAMOVIMIENTO, GETDATE(), @OBSERVACIONAUTO, 2," & cod & ")"

            cmdTmp.CommandText = sql
            cmdTmp.ExecuteNonQuery()

            ' The parameters are cleared before cmdTmp is handed to the audit. The command is
            ' still bound to myTrans, so the audit call receives the open transaction.
            cmdTmp.Parameters.Clear()

            auditoria.InsertarMovimiento("Caja - Egreso", "CAJA Nro.: " & sentfuncion.Descripcion_Tabla("NUMEROCAJA", "CAJA", "NUMCAJA", numCaja, codEmpresa), "Concepto: " & sentfuncion.Descripcion_Tabla("DESTIPOEGRESO", "TIPOEGRESO", "CODTIPOEGRESO", codTipoEgreso, codEmpresa), cod, sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codMoneda, codEmpresa), cotizacion1, cotizacion2, fechaMovimiento, fechaMovimiento, observacion, importe, "", 1, 0, 0, codUsuario, codEmpresa, cmdTmp)

            auditoria.InsertarMovimiento("Caja - Ingreso", "CAJA Nro.: " & sentfuncion.Descripcion_Tabla("NUMEROCAJA", "CAJA", "NUMCAJA", numCaja, codEmpresa), "Concepto: " & sentfuncion.Descripcion_Tabla("DESTIPOEGRESO", "TIPOEGRESO", "CODTIPOEGRESO", codTipoEgreso, codEmpresa), codinger, sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codMoneda, codEmpresa), cotizacion1, cotizacion2, fechaMovimiento, fechaMovimiento, observacionauto, importe, "", 1, 0, 0, codUsuario, codEmpresa, cmdTmp)

            'para que ejecute las peticiones en la base
            myTrans.Commit()

            Return True

        Catch ex As Exception
            'manejador de errores

            Try
                ' The name must match the one given to BeginTransaction. If the rollback itself
                ' fails while the transaction still has a connection, False is returned without
                ' showing the message.
                myTrans.Rollback("InsertarEgreso")
            Catch
                If myTrans.Connection Is Nothing Then
                Else
                    Return False
                End If
            End Try

            MsgBox(ex.Message())
            Return False

        Finally
            ' This also runs after Return True, so the connection is closed on every path.
            cnn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserts one egreso and its audit entry in a single transaction. It returns False after
    ''' showing the error.
    ''' </summary>
    Public Function Insertar(ByVal codTipoEgreso As Long, ByVal numeroCuota As Integer, ByVal codCompra As Long,
                              ByVal numCaja As Long, ByVal importe As String, ByVal codMoneda As Long,
                              ByVal cotizacion1 As String, ByVal cotizacion2 As String,
                              ByVal fechaMovimiento As String, ByVal observacion As String,
                              ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal codForCobro As Long) As Boolean

        Dim cmdTmp As New SqlCommand
        cnn = New SqlConnection
        cnn = ser.Abrir

        'para que no salte el Foreign Key
        Dim nulo As String
        Dim nulo1 As String

        If codCompra = 0 Then
            nulo = "NULL"
        Else
            nulo = codCompra
        End If

        If numeroCuota = 0 Then
            nulo1 = "NULL"
        Else
            nulo1 = numeroCuota
        End If

        Dim cod As Long

        ' cod is obtained before the transaction begins and becomes the CODEGRESO of the new row.
        cod = max.MaximoMas1("CODEGRESO", "CAJAEGRESOS", cnn)

        'guarda en la variable myTrans la transacción generada
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarEgreso")
        'asigna a la commando de la transacción la conexión
        cmdTmp.Connection = cnn
        'negocia la commando de la transacción en la petición de acción de la BD
        cmdTmp.Transaction = myTrans

        Try

            ' Amounts, quotes and the date go in as strings, and SQL Server converts them to the
            ' column types. A value it cannot convert fails the insert and rolls everything back.
            cmdTmp.Parameters.AddWithValue("@IMPORTE", importe)
            cmdTmp.Parameters.AddWithValue("@COTIZACION1", cotizacion1)
            cmdTmp.Parameters.AddWithValue("@COTIZACION2", cotizacion2)
            cmdTmp.Parameters.AddWithValue("@FECHAMOVIMIENTO", fechaMovimiento)
            cmdTmp.Parameters.AddWithValue("@OBSERVACION", observacion)

            sql = ""
            sql = "INSERT INTO CAJAEGRESOS(CODEGRESO, CODTIPOEGRESO, NUMEROCUOTA, " _
                & "CODCOMPRA, NUMCAJA, IMPORTE, " _
                & "CODMONEDA, COTIZACION1, COTIZACION2, " _
                & "FECHAMOVIMIENTO, OBSERVACION, " _
                & "CODUSUARIO, CODEMPRESA, " _
                & "FECGRA, CODFORCOBRO) " _
                & "VALUES(" & cod & ", " & codTipoEgreso & ", " & nulo1 & ", " _
                & nulo & ", " & numCaja & ", @IMPORTE, " _
                & codMoneda & ", @COTIZACION1, @COTIZACION2, " _
                & "@FECHAMOVIMIENTO, @OBSERVACION, " _
                & codUsuario & ", " & codEmpresa & ", GETDATE(), " & codForCobro & ")"

            cmdTmp.CommandText = sql
            cmdTmp.ExecuteNonQuery()

            cmdTmp.Parameters.Clear()

            ' The three byte flags are 1,0,0 on inserts, 0,1,0 in Modificar and 0,0,1 in the
            ' deletions.
            auditoria.InsertarMovimiento("Caja - Egreso", "CAJA Nro.: " & sentfuncion.Descripcion_Tabla("NUMEROCAJA", "CAJA", "NUMCAJA", numCaja, codEmpresa), "Concepto: " & sentfuncion.Descripcion_Tabla("DESTIPOEGRESO", "TIPOEGRESO", "CODTIPOEGRESO", codTipoEgreso, codEmpresa), cod, sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codMoneda, codEmpresa), cotizacion1, cotizacion2, fechaMovimiento, fechaMovimiento, observacion, importe, "", 1, 0, 0, codUsuario, codEmpresa, cmdTmp)

            'para que ejecute las peticiones en la base
            myTrans.Commit()

            Return True

        Catch ex As Exception
            'manejador de errores

            Try
                myTrans.Rollback("InsertarEgreso")
            Catch
                If myTrans.Connection Is Nothing Then
                Else
                    Return False
                End If
            End Try

            MsgBox(ex.Message())
            Return False

        Finally
            cnn.Close()
        End Try

    End Function

    ''' <summary>
    ''' CodMoneda and the quotes are not written to CAJAEGRESOS and only feed the audit entry.
    ''' </summary>
    Public Function Modificar(ByVal codEgreso As Long, ByVal codTipoEgreso As Long, ByVal numCaja As Long,
                           ByVal importe As String, ByVal fechaMovimiento As String, ByVal observacion As String,
                           ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal CodMoneda As Long,
                           ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal codForCobro As Long) As Boolean

        Dim cmdTmp As New SqlCommand
        cnn = New SqlConnection
        cnn = ser.Abrir

        'guarda en la variable myTrans la transacción generada
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarEgreso")
        'asigna a la commando de la transacción la conexión
        cmdTmp.Connection = cnn
        'negocia la commando de la transacción en la petición de acción de la BD
        cmdTmp.Transaction = myTrans

        Try

            cmdTmp.Parameters.AddWithValue("@IMPORTE", importe)
            cmdTmp.Parameters.AddWithValue("@FECHAMOVIMIENTO", fechaMovimiento)
            cmdTmp.Parameters.AddWithValue("@OBSERVACION", observacion)

            sql = ""

            ' If no row matches both CODEGRESO and CODEMPRESA, nothing changes, but the audit is
            ' still written and True is returned.
            sql = "UPDATE CAJAEGRESOS SET " _
                & "CODTIPOEGRESO = " & codTipoEgreso & ", " _
                & "NUMCAJA = " & numCaja & ", " _
                & "IMPORTE = @IMPORTE, " _
                & "FECHAMOVIMIENTO = @FECHAMOVIMIENTO, " _
                & "OBSERVACION = @OBSERVACION, " _
                & "CODUSUARIO = " & codUsuario & ", " _
                & "FECGRA = GETDATE(), " _
                & "CODFORCOBRO = " & codForCobro & " " _
                & "WHERE CODEGRESO = " & codEgreso & " AND CODEMPRESA = " & codEmpresa & ""

            cmdTmp.CommandText = sql
            cmdTmp.ExecuteNonQuery()

            cmdTmp.Parameters.Clear()

            auditoria.InsertarMovimiento("Caja - Egreso", "CAJA Nro.: " & sentfuncion.Descripcion_Tabla("NUMEROCAJA", "CAJA", "NUMCAJA", numCaja, codEmpresa), "Concepto: " & sentfuncion.Descripcion_Tabla("DESTIPOEGRESO", "TIPOEGRESO", "CODTIPOEGRESO", codTipoEgreso, codEmpresa), codEgreso, sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", CodMoneda, codEmpresa), cotizacion1, cotizacion2, fechaMovimiento, fechaMovimiento, observacion, importe, "", 0, 1, 0, codUsuario, codEmpresa, cmdTmp)

            'para que ejecute las peticiones en la base
            myTrans.Commit()

            Return True

        Catch ex As Exception
            'manejador de errores

            Try
                myTrans.Rollback("ModificarEgreso")
            Catch
                If myTrans.Connection Is Nothing Then
                Else
                    Return False
                End If
            End Try

            MsgBox(ex.Message)
            Return False

        Finally
            cnn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Only codEgreso selects the row to delete. The other arguments only feed the audit entry.
    ''' </summary>
    Public Function Eliminar(ByVal codEgreso As Long, ByVal numcaja As Long, ByVal codtipoegreso As Long, ByVal importe As String, ByVal codmoneda As Long, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal fechamovimiento As String, ByVal observacion As String,
                             ByVal codusuario As Long, ByVal codempresa As Long) As Boolean

        Dim cmdTmp As New SqlCommand
        cnn = New SqlConnection
        cnn = ser.Abrir

        'guarda en la variable myTrans la transacción generada
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarEgreso")
        'asigna a la commando de la transacción la conexión
        cmdTmp.Connection = cnn
        'negocia la commando de la transacción en la petición de acción de la BD
        cmdTmp.Transaction = myTrans

        Try

            sql = ""
            sql = "DELETE FROM CAJAEGRESOS WHERE CODEGRESO = " & codEgreso & " "

            cmdTmp.CommandText = sql
            cmdTmp.ExecuteNonQuery()

            auditoria.InsertarMovimiento("Caja - Egreso", "CAJA Nro.: " & sentfuncion.Descripcion_Tabla("NUMEROCAJA", "CAJA", "NUMCAJA", numcaja, codempresa), "Concepto: " & sentfuncion.Descripcion_Tabla("DESTIPOEGRESO", "TIPOEGRESO", "CODTIPOEGRESO", codtipoegreso, codempresa), codEgreso, sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), cotizacion1, cotizacion2, fechamovimiento, fechamovimiento, observacion, importe, "", 0, 0, 1, codusuario, codempresa, cmdTmp)

            'para que ejecute las peticiones en la base
            myTrans.Commit()

            Return True

        Catch ex As Exception
            'manejador de errores

            Try
                myTrans.Rollback("EliminarEgreso")
            Catch
                If myTrans.Connection Is Nothing Then
                Else
                    Return False
                End If
            End Try

            MsgBox(ex.Message())
            Return False

        Finally
            cnn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Deletes an egreso created by Insertarcopia, together with its cheque, cobranza and automatic
    ''' ingreso. It writes two audit entries.
    ''' </summary>
    Public Function Eliminarcopia(ByVal codEgreso As Long, ByVal numcaja As Long, ByVal codtipoegreso As Long, ByVal importe As String, ByVal codmoneda As Long, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal fechamovimiento As String, ByVal observacion As String,
                             ByVal codusuario As Long, ByVal codempresa As Long) As Boolean

        Dim cmdTmp As New SqlCommand
        cnn = New SqlConnection
        cnn = ser.Abrir
        Dim idingreso, idcobranza As Integer

        'guarda en la variable myTrans la transacción generada
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarEgreso")
        'asigna a la commando de la transacción la conexión
        cmdTmp.Connection = cnn
        'negocia la commando de la transacción en la petición de acción de la BD
        cmdTmp.Transaction = myTrans

        Dim observacionauto As String

        ' This text differs from the one written at insert time. It goes only to the audit entry.
        observacionauto = "Ingreso automatico efectivizacion de cheque, Egreso N° " & codEgreso & " "

        Try

            sql = ""
            ' Both lookups run before any delete because the rows they read are removed below. SET
            ' @COD = (subquery) always yields exactly one row, so HasRows is always true. If no
            ' CAJAINGRESOS row has this CODEGRESO, COD comes back NULL and CInt raises; more than
            ' one match makes SQL Server raise. Either way the whole deletion rolls back. A value
            ' above the Integer range also raises here.
            sql = " DECLARE @COD AS NUMERIC(18)" & vbNewLine &
                  " SET @COD = ( SELECT ISNULL(CODINGRESO,0) FROM CAJAINGRESOS WHERE CODEGRESO = " & codEgreso & " ) " &
                  "SELECT @COD AS COD "
            cmdTmp.CommandText = sql
            ' The reader is closed before cmdTmp runs its next command on the same connection.
            dr = cmdTmp.ExecuteReader
            If dr.HasRows Then
                dr.Read()
                idingreso = CInt(dr.Item("COD"))
                dr.Close()

            End If

            sql = ""
            sql = " DECLARE @COD AS NUMERIC(18)" & vbNewLine &
                  " SET @COD = ( SELECT ISNULL(CODCOBRANZA,0) FROM CHEQUERECIBIDO WHERE CODEGRESO = " & codEgreso & " ) " &
                  "SELECT @COD AS COD "
            cmdTmp.CommandText = sql
            dr = cmdTmp.ExecuteReader
            If dr.HasRows Then
                dr.Read()
                idcobranza = CInt(dr.Item("COD"))
                dr.Close()

            End If

            ' Rows that hold CODEGRESO or CODCOBRANZA are deleted before the CAJAEGRESOS and
            ' COBRANZAS rows they point to, so no reference is left pointing at a deleted key.
            sql = ""
            sql = "DELETE FROM CHEQUERECIBIDO WHERE CODEGRESO = " & codEgreso & " "
            cmdTmp.CommandText = sql
            cmdTmp.ExecuteNonQuery()


            sql = ""
            sql = "DELETE FROM COBRANZAS WHERE CODCOBRANZA = " & idcobranza & " "
            cmdTmp.CommandText = sql
            cmdTmp.ExecuteNonQuery()

            sql = ""
            sql = sql & "DELETE FROM CAJAINGRESOS WHERE CODEGRESO = " & codEgreso & " "
            cmdTmp.CommandText = sql
            cmdTmp.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJAEGRESOS WHERE CODEGRESO = " & codEgreso & " "
            cmdTmp.CommandText = sql
            cmdTmp.ExecuteNonQuery()

            auditoria.InsertarMovimiento("Caja - Egreso", "CAJA Nro.: " & sentfuncion.Descripcion_Tabla("NUMEROCAJA", "CAJA", "NUMCAJA", numcaja, codempresa), "Concepto: " & sentfuncion.Descripcion_Tabla("DESTIPOEGRESO", "TIPOEGRESO", "CODTIPOEGRESO", codtipoegreso, codempresa), codEgreso, sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), cotizacion1, cotizacion2, fechamovimiento, fechamovimiento, observacion, importe, "", 0, 0, 1, codusuario, codempresa, cmdTmp)
            ' idingreso keeps the key of the ingreso deleted above, so this audit entry names that
            ' row.
            auditoria.InsertarMovimiento("Caja - Ingreso", "CAJA Nro.: " & sentfuncion.Descripcion_Tabla("NUMEROCAJA", "CAJA", "NUMCAJA", numcaja, codempresa), "Concepto: " & sentfuncion.Descripcion_Tabla("DESTIPOEGRESO", "TIPOEGRESO", "CODTIPOEGRESO", codtipoegreso, codempresa), idingreso, sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), cotizacion1, cotizacion2, fechamovimiento, fechamovimiento, observacionauto, importe, "", 0, 0, 1, codusuario, codempresa, cmdTmp)

            'para que ejecute las peticiones en la base
            myTrans.Commit()

            Return True

        Catch ex As Exception
            'manejador de errores

            Try
                myTrans.Rollback("EliminarEgreso")
            Catch
                If myTrans.Connection Is Nothing Then
                Else
                    Return False
                End If
            End Try

            MsgBox(ex.Message())
            Return False

        Finally
            cnn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the CODEGRESO values of one cash box for one company, for stepping through records.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal numcaja As Long, ByVal codEmpresa As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT CODEGRESO AS CODEGRESO " _
            & "FROM CAJAEGRESOS " _
            & "WHERE CODEMPRESA = " & codEmpresa & " AND NUMCAJA = " & numcaja & ""

        'esto se hace para poder recorrer tanto hacia delante como 
        'hacia atrás dentro del dataset
        da = New SqlDataAdapter(sql, cnn)
        'y le pasamos a la variable ds el resultado de la consulta
        ds = New DataSet
        'le pasamos al dataadapter el resultado de la consulta
        da.Fill(ds)
        cnn.Close()

        'retornamos el dataset, y de esta manera se recorre la tabla
        '              que se encuentra dentro del dataset
        Return ds

    End Function

    ''' <summary>
    ''' Dates come back as text in style 103 (dd/mm/yyyy), and FECGRA adds the time in style 108
    ''' (hh:mi:ss). NUMEROCUOTA comes back as '' and the purchase fields as 0 or '' when there is no
    ''' purchase. The inner joins drop an egreso with no matching type, currency or payment form.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal CodigoEgreso As Long, ByVal codEmpresa As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT E.CODTIPOEGRESO AS CODTIPOEGRESO, RTRIM(TE.NUMTIPOEGRESO) AS NUMTIPOEGRESO, " _
            & "RTRIM(TE.DESTIPOEGRESO) AS DESTIPOEGRESO, " _
            & "ISNULL(E.CODCOMPRA, 0) AS CODCOMPRA, ISNULL(CAST(E.NUMEROCUOTA AS VARCHAR(5)), '')AS NUMEROCUOTA, " _
            & "ISNULL ((SELECT RTRIM(C.NUMCOMPRA) AS NUMCOMPRA FROM COMPRAS C WHERE C.CODCOMPRA = E.CODCOMPRA), '') AS NUMCOMPRA, " _
            & "ISNULL ((SELECT TC.CODCOMPROBANTE FROM TIPOCOMPROBANTE TC INNER JOIN COMPRAS COM ON COM.CODCOMPROBANTE = TC.CODCOMPROBANTE WHERE COM.CODCOMPRA = E.CODCOMPRA), 0) AS CODCOMPROBANTE, " _
            & "ISNULL ((SELECT RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE TC INNER JOIN COMPRAS COM ON COM.CODCOMPROBANTE = TC.CODCOMPROBANTE WHERE COM.CODCOMPRA = E.CODCOMPRA), '') AS NUMTIPOCOMPRO, " _
            & "ISNULL ((SELECT RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE TC INNER JOIN COMPRAS COM ON COM.CODCOMPROBANTE = TC.CODCOMPROBANTE WHERE COM.CODCOMPRA = E.CODCOMPRA), '') AS DESCOMPROBANTE, " _
            & "E.IMPORTE AS IMPORTE, E.CODMONEDA AS CODMONEDA, " _
            & "RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " _
            & "E.COTIZACION1 AS COTIZACION1, E.COTIZACION2 AS COTIZACION2, " _
            & "CONVERT(VARCHAR(10), E.FECHAMOVIMIENTO, 103) AS FECHAMOVIMIENTO, RTRIM(E.OBSERVACION)AS OBSERVACION, " _
            & "F.CODFORCOBRO, RTRIM(F.NUMFORCOBRO) AS NUMFORCOBRO, " _
            & "RTRIM(DESFORCOBRO) AS DESFORCOBRO, " _
            & "'FECHA GRABACION : ' +  CONVERT(VARCHAR,E.FECGRA,103) +' HORA: '+ CONVERT(VARCHAR,E.FECGRA,108) as FECGRA " _
            & " FROM CAJAEGRESOS E INNER JOIN TIPOEGRESO TE ON E.CODTIPOEGRESO = TE.CODTIPOEGRESO INNER JOIN MONEDA M ON E.CODMONEDA = M.CODMONEDA " _
            & "INNER JOIN TIPOFORMACOBRO F ON F.CODFORCOBRO = E.CODFORCOBRO " _
            & "WHERE E.CODEGRESO = " & CodigoEgreso & " AND E.CODEMPRESA = " & codEmpresa & " "
        Try

            'esto se hace para poder recorrer tanto hacia delante como 
            'hacia atrás dentro del dataset
            da = New SqlDataAdapter(sql, cnn)
            'y le pasamos a la variable ds el resultado de la consulta
            ds = New DataSet
            'le pasamos al dataadapter el resultado de la consulta
            da.Fill(ds)

        Catch ex As Exception
            ' If Fill fails, the message is shown and the empty DataSet created just before is
            ' returned.
            MsgBox(ex.ToString())
        Finally
            cnn.Close()
        End Try

        'retornamos el dataset, y de esta manera se recorre la tabla
        '              que se encuentra dentro del dataset
        Return ds

    End Function

    ''' <summary>
    ''' Returns one row per currency of the company with its quote on the latest date. Several
    ''' quotes on that date give several rows, and a currency with no quote is not returned.
    ''' </summary>
    Public Function RecorrerCotizacion(ByVal codigo_empresa As Integer) As SqlClient.SqlDataReader
        Dim lector As SqlDataReader
        Dim cmd As New SqlCommand
        sql = ""
        sql = "SELECT RTRIM(M.DESMONEDA) AS DESMONEDA, " _
            & "ISNULL(C.FACTORCOBRO, 0) AS FACTORCOBRO, " _
            & "ISNULL(C.FACTORVENTA, 0) AS FACTORVENTA, " _
            & "ISNULL(CONVERT(VARCHAR(10), C.FECHAMOVIMIENTO, 103), '') AS FECHA " _
            & "FROM MONEDA M, COTIZACION C " _
            & "WHERE(M.CODMONEDA = C.CODMONEDA) AND M.CODEMPRESA = " & codigo_empresa & " " _
            & "AND C.FECHAMOVIMIENTO = " _
            & "(SELECT MAX(CO.FECHAMOVIMIENTO) FROM COTIZACION CO WHERE CO.CODMONEDA = M.CODMONEDA)"
        Try
            cnn = New SqlConnection

            cnn = ser.Abrir
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' The caller owns this reader; closing it closes its connection. On failure the
            ' connection is closed and Nothing is returned.
            lector = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return lector

        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
        Finally
            'no cerramos la conexion, ya que esto luego se va a leer
        End Try

        Return Nothing
    End Function

End Class
