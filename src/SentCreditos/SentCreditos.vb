Imports Funcion.Funcion
Imports BD.ABD
Imports System.Data
Imports System.Data.SqlClient
''' <summary>
''' The class writes deposit records to CREDITOS, along with their cheque links in CREDITOSCHEQUE
''' and their cash breakdowns in the DESGLOSEBILLETE tables. It also sets and clears reconciliation
''' dates and loads the tables the screens display. Every method gets its connection from ABD.Abrir
''' on a new BD.ABD, works inside Try and passes the connection to ABD.Cerrar in Finally. Insertar,
''' Eliminar, Modificar, Conciliar and Desconciliar run all their statements, the audit call
''' included, on one command bound to one SqlTransaction and commit at the end. On any exception
''' they show a message box, roll back and return False.
''' </summary>
Public Class SentCreditos

    ''' <summary>
    ''' Holds the batch text of whichever method is running. Methods reset it to "" and then build
    ''' it up by concatenation, sometimes across loop iterations.
    ''' </summary>
    Dim sql As String
    Dim sentfuncion As New Funcion.Funcion
    Dim auditoria As New SentAuditoria.Auditoria
    Dim cmd As SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    ''' <summary>
    ''' The connection, transaction, adapter, reader and dataset are instance fields that every call
    ''' reuses. Two calls overlapping on the same instance would overwrite each other's connection
    ''' and transaction.
    ''' </summary>
    Dim cnn As SqlConnection
    Dim myTrans As SqlTransaction
    Dim strFecha As String
    ''' <summary>
    ''' Culture used only to parse the current time into b. The True argument lets the machine's
    ''' user overrides for es-PY apply.
    ''' </summary>
    Dim formato As New System.Globalization.CultureInfo("es-PY", True)
    Dim fechaHora, b As DateTime
    ''' <summary>
    ''' DsConciliar and DsDesconciliar each replace their table with a new one on every call, so a
    ''' table returned earlier is not changed afterwards.
    ''' </summary>
    Dim dtCodigo As New DataTable
    Dim dtCodigoD As New DataTable
    ''' <summary>
    ''' Row counter for Conciliar and Desconciliar. Insertar declares its own local i, which hides
    ''' this field.
    ''' </summary>
    Dim i As Integer
    ''' <summary>
    ''' These three tables are created once per instance. Their loader empties and refills them and
    ''' returns the same object, so a caller still holding a table from an earlier call sees its
    ''' rows replaced. DsRecorrerDatosCheque and DsRecorrerDatosChequeSinDepositar share
    ''' dtDatosCheque.
    ''' </summary>
    Dim dtCheques As New DataTable("CHEQUES")
    Dim dtDatosCheque As New DataTable("DATOSCHEQUE")
    Dim dtBilletes As New DataTable("BILLETES")

    ''' <summary>
    ''' Inserts a deposit, its cheque links from dtDetalle (columns CODBANCO, NUMCHEQUE) and its
    ''' banknote breakdown from dtBilletes (columns CODBILLETE, CANTIDAD, VALOR), all in one
    ''' transaction. The parameter dtBilletes hides the field of the same name. Passing Nothing for
    ''' either table raises an error inside the Try, which rolls the whole deposit back.
    ''' </summary>
    Public Function Insertar(ByVal numcuenta As String, ByVal FechaVenta As String, ByVal CodMoneda As Long, ByVal CodBanco As Long, ByVal CodTipoCredito As Long, ByVal numdeposito As String, ByVal FECHA As String, ByVal numcedula As String, ByVal Importe As String, ByVal efectivo As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal codusuario As Integer, ByVal codempresa As Integer, ByVal detalle As String, ByVal codsucursal As Long, ByVal dtDetalle As DataTable, ByVal dtBilletes As DataTable) As Boolean
        cnn = New SqlConnection
        Dim ABD As New BD.ABD
        cnn = ABD.Abrir
        Dim cmd As SqlCommand = cnn.CreateCommand
        ' The new code is one more than what Maximo returns for codcredito in Creditos; for
        ' example, 57 gives 58. It is taken before the transaction begins and is reused as
        ' CODCREDITO for the cheque links and the breakdown header.
        Dim codcredito As Long = sentfuncion.Maximo("codcredito", "Creditos") + 1
        Dim i As Integer
        b = DateTime.Parse(CStr(DateAndTime.Now), formato)
        strFecha = CStr(b)
        ' Rollback in the Catch below passes this same transaction name.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CreditosInsertar")
        cmd.Connection = cnn
        ' Every later statement uses this one command, including the audit call, which receives
        ' cmd. That way all of them run inside myTrans.
        cmd.Transaction = myTrans


        Try
            sql = ""
            ' The Long and Integer codes are concatenated into the text as digits. Every string
            ' field goes through a parameter, and the server fills FECGRA with GETDATE.
            sql = "INSERT INTO CREDITOS (CODCREDITO, NUMCUENTA, CODMONEDA, CODTIPOCREDITO, NUMDEPOSITO, FECHA, FECHAVENTA, NUMCEDULA, IMPORTE, EFECTIVO, COTIZACION1, COTIZACION2, CODUSUARIO, CODEMPRESA, FECGRA, CODBANCO, DETALLE)  VALUES ( " & codcredito & " , @NUMCUENTA, " & CodMoneda & " , " & CodTipoCredito & ", @NUMDEPOSITO, @FECHA,"
            ' An empty FechaVenta writes SQL NULL and adds no @FECHAVENTA parameter. VB's <>
            ' treats Nothing like "", so Nothing also produces NULL.
            If FechaVenta <> "" Then
                sql = sql & "@FECHAVENTA, @NUMCEDULA, @IMPORTE, @EFECTIVO,  @COTIZACION1, @COTIZACION2, " & codusuario & " ," & codempresa & ", GETDATE (), " & CodBanco & ", @DETALLE)"
                cmd.Parameters.AddWithValue("@FECHAVENTA", FechaVenta)
            Else
                sql = sql & "NULL, @NUMCEDULA, @IMPORTE, @EFECTIVO,  @COTIZACION1, @COTIZACION2, " & codusuario & " ," & codempresa & ", GETDATE (), " & CodBanco & ", @DETALLE)"
            End If

            cmd.CommandText = sql
            ' If(x, "") sends Nothing as an empty string. This gives every named parameter a
            ' value, since SqlClient reports a parameter with a null Value as not supplied.
            cmd.Parameters.AddWithValue("@NUMCUENTA", If(numcuenta, ""))
            cmd.Parameters.AddWithValue("@NUMDEPOSITO", If(numdeposito, ""))
            cmd.Parameters.AddWithValue("@FECHA", If(FECHA, ""))
            cmd.Parameters.AddWithValue("@NUMCEDULA", If(numcedula, ""))
            cmd.Parameters.AddWithValue("@IMPORTE", If(Importe, ""))
            cmd.Parameters.AddWithValue("@EFECTIVO", If(efectivo, ""))
            cmd.Parameters.AddWithValue("@COTIZACION1", If(cotizacion1, ""))
            cmd.Parameters.AddWithValue("@COTIZACION2", If(cotizacion2, ""))
            cmd.Parameters.AddWithValue("@DETALLE", If(detalle, ""))

            cmd.ExecuteNonQuery()
            ' The command is reused for every statement, so clearing here means each statement
            ' carries only its own parameters. The cheque and breakdown inserts reuse names such
            ' as @CODCREDITO.
            cmd.Parameters.Clear()

            ' The deposit's cheques and its banknote breakdown are saved as Modificar saves them.
            For Each cheque As DataRow In dtDetalle.Rows
                ' CODAFECTADA is computed inside the batch as the table's highest value plus one.
                ' On an empty table ISNULL yields 0, so the first link gets 1; if the highest is
                ' 41, the new row gets 42. One statement per row lets each MAX see the row
                ' inserted before it.
                cmd.CommandText = " DECLARE @CODAFECTADA NUMERIC(18) SET @CODAFECTADA = (SELECT ISNULL(MAX(CODAFECTADA),0) FROM CREDITOSCHEQUE)  + 1 INSERT INTO CREDITOSCHEQUE(CODAFECTADA, CODCREDITO, CODBANCO, NUMCHEQUE) VALUES (@CODAFECTADA, @CODCREDITO, @CODBANCO, @NUMCHEQUE)"
                cmd.Parameters.AddWithValue("@CODCREDITO", codcredito)
                cmd.Parameters.AddWithValue("@CODBANCO", cheque("CODBANCO"))
                ' NUMCHEQUE is sent as text via ToString, while CODBANCO is passed as the raw cell
                ' value.
                cmd.Parameters.AddWithValue("@NUMCHEQUE", cheque("NUMCHEQUE").ToString())
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next
            ' The breakdown is written only when the caller supplies banknote rows. With none, the
            ' deposit gets no DESGLOSEBILLETE header at all.
            If dtBilletes.Rows.Count > 0 Then
                ' The batch computes the next CODDESGLOSE and inserts the header linked to
                ' codcredito. It then inserts one DESGLOSEBILLETEDETALLE row holding efectivo in
                ' the deposit's currency and selects the new code. ExecuteScalar returns the first
                ' column of the first row of the first result set; the INSERTs return no rows, so
                ' that value is the final SELECT.
                cmd.CommandText = "DECLARE @CODDESGLOSE NUMERIC(9)  SET @CODDESGLOSE = (SELECT ISNULL(MAX(CODDESGLOSE),0) + 1 FROM DESGLOSEBILLETE)  INSERT INTO DESGLOSEBILLETE (CODDESGLOSE, CODCREDITO, CODEMPRESA, CODUSUARIO, FECGRA)  VALUES(@CODDESGLOSE, @CODCREDITO, @CODEMPRESA, @CODUSUARIO, GETDATE())  INSERT INTO DESGLOSEBILLETEDETALLE (CODDESGLOSE, CODMONEDA, IMPORTE)  VALUES(@CODDESGLOSE, @CODMONEDA, @EFECTIVO )  SELECT @CODDESGLOSE  AS CODDESGLOSE "
                cmd.Parameters.AddWithValue("@CODCREDITO", codcredito)
                cmd.Parameters.AddWithValue("@CODEMPRESA", codempresa)
                cmd.Parameters.AddWithValue("@CODUSUARIO", codusuario)
                cmd.Parameters.AddWithValue("@CODMONEDA", CodMoneda)
                cmd.Parameters.AddWithValue("@EFECTIVO", If(efectivo, ""))
                Dim CodDesglose As Object = cmd.ExecuteScalar()
                cmd.Parameters.Clear()
                ' Each banknote row becomes its own insert under the same CODDESGLOSE and the
                ' deposit's currency.
                For Each billete As DataRow In dtBilletes.Rows
                    cmd.CommandText = "INSERT INTO DESGLOSEBILLETEDET(CODDESGLOSE, CODMONEDA, CODBILLETE, CANTIDAD, IMPORTE)  VALUES (@CODDESGLOSE, @CODMONEDA, @CODBILLETE, @CANTIDAD, @VALOR)"
                    cmd.Parameters.AddWithValue("@CODDESGLOSE", CodDesglose)
                    cmd.Parameters.AddWithValue("@CODMONEDA", CodMoneda)
                    cmd.Parameters.AddWithValue("@CODBILLETE", billete("CODBILLETE"))
                    cmd.Parameters.AddWithValue("@CANTIDAD", billete("CANTIDAD"))
                    ' VALOR arrives with "." as the thousands separator and "," as the decimal
                    ' mark. For example, "1.000,50" becomes "1000,50" and then "1000.50". A DBNull
                    ' cell makes CStr throw, which rolls everything back.
                    cmd.Parameters.AddWithValue("@VALOR", CStr(billete("VALOR")).Replace(".", "").Replace(",", "."))
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                Next
            End If

            ' The audit text is built from Descripcion_Tabla lookups for branch, credit type, bank
            ' and currency, and FECHA fills both date slots. Of the four flags, Insertar sets the
            ' second, Modificar the third and Eliminar the fourth. Because the call sits before
            ' Commit, an exception from it undoes the deposit.
            auditoria.InsertarMovimiento("Depósitos", sentfuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codsucursal, codempresa), "Tipo Crédito = " & sentfuncion.Descripcion_Tabla("DESTIPOCREDITO", "TIPOCREDITO", "CODTIPOCREDITO", CodTipoCredito, codempresa) & " Detalle = " & detalle, "" & numdeposito & " Cuenta = " & numcuenta & " Banco = " & sentfuncion.Descripcion_Tabla("DESBANCO", "BANCO", "CODBANCO", CodBanco, codempresa), sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", CodMoneda, codempresa), cotizacion1, cotizacion2, FECHA, FECHA, "", "Importe Cheque = " & Importe & " Importe efectivo = " & efectivo, 0, 1, 0, 0, codusuario, codempresa, cmd)

            ' Commit happens only after every insert and the audit call have completed without an
            ' exception.
            myTrans.Commit()

            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' If Rollback itself throws a SqlException, both branches return False. An exception
            ' of any other type from Rollback leaves the method after Finally runs.
            Try
                myTrans.Rollback("CreditosInsertar")
            Catch ex2 As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False

        Finally

            ' Finally runs on every path out of the Try, including the Return statements above, so
            ' ABD.Cerrar always receives this connection.
            ABD.Cerrar(cnn)

        End Try
    End Function

    ''' <summary>
    ''' Deletes one deposit with all its dependents. valor_de_la_clave_primaria is the CODCREDITO as
    ''' text, and CODEMPRESA also filters the final DELETE. Every other argument is used only to
    ''' build the audit entry.
    ''' </summary>
    Public Function Eliminar(ByVal valor_de_la_clave_primaria As String, ByVal codsucursal As Long, ByVal codtipocredito As Long, ByVal numdeposito As Long, ByVal detalle As String, ByVal codmoneda As Long, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal numcuenta As String, ByVal importe As String, ByVal efectivo As String, ByVal codbanco As Long, ByVal fechamovimiento As String, ByVal codusuario As Long, ByVal CODEMPRESA As Integer) As Boolean
        cnn = New SqlConnection
        Dim ABD As New BD.ABD
        cnn = ABD.Abrir
        Dim cmd As SqlCommand = cnn.CreateCommand

        b = DateTime.Parse(CStr(DateAndTime.Now), formato)
        strFecha = CStr(b)
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CreditosEliminar")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            sql = ""

            ' The order matters. First, both received-cheque tables are unlinked (CODCREDITO set
            ' to NULL) so those cheques survive. Next, breakdown detail rows are deleted while
            ' DESGLOSEBILLETE still exists, since their subqueries look the code up there. Then
            ' the header goes, and CREDITOS last. The "=" subqueries expect at most one breakdown
            ' per credit; with two, SQL Server raises an error and the batch rolls back.
            sql = " update cajachequesrecibidos set codcredito = null where codcredito = @CODCREDITO  update chequerecibido set codcredito = null where codcredito = @CODCREDITO  DELETE FROM CREDITOSCHEQUE WHERE CODCREDITO = @CODCREDITO  DELETE FROM DESGLOSEBILLETEDET WHERE CODDESGLOSE = (SELECT CODDESGLOSE FROM DESGLOSEBILLETE WHERE CODCREDITO =  @CODCREDITO )  DELETE FROM DESGLOSEBILLETEDETALLE WHERE CODDESGLOSE = (SELECT CODDESGLOSE FROM DESGLOSEBILLETE WHERE CODCREDITO =  @CODCREDITO )  DELETE FROM DESGLOSEBILLETE WHERE CODCREDITO =  @CODCREDITO  DELETE FROM CREDITOS WHERE CODCREDITO = @CODCREDITO AND CODEMPRESA = " & CODEMPRESA & ""

            cmd.CommandText = sql
            ' The key is bound as trimmed text, so padding from the caller does not affect the
            ' match.
            cmd.Parameters.AddWithValue("@CODCREDITO", valor_de_la_clave_primaria.Trim)

            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' Same audit entry as Insertar, but with the fourth flag set and fechamovimiento used
            ' for both date slots.
            auditoria.InsertarMovimiento("Depósitos", sentfuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codsucursal, CODEMPRESA), "Tipo Crédito = " & sentfuncion.Descripcion_Tabla("DESTIPOCREDITO", "TIPOCREDITO", "CODTIPOCREDITO", codtipocredito, CODEMPRESA) & " Detalle = " & detalle, "" & numdeposito & " Cuenta = " & numcuenta & " Banco = " & sentfuncion.Descripcion_Tabla("DESBANCO", "BANCO", "CODBANCO", codbanco, CODEMPRESA), sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, CODEMPRESA), cotizacion1, cotizacion2, fechamovimiento, fechamovimiento, "", "Importe Cheque = " & importe & " Importe efectivo = " & efectivo, 0, 0, 0, 1, codusuario, CODEMPRESA, cmd)

            myTrans.Commit()

            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("CreditosEliminar")
            Catch ex2 As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False

        Finally

            ABD.Cerrar(cnn)

        End Try
    End Function

    ''' <summary>
    ''' Rewrites the deposit and replaces its cheque links with dtDetalle. Depending on dtBilletes,
    ''' it then creates, rewrites or removes the banknote breakdown, all in one transaction.
    ''' dtBilletes needs a CODDESGLOSE column in addition to the columns Insertar reads.
    ''' </summary>
    Public Function Modificar(ByVal CodCredito As Long, ByVal FechaVenta As String, ByVal numcuenta As String, ByVal codmoneda As Long, ByVal codbanco As Long, ByVal codtipocredito As Long, ByVal numdeposito As Long, ByVal fecha As String, ByVal numcedula As String, ByVal importe As String, ByVal efectivo As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal codusuario As Long, ByVal codempresa As Long, ByVal detalle As String, ByVal codsucursal As Long, ByVal dtDetalle As DataTable, ByVal dtBilletes As DataTable) As Boolean
        cnn = New SqlConnection
        Dim ABD As New BD.ABD
        cnn = ABD.Abrir
        Dim cmd As SqlCommand = cnn.CreateCommand

        b = DateTime.Parse(CStr(DateAndTime.Now), formato)
        strFecha = CStr(b)
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CreditosModificar")
        cmd.Connection = cnn
        cmd.Transaction = myTrans


        Try
            sql = ""
            ' The UPDATE is keyed on CodCredito and codempresa together, and it sets CODEMPRESA to
            ' that same value, so the row stays with its company. CODUSUARIO is written as a
            ' quoted literal for SQL Server to convert.
            sql = "UPDATE Creditos SET CODUSUARIO='" & codusuario & "', CODEMPRESA= " & codempresa & ", numcuenta= @NUMCUENTA, codmoneda = " & codmoneda & ", codbanco = " & codbanco & ", codtipocredito= " & codtipocredito & ", numdeposito = " & numdeposito & " , Fecha =@FECHA, numcedula = @NUMCEDULA, importe = @IMPORTE, efectivo = @EFECTIVO, cotizacion1= @COTIZACION1, cotizacion2= @COTIZACION2, FECGRA = GETDATE (), DETALLE = @DETALLE,"

            If FechaVenta <> "" Then
                sql = sql & "Fechaventa = @FECHAVENTA WHERE CODCREDITO = " & CodCredito & " AND CODEMPRESA = " & codempresa & ""
                cmd.Parameters.AddWithValue("@FECHAVENTA", FechaVenta)
            Else
                sql = sql & "Fechaventa = NULL WHERE CODCREDITO = " & CodCredito & " AND CODEMPRESA = " & codempresa & ""
            End If

            ' Deleting every cheque link in the same batch means links are replaced wholesale: the
            ' loop below reinserts the dtDetalle rows. An empty dtDetalle leaves the deposit with
            ' no cheques. This DELETE filters only by CodCredito.
            sql = sql & " DELETE FROM CREDITOSCHEQUE WHERE CODCREDITO = " & CodCredito & " "

            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@NUMCUENTA", If(numcuenta, ""))
            cmd.Parameters.AddWithValue("@FECHA", If(fecha, ""))
            cmd.Parameters.AddWithValue("@NUMCEDULA", If(numcedula, ""))
            cmd.Parameters.AddWithValue("@IMPORTE", If(importe, ""))
            cmd.Parameters.AddWithValue("@EFECTIVO", If(efectivo, ""))
            cmd.Parameters.AddWithValue("@COTIZACION1", If(cotizacion1, ""))
            cmd.Parameters.AddWithValue("@COTIZACION2", If(cotizacion2, ""))
            cmd.Parameters.AddWithValue("@DETALLE", If(detalle, ""))
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            Dim fila As Integer
            For fila = 0 To dtDetalle.Rows.Count - 1 Step 1
                sql = ""
                ' Same MAX+1 numbering as in Insertar. Here the bank code is concatenated into the
                ' text, and only NUMCHEQUE is a parameter.
                sql = " DECLARE @CODAFECTADA NUMERIC(18) SET @CODAFECTADA = (SELECT ISNULL(MAX(CODAFECTADA),0) FROM CREDITOSCHEQUE)  + 1 INSERT INTO CREDITOSCHEQUE(CODAFECTADA, CODCREDITO, CODBANCO, NUMCHEQUE) VALUES (@CODAFECTADA, " & CodCredito & ", " & dtDetalle.Rows(fila)("CODBANCO") & ", " & "@NUMCHEQUE)"
                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@NUMCHEQUE", dtDetalle.Rows(fila)("NUMCHEQUE").ToString())
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next

            ' Stays 0, the Long default, if the reader below yields no row.
            Dim CodDesglose As Long
            If dtBilletes.Rows.Count > 0 Then
                sql = ""
                ' The first row alone decides for the whole table. A CODDESGLOSE of 0 means no
                ' breakdown exists yet. Any other value is taken as the existing header's code,
                ' such as the CODDESGLOSE column DsRecorrerBilletes returns.
                If dtBilletes.Rows(0)("CODDESGLOSE") = 0 Then
                    ' Creates the header and cash row as Insertar does, but reads the new code
                    ' with a reader. Afterwards sql is reset to "", so the loop's inserts form a
                    ' batch of their own.
                    sql = "DECLARE @CODDESGLOSE NUMERIC(9)  SET @CODDESGLOSE = (SELECT ISNULL(MAX(CODDESGLOSE),0) + 1 FROM DESGLOSEBILLETE)  INSERT INTO DESGLOSEBILLETE (CODDESGLOSE, CODCREDITO, CODEMPRESA, CODUSUARIO, FECGRA)  VALUES(@CODDESGLOSE, " & CodCredito & ", " & codempresa & ", " & codusuario & ", GETDATE())  INSERT INTO DESGLOSEBILLETEDETALLE (CODDESGLOSE, CODMONEDA, IMPORTE)  VALUES(@CODDESGLOSE, " & codmoneda & ", @EFECTIVO )  SELECT @CODDESGLOSE  AS CODDESGLOSE "
                    cmd.CommandText = sql
                    cmd.Parameters.AddWithValue("@EFECTIVO", If(efectivo, ""))
                    dr = cmd.ExecuteReader
                    ' The loop keeps the last CODDESGLOSE read, and the batch selects exactly one
                    ' row. The reader is closed before the command runs again on this connection.
                    While dr.Read()
                        CodDesglose = dr("CODDESGLOSE")
                    End While
                    dr.Close()
                    cmd.Parameters.Clear()
                    sql = ""
                Else
                    CodDesglose = dtBilletes.Rows(0)("CODDESGLOSE")
                    ' For an existing breakdown, the banknote rows and the cash row are deleted
                    ' and the cash row is re-inserted with the current efectivo, keeping the
                    ' header and its code. Nothing runs yet: the loop appends the inserts, and the
                    ' whole batch executes together with @EFECTIVO still in Parameters.
                    sql = "DELETE FROM DESGLOSEBILLETEDET WHERE CODDESGLOSE = " & CodDesglose & " DELETE FROM DESGLOSEBILLETEDETALLE WHERE CODDESGLOSE = " & CodDesglose & " INSERT INTO DESGLOSEBILLETEDETALLE (CODDESGLOSE, CODMONEDA, IMPORTE) VALUES(" & CodDesglose & ", " & codmoneda & ", @EFECTIVO )"
                    cmd.Parameters.AddWithValue("@EFECTIVO", If(efectivo, ""))
                End If
                Dim Valor As String
                For fila = 0 To dtBilletes.Rows.Count - 1
                    ' Same separator conversion as in Insertar; for example, "50.000" becomes
                    ' "50000".
                    Valor = dtBilletes.Rows(fila)("VALOR")
                    Valor = Valor.Replace(".", "")
                    Valor = Valor.Replace(",", ".")
                    ' All inserts share one command text, so each row's value gets its own
                    ' parameter named by its index: @VALOR0, @VALOR1 and so on. CODBILLETE and
                    ' CANTIDAD are concatenated as they are.
                    sql = sql & "INSERT INTO DESGLOSEBILLETEDET(CODDESGLOSE, CODMONEDA, CODBILLETE, CANTIDAD, IMPORTE)  VALUES (" & CodDesglose & " , " & codmoneda & ", " & dtBilletes.Rows(fila)("CODBILLETE") & ",  " & dtBilletes.Rows(fila)("CANTIDAD") & ", @VALOR" & fila & "  )"
                    cmd.Parameters.AddWithValue("@VALOR" & fila, Valor)
                Next
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Else
                ' With no banknote rows, any existing breakdown is removed, detail rows before the
                ' header. The third DELETE finds its row by reading the code back from the same
                ' table. When the credit has no breakdown, all three delete nothing. No parameters
                ' have been added since the last Clear.
                sql = " DELETE FROM DESGLOSEBILLETEDET WHERE CODDESGLOSE = (SELECT CODDESGLOSE FROM DESGLOSEBILLETE WHERE CODCREDITO = " & CodCredito & ") DELETE FROM DESGLOSEBILLETEDETALLE WHERE CODDESGLOSE = (SELECT CODDESGLOSE FROM DESGLOSEBILLETE WHERE CODCREDITO = " & CodCredito & ") DELETE FROM DESGLOSEBILLETE WHERE CODDESGLOSE = (SELECT CODDESGLOSE FROM DESGLOSEBILLETE WHERE CODCREDITO = " & CodCredito & ") "
                cmd.CommandText = sql

                cmd.ExecuteNonQuery()
            End If

            ' Same audit entry as Insertar, but with the third flag set.
            auditoria.InsertarMovimiento("Depósitos", sentfuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codsucursal, codempresa), "Tipo Crédito = " & sentfuncion.Descripcion_Tabla("DESTIPOCREDITO", "TIPOCREDITO", "CODTIPOCREDITO", codtipocredito, codempresa) & " Detalle = " & detalle, "" & numdeposito & " Cuenta = " & numcuenta & " Banco = " & sentfuncion.Descripcion_Tabla("DESBANCO", "BANCO", "CODBANCO", codbanco, codempresa), sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), cotizacion1, cotizacion2, fecha, fecha, "", "Importe Cheque = " & importe & " Importe efectivo = " & efectivo, 0, 0, 1, 0, codusuario, codempresa, cmd)


            myTrans.Commit()
            Return True
        Catch ex As Exception
            ' Shows only ex.Message, where the other methods show the full ex.ToString.
            MsgBox(ex.Message)
            Try
                myTrans.Rollback("CreditosModificar")
            Catch ex2 As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False

        Finally

            ABD.Cerrar(cnn)

        End Try
    End Function

    ''' <summary>
    ''' Returns every deposit code of the company with its bank's NUMBANCO, skipping deposits whose
    ''' trimmed account number is '99'. A deposit is listed only if its CODBANCO matches a BANCO
    ''' row. There is no Catch, so query errors reach the caller after ABD.Cerrar has run.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal cod_empresa As Long) As DataSet
        cnn = New SqlConnection
        Dim ABD As New BD.ABD
        cnn = ABD.Abrir
        da = New SqlDataAdapter
        sql = ""
        sql = "SELECT RTRIM(C.CODCREDITO) AS CODCREDITO, C.CODBANCO, RTRIM(B.NUMBANCO) AS NUMBANCO " &
                    " FROM CREDITOS C, BANCO B " &
                    " WHERE C.CODEMPRESA = " & cod_empresa & " " &
                    " AND C.CODBANCO = B.CODBANCO " &
                    " AND RTRIM(C.NUMCUENTA) <> '99' "
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            ABD.Cerrar(cnn)
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Loads one deposit by code for one company, joining five tables with comma syntax. A deposit
    ''' missing a matching row in any of them, such as an account absent from CuentaBancaria, yields
    ''' an empty table. The bank columns from B come from the account's bank via CB.CODBANCO.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As String, ByVal codigo_empresa As Long) As DataSet
        cnn = New SqlConnection
        Dim ABD As New BD.ABD
        cnn = ABD.Abrir
        da = New SqlDataAdapter
        sql = ""
        ' Two output columns are both named CODBANCO (C.CODBANCO and B.CODBANCO); the adapter
        ' keeps both and names the second CODBANCO1. Style 103 formats dates as dd/mm/yyyy, and
        ' null reconciliation or sale dates come back as ''.
        sql = "SELECT rtrim(C.DETALLE) AS DETALLE, rtrim(C.CODBANCO) AS CODBANCO, RTRIM(B.NUMBANCO) AS NUMBANCO, rtrim(C.NUMCUENTA) AS NUMCUENTA, rtrim(CB.DESCRIPCION)AS DESCRIPCION, rtrim(M.CODMONEDA) AS CODMONEDA, rtrim(M.DESMONEDA) AS DESMONEDA, rtrim(M.NUMMONEDA) AS NUMMONEDA, " &
                                " rtrim(C.CODTIPOCREDITO) as CODTIPOCREDITO, rtrim(TC.DESTIPOCREDITO) AS DESTIPOCREDITO, rtrim(TC.NUMTIPOCREDITO) AS NUMTIPOCREDITO, rtrim(C.NUMDEPOSITO) as NUMDEPOSITO, rtrim(B.CODBANCO) AS CODBANCO, " &
                                " rtrim(B.DESBANCO) AS DESBANCO, CONVERT(VARCHAR(10),C.FECHA,103) AS FECHA, rtrim(C.NUMCEDULA) AS NUMCEDULA, (C.IMPORTE) AS IMPORTE, (C.EFECTIVO) AS EFECTIVO, " &
                                " (C.COTIZACION1) AS COTIZACION1, (C.COTIZACION2) AS COTIZACION2, isnull(CONVERT(VARCHAR(10),C.FECHACONCILIACION,103),'') AS FECHACONCILIACION, isnull(CONVERT(VARCHAR(10),C.FECHAVENTA,103),'') AS FECHAVENTA " &
                                " FROM Creditos C, TipoCredito TC, CuentaBancaria CB, Moneda M, Banco B " &
                                " WHERE CodCredito = @CODCREDITO AND C.CODEMPRESA = " & codigo_empresa & " AND C.CODtipocredito = TC.CODTipoCredito " &
                                " AND C.CODMONEDA = M.CODMONEDA AND C.NUMCUENTA = CB.NUMCUENTA AND CB.CODBANCO = B.CODBANCO"
        da = New SqlDataAdapter(sql, cnn)
        da.SelectCommand.Parameters.AddWithValue("@CODCREDITO", If(codigo_de_busqueda, ""))
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            ABD.Cerrar(cnn)
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Lists the company's deposits that have no reconciliation date, each with CONCILIADO set to
    ''' 0. The currency shown is the account's (CB.CODMONEDA), not the deposit's. On error a message
    ''' box appears and the table returned may be empty.
    ''' </summary>
    Public Function DsConciliar(ByVal condicion As String, ByVal codempresa As Long) As DataTable
        dtCodigo = New DataTable
        dtCodigo.Rows.Clear()
        Dim ABD As New BD.ABD
        cnn = ABD.Abrir
        sql = ""

        ' condicion is appended right after "FECHACONCILIACION IS NULL". It must therefore be
        ' empty or begin with a connector such as AND, and may use the aliases C, CB, TC, B and M.
        sql = " SELECT C.CODCREDITO AS CODCREDITO, RTRIM(B.DESBANCO) AS BANCO, " &
        " RTRIM(TC.DESTIPOCREDITO) AS TIPOCREDITO,  C.NUMDEPOSITO AS NUMDEPOSITO, CONVERT(VARCHAR(10),C.FECHA,103) AS FECHA, " &
        " C.IMPORTE AS IMPORTECHEQUE, C.EFECTIVO AS IMPORTEEFECTIVO, " &
        " RTRIM(C.DETALLE) AS DETALLE, RTRIM(M.DESMONEDA) AS MONEDA, 0 AS CONCILIADO " &
        " FROM CREDITOS C " &
        " INNER JOIN CUENTABANCARIA CB ON C.NUMCUENTA = CB.NUMCUENTA " &
        " INNER JOIN TIPOCREDITO TC ON C.CODTIPOCREDITO = TC.CODTIPOCREDITO " &
        " INNER JOIN BANCO B ON C.CODBANCO = B.CODBANCO " &
        " INNER JOIN MONEDA M ON CB.CODMONEDA = M.CODMONEDA " &
        " WHERE C.CODEMPRESA = " & codempresa & " AND FECHACONCILIACION IS NULL " & condicion & " "

        Try
            cmd = New SqlCommand(sql, cnn)
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception
            MsgBox(ex.ToString())
        Finally
            ABD.Cerrar(cnn)
        End Try

        Return dtCodigo
    End Function

    ''' <summary>
    ''' Sets the reconciliation date on each row of detail whose CONCILIAR is True. detail needs the
    ''' columns CONCILIAR, CODCREDITO and FECHACONCILIACION1. Each row's date comes from its own
    ''' FECHACONCILIACION1 cell; fecha appears only in the audit text.
    ''' </summary>
    Public Function Conciliar(ByVal fecha As String, ByVal detalle As DataTable, ByVal banco As String, ByVal cuenta As String, ByVal hastafecha As String, codUsuario As Long, codEmpresa As Long) As Boolean
        Dim ABD As New BD.ABD
        cnn = ABD.Abrir
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ConciliarDepositos")

        cmd = New SqlCommand
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try

            Dim totalConciliado As Integer = 0
            sql = ""
            cmd.Parameters.Clear()
            For i = 0 To detalle.Rows.Count - 1 Step 1

                If detalle.Rows(i)("CONCILIAR") = True Then
                    ' For example, with rows 0 and 2 marked, the batch holds two UPDATEs using
                    ' @FECHACONCILIACION0 and @FECHACONCILIACION2, and totalConciliado ends at 2.
                    ' CODCREDITO is concatenated from the cell.
                    sql = sql & "UPDATE CREDITOS " & _
                    " SET FECHACONCILIACION = @FECHACONCILIACION" & i & " " & _
                    " WHERE CODCREDITO = " & detalle.Rows(i)("CODCREDITO") & " " & _
                    " AND CODEMPRESA = " & codEmpresa & " "
                    cmd.Parameters.AddWithValue("@FECHACONCILIACION" & i, CStr(detalle.Rows(i)("FECHACONCILIACION1")))
                    totalConciliado += 1
                End If

            Next
            ' When no row is marked, sql stays empty. Executing an empty CommandText throws
            ' InvalidOperationException, so the method shows the error, rolls back and returns
            ' False without writing an audit entry.
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' The audit receives the number of rows updated, followed by the flags 1, 0, 0.
            auditoria.InsertarMovimiento("Conciliación de Depósitos", "", "Banco = " & banco & " Cuenta = " & cuenta, "", "", "", "", "Hasta Fecha = " & hastafecha, "Fecha Conciliación = " & fecha, "", "", totalConciliado, 1, 0, 0, codUsuario, codEmpresa, cmd)

            myTrans.Commit()
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString())
            Try
                myTrans.Rollback("ConciliarDepositos")
            Catch
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False

        Finally

            ABD.Cerrar(cnn)

        End Try
    End Function

    ''' <summary>
    ''' Mirror of DsConciliar for deposits that already have a reconciliation date, which it also
    ''' returns as dd/mm/yyyy. condicion follows the same rule: empty, or starting with a connector
    ''' such as AND.
    ''' </summary>
    Public Function DsDesconciliar(ByVal condicion As String, ByVal codempresa As Long) As DataTable
        dtCodigoD = New DataTable
        dtCodigoD.Rows.Clear()
        Dim ABD As New BD.ABD
        cnn = ABD.Abrir
        sql = ""

        sql = " SELECT C.CODCREDITO AS CODCREDITO, RTRIM(B.DESBANCO) AS BANCO, " &
        " RTRIM(TC.DESTIPOCREDITO) AS TIPOCREDITO,  C.NUMDEPOSITO AS NUMDEPOSITO, CONVERT(VARCHAR(10),C.FECHA,103) AS FECHA, " &
        " C.IMPORTE AS IMPORTECHEQUE, C.EFECTIVO AS IMPORTEEFECTIVO, " &
        " RTRIM(C.DETALLE) AS DETALLE, RTRIM(M.DESMONEDA) AS MONEDA, 0 AS CONCILIADO, " &
        " CONVERT(VARCHAR(10), FECHACONCILIACION, 103) AS FECHACONCILIACION" &
        " FROM CREDITOS C " &
        " INNER JOIN CUENTABANCARIA CB ON C.NUMCUENTA = CB.NUMCUENTA " &
        " INNER JOIN TIPOCREDITO TC ON C.CODTIPOCREDITO = TC.CODTIPOCREDITO " &
        " INNER JOIN BANCO B ON C.CODBANCO = B.CODBANCO " &
        " INNER JOIN MONEDA M ON CB.CODMONEDA = M.CODMONEDA " &
        " WHERE C.CODEMPRESA = " & codempresa & " AND FECHACONCILIACION IS NOT NULL " & condicion & " "

        Try
            cmd = New SqlCommand(sql, cnn)
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigoD)
        Catch ex As Exception
            MsgBox(ex.ToString())
        Finally
            ABD.Cerrar(cnn)
        End Try

        Return dtCodigoD
    End Function

    ''' <summary>
    ''' Clears FECHACONCILIACION for each row of detail whose CONCILIAR is True. No parameters are
    ''' needed because the value is NULL. As in Conciliar, an unmarked table leaves the batch empty
    ''' and the method returns False. totalConciliado counts the rows cleared.
    ''' </summary>
    Public Function Desconciliar(ByVal detalle As DataTable, ByVal banco As String, ByVal cuenta As String, ByVal hastafecha As String, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean
        Dim ABD As New BD.ABD
        cnn = ABD.Abrir
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "DesconciliarDepositos")

        cmd = New SqlCommand
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try

            Dim totalConciliado As Integer = 0

            sql = ""
            For i = 0 To detalle.Rows.Count - 1 Step 1
                If detalle.Rows(i)("CONCILIAR") = True Then
                    sql = sql & "UPDATE CREDITOS " & _
                    " SET FECHACONCILIACION = NULL " & _
                    " WHERE CODCREDITO = " & detalle.Rows(i)("CODCREDITO") & " " & _
                    " AND CODEMPRESA = " & codEmpresa & " "
                    totalConciliado += 1
                End If
            Next
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            auditoria.InsertarMovimiento("Desconciliación de Depósitos", "", "Banco = " & banco & " Cuenta = " & cuenta, "", "", "", "", "Hasta Fecha = " & hastafecha, "", "", "", totalConciliado, 1, 0, 0, codUsuario, codEmpresa, cmd)

            myTrans.Commit()

            Return True
        Catch ex As Exception
            MsgBox(ex.ToString())
            Try
                myTrans.Rollback("DesconciliarDepositos")
            Catch
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False

        Finally

            ABD.Cerrar(cnn)

        End Try
    End Function

    ''' <summary>
    ''' Lists the cheques linked to a deposit. CODCHEQUE is 1 for rows from CHEQUERECIBIDO and 2 for
    ''' rows from CAJACHEQUESRECIBIDOS. The link goes through CREDITOSCHEQUE by bank and number, not
    ''' through the cheque tables' own CODCREDITO. UNION ALL keeps both rows when the same bank and
    ''' number exist in both tables.
    ''' </summary>
    Public Function DsRecorrerCheque(ByVal CodCredito As Long) As DataTable
        dtCheques.Rows.Clear()
        Dim ABD As New BD.ABD
        cnn = ABD.Abrir
        sql = ""

        sql = " SELECT 1 AS CODCHEQUE, CHR.CODBANCO AS CODBANCO, " &
              " RTRIM(B.DESBANCO) AS DESBANCO, " &
              " RTRIM(CHR.NUMCHEQUE) AS NUMCHEQUE, RTRIM(CHR.LIBRADOR) AS LIBRADOR, " &
              " CONVERT(VARCHAR, CHR.FECHAVCTO, 103) AS VENCIMIENTO, " &
              " CHR.IMPORTE AS IMPORTE " &
              " FROM CHEQUERECIBIDO CHR " &
              " INNER JOIN BANCO B ON CHR.CODBANCO = B.CODBANCO " &
              " INNER JOIN CREDITOSCHEQUE CRE ON CHR.NUMCHEQUE = CRE.NUMCHEQUE AND CHR.CODBANCO = CRE.CODBANCO " &
              " WHERE CRE.CODCREDITO = " & CodCredito & " " &
              " UNION ALL " &
              " SELECT 2 AS CODCHEQUE, CHR.CODBANCO AS CODBANCO, " &
              " RTRIM(B.DESBANCO) AS DESBANCO, " &
              " RTRIM(CHR.NUMCHEQUE) AS NUMCHEQUE, RTRIM(CHR.LIBRADOR) AS LIBRADOR, " &
              " CONVERT(VARCHAR, CHR.FECHAVCTO, 103) AS VENCIMIENTO, " &
              " CHR.IMPORTE AS IMPORTE " &
              " FROM CAJACHEQUESRECIBIDOS CHR " &
              " INNER JOIN CREDITOSCHEQUE CRE ON CHR.NUMCHEQUE = CRE.NUMCHEQUE AND CHR.CODBANCO = CRE.CODBANCO " &
              " INNER JOIN BANCO B ON CHR.CODBANCO = B.CODBANCO " &
              " WHERE CRE.CODCREDITO = " & CodCredito & " "


        Try
            cmd = New SqlCommand(sql, cnn)
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCheques)
        Catch ex As Exception
            MsgBox(ex.ToString())
        Finally
            ABD.Cerrar(cnn)
        End Try

        Return dtCheques
    End Function


    ''' <summary>
    ''' Looks up one cheque by bank and number in both cheque tables. A row is returned when its
    ''' state's NUMESTADO is '0' and no CREDITOSCHEQUE row has the same bank and number, or when
    ''' NUMESTADO is '2' regardless of links. The stored number is trimmed before comparing, but
    ''' numCheque is not.
    ''' </summary>
    Public Function DsRecorrerDatosCheque(ByVal CodBanco As Long, ByVal numCheque As String) As DataTable
        dtDatosCheque.Rows.Clear()
        Dim ABD As New BD.ABD
        cnn = ABD.Abrir
        sql = ""

        sql = " SELECT 1 AS CODCHEQUE, CHR.CODBANCO AS CODBANCO, " &
              " RTRIM(B.DESBANCO) AS DESBANCO, " &
              " RTRIM(CHR.NUMCHEQUE) AS NUMCHEQUE, RTRIM(CHR.LIBRADOR) AS LIBRADOR, " &
              " CONVERT(VARCHAR, CHR.FECHAVCTO, 103) AS VENCIMIENTO, " &
              " CHR.IMPORTE AS IMPORTE " &
              " FROM CHEQUERECIBIDO CHR " &
              " INNER JOIN BANCO B ON CHR.CODBANCO = B.CODBANCO " &
              " INNER JOIN ESTADOCHEQUE ECH ON CHR.CODESTADO = ECH.CODESTADO " &
              " WHERE RTRIM(CHR.NUMCHEQUE) = @NUMCHEQUE AND CHR.CODBANCO = " & CodBanco & "  " &
              " AND ((ECH.NUMESTADO = '0' AND CHR.NUMCHEQUE NOT IN (SELECT CH.NUMCHEQUE FROM CREDITOSCHEQUE CH " &
              " WHERE CHR.CODBANCO = CH.CODBANCO AND CHR.NUMCHEQUE = CH.NUMCHEQUE)) OR ECH.NUMESTADO = '2') " &
              " UNION ALL " &
              " SELECT 2 AS CODCHEQUE, CHR.CODBANCO AS CODBANCO, " &
              " RTRIM(B.DESBANCO) AS DESBANCO, " &
              " RTRIM(CHR.NUMCHEQUE) AS NUMCHEQUE, RTRIM(CHR.LIBRADOR) AS LIBRADOR, " &
              " CONVERT(VARCHAR, CHR.FECHAVCTO, 103) AS VENCIMIENTO, " &
              " CHR.IMPORTE AS IMPORTE " &
              " FROM CAJACHEQUESRECIBIDOS CHR " &
              " INNER JOIN BANCO B ON CHR.CODBANCO = B.CODBANCO " &
              " INNER JOIN ESTADOCHEQUE ECH ON CHR.CODESTADO = ECH.CODESTADO " &
              " WHERE RTRIM(CHR.NUMCHEQUE) =  @NUMCHEQUE AND CHR.CODBANCO = " & CodBanco & " " &
              " AND ((ECH.NUMESTADO = '0' AND CHR.NUMCHEQUE NOT IN (SELECT CH.NUMCHEQUE FROM CREDITOSCHEQUE CH " &
              " WHERE CHR.CODBANCO = CH.CODBANCO AND CHR.NUMCHEQUE = CH.NUMCHEQUE)) OR ECH.NUMESTADO = '2') "

        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@NUMCHEQUE", If(numCheque, ""))
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDatosCheque)
        Catch ex As Exception
            MsgBox(ex.ToString())
        Finally
            ABD.Cerrar(cnn)
        End Try

        Return dtDatosCheque
    End Function


    ''' <summary>
    ''' Lists the company's cheques that pass the same state and link test as DsRecorrerDatosCheque.
    ''' condiciones is appended after the closing parenthesis of that test in both branches, so it
    ''' is ANDed with the whole filter. It must be empty or start with a connector, and must work
    ''' against the aliases CHR, B and ECH in both tables.
    ''' </summary>
    Public Function DsRecorrerDatosChequeSinDepositar(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dtDatosCheque.Rows.Clear()
        Dim ABD As New BD.ABD
        cnn = ABD.Abrir
        sql = ""

        sql = " SELECT 1 AS CODCHEQUE, CHR.CODBANCO AS CODBANCO, " &
              " RTRIM(B.DESBANCO) AS DESBANCO, " &
              " RTRIM(CHR.NUMCHEQUE) AS NUMCHEQUE, RTRIM(CHR.LIBRADOR) AS LIBRADOR, " &
              " CONVERT(VARCHAR, CHR.FECHAVCTO, 103) AS VENCIMIENTO, " &
              " CHR.IMPORTE AS IMPORTE " &
              " FROM CHEQUERECIBIDO CHR " &
              " INNER JOIN BANCO B ON CHR.CODBANCO = B.CODBANCO " &
              " INNER JOIN ESTADOCHEQUE ECH ON CHR.CODESTADO = ECH.CODESTADO " &
              " WHERE CHR.CODEMPRESA = " & codEmpresa & " " &
              " AND ((ECH.NUMESTADO = '0' AND CHR.NUMCHEQUE NOT IN (SELECT CH.NUMCHEQUE FROM CREDITOSCHEQUE CH " &
              " WHERE CHR.CODBANCO = CH.CODBANCO AND CHR.NUMCHEQUE = CH.NUMCHEQUE)) OR ECH.NUMESTADO = '2') " & condiciones & " " &
              " UNION ALL " &
              " SELECT 2 AS CODCHEQUE, CHR.CODBANCO AS CODBANCO, " &
              " RTRIM(B.DESBANCO) AS DESBANCO, " &
              " RTRIM(CHR.NUMCHEQUE) AS NUMCHEQUE, RTRIM(CHR.LIBRADOR) AS LIBRADOR, " &
              " CONVERT(VARCHAR, CHR.FECHAVCTO, 103) AS VENCIMIENTO, " &
              " CHR.IMPORTE AS IMPORTE " &
              " FROM CAJACHEQUESRECIBIDOS CHR " &
              " INNER JOIN BANCO B ON CHR.CODBANCO = B.CODBANCO " &
              " INNER JOIN ESTADOCHEQUE ECH ON CHR.CODESTADO = ECH.CODESTADO " &
              " WHERE CHR.CODEMPRESA = " & codEmpresa & " " &
              " AND ((ECH.NUMESTADO = '0' AND CHR.NUMCHEQUE NOT IN (SELECT CH.NUMCHEQUE FROM CREDITOSCHEQUE CH " &
              " WHERE CHR.CODBANCO = CH.CODBANCO AND CHR.NUMCHEQUE = CH.NUMCHEQUE)) OR ECH.NUMESTADO = '2') " & condiciones & " "

        Try
            cmd = New SqlCommand(sql, cnn)
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDatosCheque)
        Catch ex As Exception
            MsgBox(ex.ToString())
        Finally
            ABD.Cerrar(cnn)
        End Try

        Return dtDatosCheque
    End Function

    ''' <summary>
    ''' Loads a deposit's banknote rows, largest denomination first. VALOR is the unit amount and
    ''' IMPORTE is the line total; for example, 3 notes of 100000 give 300000. Only rows whose
    ''' CODMONEDA matches the breakdown's cash row are included. The CODDESGLOSE column is what
    ''' Modificar checks in the first row.
    ''' </summary>
    Public Function DsRecorrerBilletes(ByVal CodCredito As Long) As DataTable
        dtBilletes.Rows.Clear()
        Dim ABD As New BD.ABD
        cnn = ABD.Abrir
        sql = ""

        sql = " SELECT DD.CODDESGLOSE AS CODDESGLOSE, DD.CODBILLETE AS CODBILLETE, RTRIM(B.DESBILLETE) AS BILLETE, " &
              " DD.CANTIDAD AS CANTIDAD, DD.IMPORTE AS VALOR, DD.IMPORTE * DD.CANTIDAD AS IMPORTE " &
              " FROM DESGLOSEBILLETEDET DD " &
              " INNER JOIN DESGLOSEBILLETEDETALLE DB ON DD.CODDESGLOSE = DB.CODDESGLOSE AND DD.CODMONEDA = DB.CODMONEDA " &
              " INNER JOIN DESGLOSEBILLETE D ON D.CODDESGLOSE = DB.CODDESGLOSE " &
              " INNER JOIN BILLETES B ON DD.CODBILLETE = B.CODBILLETE " &
              " WHERE D.CODCREDITO = " & CodCredito & " " &
              " ORDER BY DD.IMPORTE DESC "

        Try
            cmd = New SqlCommand(sql, cnn)
            da = New SqlDataAdapter(cmd)
            da.Fill(dtBilletes)
        Catch ex As Exception
            MsgBox(ex.ToString())
        Finally
            ABD.Cerrar(cnn)
        End Try

        Return dtBilletes
    End Function

End Class
