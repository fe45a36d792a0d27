''' <summary>
''' Records cash receipts for invoice payments in SQL Server, removes them, and reads them back for
''' display. Insertar writes a CAJAINGRESOS header and then, in the same transaction and under the
''' new CODINGRESO, writes the paid invoices, delivery settlement marks, payment lines, cheques,
''' card rows with their bank and credit records, credit notes and an audit entry. Eliminar deletes
''' those rows with the header last and reverses the delivery marks. Cheque, card and credit-note
''' rows take their amount, currency and quotes from the payment-line row that shares their Linea
''' value. Amount strings from the DataTables arrive in es-PY form and are turned into invariant
''' decimal text before ValorNumerico parses them. Each public method opens its own connection
''' through ser and keeps it, with the transaction and SQL text, in instance fields that the next
''' call overwrites.
''' </summary>
Public Class CobroFacturas
    ''' <summary>
    ''' Every method gets its connection from Abrir and closes it through Cerrar, or, for the reader
    ''' methods on success, by closing the returned reader.
    ''' </summary>
    Dim ser As New BD.ABD
    Dim auditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' funciones and max are two instances of the same helper type. Between them they supply the
    ''' lookups by key (invoice numbers, branch, cash box and currency descriptions), the next free
    ''' keys and the credit-note voucher type.
    ''' </summary>
    Dim funciones As New Funcion.Funcion
    Dim max As New Funcion.Funcion
    Dim creditos As New SentCreditos.SentCreditos


    ''' <summary>
    ''' These fields are instance state shared by all methods; each call reassigns sql, myTrans and
    ''' cnn, so they only ever describe the latest operation.
    ''' </summary>
    Dim sql As String
    Dim myTrans As SqlClient.SqlTransaction
    Dim cmd As SqlClient.SqlCommand
    Dim ds As DataSet
    Dim dr As SqlClient.SqlDataReader
    Dim da As SqlClient.SqlDataAdapter

    Private cnn As SqlClient.SqlConnection

    Dim strFecha As String

    Dim formato As New System.Globalization.CultureInfo("es-PY", True)
    Dim fecha As Date
    Dim b As Date

    ''' <summary>
    ''' Scratch strings that each payment loop in Insertar refills row by row, and that Eliminar
    ''' reuses for its amount total.
    ''' </summary>
    Dim strCotizacion1 As String
    Dim strCotizacion2 As String
    Dim strImporte As String

    ''' <summary>
    ''' Returns True only after Commit. On any failure inside the Try it rolls back, shows the
    ''' message and returns False. cotizacion1, cotizacion2 and vuelto go straight to ValorNumerico
    ''' without the separator swap used on the table cells, so they must already be invariant text
    ''' such as "7300.5"; "7.300,50" would throw and abort the receipt.
    ''' </summary>
    Public Function Insertar(ByVal fechaIngreso As String, ByVal codMoneda As Long,
                             ByVal cotizacion1 As String, ByVal cotizacion2 As String,
                             ByVal vuelto As String,
                             ByRef dtFacturasCobradas As DataTable,
                             ByRef dtFormaCobro As DataTable,
                             ByRef dtCheque As DataTable,
                             ByVal dtTarjeta As DataTable,
                             ByVal dtNotaCredito As DataTable,
                             ByVal numCaja As Long, ByVal codSucursal As Long, ByVal codUsuario As Long,
                             ByVal codEmpresa As Long, ByVal comproplanilla As String, ByVal nroplanilla As String, ByVal codcobrador As Long,
                             ByVal Comision As Decimal,
                             ByVal Ivacomision As Decimal,
                             ByVal Renta As Decimal,
                             ByVal IvaRenta As Decimal, ByVal Dec As Long, ByVal Mcodbanco As Long, ByVal Mcuenta As String) As Boolean

        Dim cmd As New SqlClient.SqlCommand

        ' The new key is read through MaximoMas1 on this connection before the transaction starts.
        ' Abrir and this lookup sit outside the Try, so their exceptions reach the caller without
        ' a message, rollback or Cerrar.
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        Dim codIngreso As Long = max.MaximoMas1("CODINGRESO", "CAJAINGRESOS", cnn)

        'Abre la transaccion
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarIngreso")

        ' Every statement below runs through this one command. It must carry the transaction,
        ' because SqlClient refuses to execute a command on a connection that has a pending local
        ' transaction unless that transaction is assigned.
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        ' An empty or "0" plan number means no plan, so both plan fields get the "NULL" marker,
        ' and the parameters below turn the marker into DBNull. A literal "NULL" from the caller
        ' is treated the same way. A real plan number with an empty comproplanilla stores the
        ' empty string.
        If nroplanilla = "" Or nroplanilla = "0" Then
            nroplanilla = "NULL"
            comproplanilla = "NULL"
        End If


        Try
            ' The single command is reused by every insert and parameter names such as
            ' @COTIZACION1 recur, so the collection is emptied before each statement.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@COTIZACION1", ValorNumerico(cotizacion1))
            cmd.Parameters.AddWithValue("@COTIZACION2", ValorNumerico(cotizacion2))
            cmd.Parameters.AddWithValue("@VUELTO", ValorNumerico(vuelto))
            cmd.Parameters.AddWithValue("@FECINGRESO", fechaIngreso)
            cmd.Parameters.AddWithValue("@CODCOMPROBANTEPLA", If(comproplanilla = "NULL", CObj(DBNull.Value), CObj(comproplanilla)))
            cmd.Parameters.AddWithValue("@NUMEROPLANILLA", If(nroplanilla = "NULL", CObj(DBNull.Value), CObj(nroplanilla)))
            sql = ""
            ' Numeric keys are concatenated into the text, while dates, quotes and plan fields go
            ' as parameters. TIPOINGRESO 0 is the type DsRecorrerCodigo lists, and FECGRA takes
            ' the server's clock.
            sql = "INSERT INTO CAJAINGRESOS(" &
                "CODINGRESO, TIPOINGRESO, CODUSUARIO, CODEMPRESA, NUMCAJA, CODMONEDA, COTIZACION1, COTIZACION2, VUELTO, " &
                "FECINGRESO, FECGRA, OBSERVACION, CODCOMPROBANTEPLA, NUMEROPLANILLA, CODCOBRADOR" &
                ") " &
                "VALUES(" &
                CStr(codIngreso) & ", 0, " & CStr(codUsuario) & ", " & CStr(codEmpresa) & ", " &
                CStr(numCaja) & ", " & CStr(codMoneda) & ", @COTIZACION1, " &
                "@COTIZACION2, @VUELTO, " &
                "@FECINGRESO, GETDATE(), '', " &
                "@CODCOMPROBANTEPLA, @NUMEROPLANILLA, " & codcobrador & ")"
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' Carga las facturas de Venta Cobradas
            Dim facturas As String = ""
            Dim nroFactura As String = ""
            ' Links each invoice to the receipt and builds the audit text "N1 - N2 - ..." from
            ' each NUMVENTA looked up by CODVENTA. With no invoice rows, facturas stays empty.
            For c As Integer = 0 To dtFacturasCobradas.Rows.Count - 1
                nroFactura = funciones.Descripcion_Tabla("NUMVENTA", "VENTAS", "CODVENTA", dtFacturasCobradas.Rows(c).Item("CODVENTA"), codEmpresa)
                If c = 0 Then
                    facturas = nroFactura
                Else
                    facturas = facturas & " - " & nroFactura
                End If
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CODVENTA", dtFacturasCobradas.Rows(c).Item("CodVenta"))
                sql = ""
                sql = "INSERT INTO CAJAFACTURASCOBRADAS(CODINGRESO, CODVENTA) VALUES(" & CStr(codIngreso) & ", @CODVENTA)"
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next

            ' A second pass over the same invoices. A row with a nonzero CODENVIO marks that
            ' delivery's line for the invoice as settled, stamped with the server time. CODENVIO
            ' must not be DBNull, because converting it to Integer would throw and roll back the
            ' whole receipt.
            For i As Integer = 0 To dtFacturasCobradas.Rows.Count - 1
                Dim CODIGOENVIO As Integer = dtFacturasCobradas.Rows(i).Item("CODENVIO")

                If CODIGOENVIO <> 0 Then
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@CODVENTA", dtFacturasCobradas.Rows(i).Item("CODVENTA"))
                    sql = ""
                    sql = "UPDATE ENVIOSDETALLE SET RENDICION = 1 ,FECHARENDICION = GETDATE() WHERE CODENVIO = " & CODIGOENVIO & " AND CODVENTA=  @CODVENTA "

                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                End If

            Next

            ' Sum of every payment line, sent to the audit as the receipt total.
            Dim totalformacobro As Decimal = 0
            ' Carga las formas de cobro del Ingreso
            For i As Integer = 0 To dtFormaCobro.Rows.Count - 1
                ' The cells are assigned to Strings, so a DBNull quote or amount throws here.
                strCotizacion1 = dtFormaCobro.Rows(i).Item("Cotizacion1")
                strCotizacion2 = dtFormaCobro.Rows(i).Item("Cotizacion2")
                strImporte = dtFormaCobro.Rows(i).Item("ImporteFormaCobro")

                ' The cell text "1.250.000,50" becomes "1250000.50": dropping the dots first
                ' removes the thousands separators, and then the comma becomes the decimal point.
                ' In the other order the result would be "125000050".
                strCotizacion1 = strCotizacion1.Replace(".", "")
                strCotizacion1 = strCotizacion1.Replace(",", ".")
                strCotizacion2 = strCotizacion2.Replace(".", "")
                strCotizacion2 = strCotizacion2.Replace(",", ".")
                strImporte = strImporte.Replace(".", "")
                strImporte = strImporte.Replace(",", ".")
                totalformacobro = totalformacobro + ValorNumerico(strImporte)
                cmd.Parameters.Clear()
                ' Linea becomes CODFORMACOBRO, and the cheque, card and credit-note rows point
                ' back to this line through the same value.
                cmd.Parameters.AddWithValue("@CODFORMACOBRO", dtFormaCobro.Rows(i).Item("Linea"))
                cmd.Parameters.AddWithValue("@CODFORCOBRO", dtFormaCobro.Rows(i).Item("CodForCobro"))
                cmd.Parameters.AddWithValue("@CODMONEDA", dtFormaCobro.Rows(i).Item("CodMoneda"))
                cmd.Parameters.AddWithValue("@COTIZACION1", ValorNumerico(strCotizacion1))
                cmd.Parameters.AddWithValue("@COTIZACION2", ValorNumerico(strCotizacion2))
                cmd.Parameters.AddWithValue("@IMPORTE", ValorNumerico(strImporte))
                sql = ""
                sql = "INSERT INTO CAJAFORMACOBRO(" &
                    "CODFORMACOBRO, CODINGRESO, CODFORCOBRO, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE" &
                    ") " &
                    "VALUES(" &
                    "@CODFORMACOBRO, " & CStr(codIngreso) & ", " &
                    "@CODFORCOBRO, " &
                    "@CODMONEDA, @COTIZACION1, " &
                    "@COTIZACION2, @IMPORTE)"
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next

            ' Carga los cheques de la forma de Cobro
            Dim codigoFormaCobro As Integer
            Dim dr As DataRow
            Dim codigoForCobro As String
            For i As Integer = 0 To dtCheque.Rows.Count - 1
                ' Rows.Find searches dtFormaCobro's primary key, so that table needs a key holding
                ' the Linea values. A cheque whose Linea has no payment line leaves dr as Nothing;
                ' the next read then throws and everything is rolled back.
                codigoFormaCobro = dtCheque.Rows(i).Item("Linea")
                dr = dtFormaCobro.Rows.Find(codigoFormaCobro)
                ' Amount, quotes and currency are taken from the linked payment line, not from the
                ' cheque row.
                strCotizacion1 = dr("Cotizacion1")
                strCotizacion2 = dr("Cotizacion2")
                strImporte = dr("ImporteFormaCobro")
                codigoForCobro = dr("CodForCobro")

                strCotizacion1 = strCotizacion1.Replace(".", "")
                strCotizacion1 = strCotizacion1.Replace(",", ".")
                strCotizacion2 = strCotizacion2.Replace(".", "")
                strCotizacion2 = strCotizacion2.Replace(",", ".")
                strImporte = strImporte.Replace(".", "")
                strImporte = strImporte.Replace(",", ".")
                sql = ""
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@LIBRADOR", Convert.ToString(dtCheque.Rows(i).Item("Librador")))
                cmd.Parameters.AddWithValue("@CODBANCO", dtCheque.Rows(i).Item("CodBanco"))
                cmd.Parameters.AddWithValue("@CODMONEDA", dr("CodMoneda"))
                cmd.Parameters.AddWithValue("@CODESTADO", dtCheque.Rows(i).Item("CodEstado"))
                cmd.Parameters.AddWithValue("@FECHAVCTO", Convert.ToString(dtCheque.Rows(i).Item("Vencimiento")))
                cmd.Parameters.AddWithValue("@IMPORTE", ValorNumerico(strImporte))
                cmd.Parameters.AddWithValue("@COTIZACION1", ValorNumerico(strCotizacion1))
                cmd.Parameters.AddWithValue("@COTIZACION2", ValorNumerico(strCotizacion2))
                ' For payment codes "15" and "7", the stored cheque number gets the receipt key
                ' appended: Numero "8821" in receipt 512 is saved as "8821512". The two INSERT
                ' texts are identical; only @NUMCHEQUE differs.
                If codigoForCobro = "15" Or codigoForCobro = "7" Then
                    cmd.Parameters.AddWithValue("@NUMCHEQUE", Convert.ToString(dtCheque.Rows(i).Item("Numero")) & CStr(codIngreso))
                    sql = "INSERT INTO CAJACHEQUESRECIBIDOS(" &
                    "CODFORMACOBRO, CODINGRESO, CODBANCO, NUMCHEQUE, CODMONEDA, CODSUCURSAL, CODESTADO, CODUSUARIO, CODEMPRESA, FECHAVCTO, IMPORTE, COTIZACION1, COTIZACION2, FECGRA, LIBRADOR" &
                    ") " &
                    "VALUES(" & codigoFormaCobro & ", " & CStr(codIngreso) & ", " &
                    "@CODBANCO, " &
                    "@NUMCHEQUE, @CODMONEDA, " &
                    codSucursal & ", @CODESTADO, " & codUsuario & ", " &
                    codEmpresa & ", @FECHAVCTO, @IMPORTE, " &
                    "@COTIZACION1, @COTIZACION2, GETDATE(), " &
                     "@LIBRADOR)"

                Else
                    cmd.Parameters.AddWithValue("@NUMCHEQUE", Convert.ToString(dtCheque.Rows(i).Item("Numero")))
                    sql = "INSERT INTO CAJACHEQUESRECIBIDOS(" &
                "CODFORMACOBRO, CODINGRESO, CODBANCO, NUMCHEQUE, CODMONEDA, CODSUCURSAL, CODESTADO, CODUSUARIO, CODEMPRESA, FECHAVCTO, IMPORTE, COTIZACION1, COTIZACION2, FECGRA, LIBRADOR" &
                ") " &
                "VALUES(" & codigoFormaCobro & ", " & CStr(codIngreso) & ", " &
                "@CODBANCO, " &
                "@NUMCHEQUE, @CODMONEDA, " &
                codSucursal & ", @CODESTADO, " & codUsuario & ", " &
                codEmpresa & ", @FECHAVCTO, @IMPORTE, " &
                "@COTIZACION1, @COTIZACION2, GETDATE(), " &
                "@LIBRADOR)"

                End If


                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next

            'insert creditos con tarjeta
            Dim cont As Object = 0
            ' Both next keys come from the current table maxima, read once before the loop and
            ' then advanced in memory. codcajatarjeta is a String, and "+ 1" adds numerically
            ' under loose typing, so "41" becomes "42".
            Dim nrocredito As Long = funciones.Maximo("codcredito", "Creditos") + 1
            Dim codcajatarjeta As String = max.Maximo("CODCAJATARJETABANCO", "CAJATARJETABANCO") + 1
            ' cont stays 0 until the first card row is written; after that, every row advances the
            ' keys before using them. Take rows of TIPO 1, 2, 2 with starting values K for the
            ' bank key and C for the credit key: they get bank keys K, K+1, K+2 and credit keys
            ' C+1, C+2. C itself is skipped because the first row set cont.
            For i As Integer = 0 To dtTarjeta.Rows.Count - 1
                codigoFormaCobro = dtTarjeta.Rows(i).Item("Linea")
                dr = dtFormaCobro.Rows.Find(codigoFormaCobro)
                strCotizacion1 = dr("Cotizacion1")
                strCotizacion2 = dr("Cotizacion2")
                strImporte = dr("ImporteFormaCobro")

                strCotizacion1 = strCotizacion1.Replace(".", "")
                strCotizacion1 = strCotizacion1.Replace(",", ".")
                strCotizacion2 = strCotizacion2.Replace(".", "")
                strCotizacion2 = strCotizacion2.Replace(",", ".")
                strImporte = strImporte.Replace(".", "")
                strImporte = strImporte.Replace(",", ".")

                cmd.Parameters.Clear()
                ' The same card number fills NUMTARJETA, the bank record's NUMBOLETA and, for
                ' credits, NUMDEPOSITO.
                cmd.Parameters.AddWithValue("@NUMERO", Convert.ToString(dtTarjeta.Rows(i).Item("Numero")))
                ' A Mcuenta of Nothing is sent as an empty string.
                cmd.Parameters.AddWithValue("@NUMCUENTA", If(Mcuenta, ""))
                cmd.Parameters.AddWithValue("@CODTARJETA", dtTarjeta.Rows(i).Item("CodTarjeta"))
                cmd.Parameters.AddWithValue("@CODMONEDA", dr("CodMoneda"))
                cmd.Parameters.AddWithValue("@IMPORTE", ValorNumerico(strImporte))
                cmd.Parameters.AddWithValue("@COTIZACION1", ValorNumerico(strCotizacion1))
                cmd.Parameters.AddWithValue("@COTIZACION2", ValorNumerico(strCotizacion2))
                cmd.Parameters.AddWithValue("@FECHA", fechaIngreso)
                cmd.Parameters.AddWithValue("@TIPO", dtTarjeta.Rows(i).Item("TIPO"))

                sql = ""
                ' Every card row gets a CAJATARJETAS line with ESTADO 0, whatever its TIPO; the
                ' branches below add the bank and credit records.
                sql = "INSERT CAJATARJETAS(" &
                      "CODFORMACOBRO, CODINGRESO, CODTARJETA, NUMTARJETA, IMPORTE, ESTADO, CODMONEDA, COTIZACION1, COTIZACION2" &
                      ") " &
                      "VALUES(" & codigoFormaCobro & ", " & CStr(codIngreso) & ", " &
                      "@CODTARJETA, " &
                      "@NUMERO, @IMPORTE, 0, @CODMONEDA, @COTIZACION1, " &
                      "@COTIZACION2) "
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                ' TIPO 1 produces a bank record with fees and withholdings deducted and no credit
                ' behind it. Any other TIPO produces a credit plus a bank record without
                ' deductions.
                If dtTarjeta.Rows(i).Item("TIPO") = 1 Then

                    If cont = 0 Then
                        codcajatarjeta = codcajatarjeta
                    Else
                        codcajatarjeta = codcajatarjeta + 1
                    End If

                    Dim vComproc As Long
                    Dim vIvaCom As Long
                    Dim RetRenta As Long
                    Dim RetIva As Long
                    Dim montoneto As Long
                    Dim montoacreditar As Long


                    ' Each deduction is rounded to whole units using Math.Round's default to-even
                    ' midpoint rule. Example: amount 110000, Comision 3, Ivacomision 10, Renta 1,
                    ' IvaRenta 30. The fees are 3300 and 330, the withholding is 1100, and RetIva
                    ' is round(110000/11) = 10000 × 30% = 3000.
                    vComproc = Math.Round(ValorNumerico(strImporte) * Comision / 100)
                    vIvaCom = Math.Round(vComproc * Ivacomision / 100)
                    RetRenta = Math.Round(ValorNumerico(strImporte) * Renta / 100)
                    RetIva = Math.Round(Math.Round(ValorNumerico(strImporte) / 11) * IvaRenta / 100)
                    ' In that example the deductions total 7730 and montoacreditar is 102270. The
                    ' second figure is the one written to the MONTONETO column.
                    montoneto = Math.Round(vComproc + vIvaCom + RetRenta + RetIva)
                    montoacreditar = ValorNumerico(strImporte) - montoneto

                    ' CODCREDITO and FECHACREDITO are NULL because no CREDITOS row is created for
                    ' this card type.
                    sql = "INSERT INTO CAJATARJETABANCO(CODCAJATARJETABANCO, CODCREDITO, FECHAMOVIMIENTO, FECHAACREDITACION, NUMBOLETA, IMPORTEBRUTO, COMPROCESADOR, " &
                    "IVACOMISION, RETRENTA, RETIVA, MONTONETO, FECHACREDITO, TIPO, CODUSUARIO, CODEMPRESA, FECGRA, CODINGRESO) VALUES(" & codcajatarjeta &
                    ", " & "NULL, @FECHA, @FECHA, @NUMERO, @IMPORTE, " &
                    vComproc & ", " & vIvaCom & ", " & RetRenta & ", " & RetIva & ", " & montoacreditar & ", " & "NULL, @TIPO, " & codUsuario & ", " &
                    codEmpresa & ", GETDATE(), " & codIngreso & ") "
                    ' Marks that a card row has been written, so the next row advances its keys.
                    cont = 1
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                Else
                    ' The credit keys advance even when the earlier rows were TIPO 1, which is why
                    ' the credit sequence can skip values.
                    If cont = 0 Then
                        nrocredito = nrocredito
                        codcajatarjeta = codcajatarjeta
                    Else
                        nrocredito = nrocredito + 1
                        codcajatarjeta = codcajatarjeta + 1

                    End If

                    sql = ""
                    ' CODTIPOCREDITO is fixed at 5, and CODMONEDA is the receipt's currency rather
                    ' than the payment line's. CODBANCO and NUMCUENTA come from Mcodbanco and
                    ' Mcuenta for every such row.
                    sql = "INSERT INTO CREDITOS (CODCREDITO, NUMCUENTA, CODMONEDA, CODTIPOCREDITO, NUMDEPOSITO, FECHA, FECHAVENTA, NUMCEDULA, IMPORTE, EFECTIVO, COTIZACION1, COTIZACION2, CODUSUARIO, CODEMPRESA, FECGRA, CODBANCO, DETALLE) " &
                        " VALUES ( " & nrocredito & " , " & "@NUMCUENTA, " & codMoneda & " , " & 5 & ", " &
                          "@NUMERO, @FECHA,"

                    ' FECHAVENTA takes the receipt date when one was given, and SQL NULL
                    ' otherwise.
                    If fechaIngreso <> "" Then
                        sql = sql & "@FECHA, " & "'NULL', @IMPORTE, " & 0 & ", " &
                              " @COTIZACION1, @COTIZACION2, " & codUsuario & " ," &
                              codEmpresa & ", GETDATE (), " & Mcodbanco & ", '')"
                    Else
                        sql = sql & "NULL, " & "'NULL', @IMPORTE, " & 0 & ", " &
                             " @COTIZACION1, @COTIZACION2, " & codUsuario & " ," &
                             codEmpresa & ", GETDATE (), " & Mcodbanco & ", '')"

                    End If

                    cont = 1
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                    Dim vComproc As Long
                    Dim vIvaCom As Long
                    Dim RetRenta As Long
                    Dim RetIva As Long
                    Dim montoneto As Long
                    Dim montoacreditar As Long
                    ' No deductions apply here, so MONTONETO receives the full amount; the record
                    ' points to the credit just inserted and is dated by the receipt.
                    vComproc = 0
                    vIvaCom = 0
                    RetRenta = 0
                    RetIva = 0
                    montoneto = vComproc + vIvaCom + RetRenta + RetIva
                    montoacreditar = ValorNumerico(strImporte) - montoneto

                    sql = "INSERT INTO CAJATARJETABANCO(CODCAJATARJETABANCO, CODCREDITO, FECHAMOVIMIENTO, FECHAACREDITACION, NUMBOLETA, IMPORTEBRUTO, COMPROCESADOR, " &
                     "IVACOMISION, RETRENTA, RETIVA, MONTONETO, FECHACREDITO, TIPO, CODUSUARIO, CODEMPRESA, FECGRA, CODINGRESO) VALUES(" & codcajatarjeta &
                     ", " & nrocredito & ", @FECHA, @FECHA, @NUMERO, @IMPORTE, " &
                     vComproc & ", " & vIvaCom & ", " & RetRenta & ", " & RetIva & ", " & montoacreditar & ", " & "@FECHA, @TIPO, " & codUsuario & ", " &
                     codEmpresa & ", GETDATE(), " & codIngreso & ") "
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                End If

            Next
            ' Clears the parameters left by the last card row before the credit-note pass.
            cmd.Parameters.Clear()

            ' Carga las notas de creditos del Ingreso
            Dim codComprobante As Long = funciones.Validar_Tabla("CODCOMPROBANTE", "TIPOCOMPROBANTE", "NCREDITO", "1", codEmpresa)

            ' codComprobante starts as the company's credit-note voucher type from Validar_Tabla.
            ' If that lookup yields 0, the first note's payment code is used and then kept for the
            ' later notes, unless that code is itself 0.
            For i As Integer = 0 To dtNotaCredito.Rows.Count - 1
                codigoFormaCobro = dtNotaCredito.Rows(i).Item("Linea")
                ' Same Find rule as for cheques: the note's Linea must match a key in
                ' dtFormaCobro.
                dr = dtFormaCobro.Rows.Find(codigoFormaCobro)

                If codComprobante = 0 Then
                    codComprobante = dr("CODFORCOBRO")
                End If

                strCotizacion1 = dr("Cotizacion1")
                strCotizacion2 = dr("Cotizacion2")
                strImporte = dr("ImporteFormaCobro")

                strCotizacion1 = strCotizacion1.Replace(".", "")
                strCotizacion1 = strCotizacion1.Replace(",", ".")
                strCotizacion2 = strCotizacion2.Replace(".", "")
                strCotizacion2 = strCotizacion2.Replace(",", ".")
                strImporte = strImporte.Replace(".", "")
                strImporte = strImporte.Replace(",", ".")

                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@NUMNOTACREDITO", dtNotaCredito.Rows(i).Item("Numero"))
                cmd.Parameters.AddWithValue("@CODMONEDA", dr("CodMoneda"))
                cmd.Parameters.AddWithValue("@IMPORTE", ValorNumerico(strImporte))
                cmd.Parameters.AddWithValue("@COTIZACION1", ValorNumerico(strCotizacion1))
                cmd.Parameters.AddWithValue("@COTIZACION2", ValorNumerico(strCotizacion2))

                sql = ""
                sql = "INSERT CAJANOTACREDITO(" &
                      "CODFORMACOBRO, CODINGRESO, CODCOMPROBANTE, NUMNOTACREDITO, IMPORTE, ESTADO, CODMONEDA, COTIZACION1, COTIZACION2" &
                      ") " &
                      "VALUES(" & codigoFormaCobro & ", " & CStr(codIngreso) & ", " & codComprobante & ", @NUMNOTACREDITO, @IMPORTE, 0, @CODMONEDA, @COTIZACION1, " &
                      "@COTIZACION2)"
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next
            cmd.Parameters.Clear()

            ' An invoice list longer than 400 characters is cut to its first 399 before going to
            ' the audit.
            If Len(facturas) > 400 Then
                facturas = facturas.Substring(0, 399)
            End If

            ' The audit call receives cmd, still bound to the open transaction, and runs before
            ' Commit. The header quotes are passed as received. The three numeric flags are 1, 0,
            ' 0 here, against 0, 0, 1 in Eliminar.
            auditoria.InsertarMovimiento("Caja - Cobro Factura Contado", max.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa), "Nro. Caja " & max.Descripcion_Tabla("NUMEROCAJA", "CAJA", "NUMCAJA", numCaja, codEmpresa), CStr(codIngreso), max.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codMoneda, codEmpresa), cotizacion1, cotizacion2, fechaIngreso, fechaIngreso, " Factura/s Nro. " & facturas, CStr(totalformacobro), CStr(dtFacturasCobradas.Rows.Count), 1, 0, 0, codUsuario, codEmpresa, cmd)

            'Confirma los cambios
            myTrans.Commit()

            Return True
        Catch ex As Exception

            ' If the rollback itself fails while the transaction still has a connection, False is
            ' returned with no message; otherwise the original error is shown. The Finally below
            ' closes the connection on every path, including these Returns.
            Try
                myTrans.Rollback("InsertarIngreso")
            Catch ex2 As Exception
                If Not myTrans.Connection Is Nothing Then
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
    ''' Deletes a receipt and every row Insertar wrote for it, inside one transaction. It returns
    ''' True after Commit, or False after a rolled-back failure, with the same message rules as
    ''' Insertar. Rows are selected by codIngreso alone; the tables and header strings only feed the
    ''' audit entry.
    ''' </summary>
    Public Function Eliminar(ByVal codIngreso As Long, ByVal dtfacturascobradas As DataTable, ByVal dtformacobro As DataTable,
                             ByVal codmoneda As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String,
                             ByVal Numcaja As String,
                             ByVal fechaingreso As String, ByVal codsucursal As String, ByVal codusuario As String,
                             ByVal codempresa As String, ByVal dtTarjeta As DataTable) As Boolean

        Dim cmd As New SqlClient.SqlCommand

        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarIngreso")

        cmd.Connection = cnn
        cmd.Transaction = myTrans

        Try
            ' The receipt's credits are the CODCREDITO values of its CAJATARJETABANCO rows (NULL on
            ' type 1 cards, which delete nothing), so they are read before those rows are deleted.
            Dim creditosIngreso As DataTable = funciones.DsRecorrerTabla("CODCREDITO", "CAJATARJETABANCO",
                                                    "CODINGRESO", codIngreso, codempresa).Tables(0)

            ' Unlike Insertar, the quotes arrive here in es-PY form and are converted for the
            ' audit text only, so "7.300,50" becomes "7300.50".
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            Dim facturas As String = "" 'Concatena los numeros de las facturas 
            Dim nroFactura As String = "" 'Capture los numeros de factura
            ' Builds the same " - " invoice list as Insertar, from the caller's table, for the
            ' audit.
            For i As Integer = 0 To dtfacturascobradas.Rows.Count - 1
                nroFactura = funciones.Descripcion_Tabla("NUMVENTA", "VENTAS", "CODVENTA",
                                                       dtfacturascobradas.Rows(i).Item("CODVENTA"), codempresa)
                If i = 0 Then
                    facturas = nroFactura
                Else
                    facturas = facturas & " - " & nroFactura
                End If
            Next

            ' Total of the caller's payment lines, using the same separator swap, reported to the
            ' audit as the amount reversed.
            Dim importeTotalCobrado As Decimal = 0
            For i As Integer = 0 To dtformacobro.Rows.Count - 1
                strImporte = dtformacobro.Rows(i).Item("ImporteFormaCobro")
                strImporte = strImporte.Replace(".", "")
                strImporte = strImporte.Replace(",", ".")
                importeTotalCobrado = importeTotalCobrado + ValorNumerico(strImporte)
            Next

            sql = ""
            ' Detail tables are cleared first and CAJAINGRESOS last, once no row carries its
            ' CODINGRESO. The bank card rows go before the credits, so their credit keys had to be
            ' collected earlier.
            sql = "DELETE FROM CAJACHEQUESRECIBIDOS " &
                "WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJANOTACREDITO " &
                "WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()


            sql = ""
            sql = "DELETE FROM CAJATARJETAS " &
                "WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJATARJETABANCO " &
                "WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' eliminar los creditos en base al ingreso
            For Each credito As DataRow In creditosIngreso.Rows
                ' The key is read from a column named NUMCODIGO in the lookup's result. Clearing
                ' after each delete leaves exactly one @CODCREDITO per statement.
                cmd.Parameters.AddWithValue("@CODCREDITO", credito("NUMCODIGO"))
                sql = ""
                sql = "DELETE FROM CREDITOS " &
                      "WHERE CODCREDITO = @CODCREDITO"
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next

            sql = ""
            sql = "DELETE FROM CAJAFORMACOBRO " &
                "WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' The deliveries of the receipt's invoices, which saving marked as settled, are pending
            ' again.
            sql = "UPDATE ENVIOSDETALLE SET RENDICION = NULL, FECHARENDICION = NULL " &
                "WHERE CODVENTA IN (SELECT CODVENTA FROM CAJAFACTURASCOBRADAS WHERE CODINGRESO = @CODINGRESO)"
            ' This update must run before the CAJAFACTURASCOBRADAS delete, because its subquery
            ' reads those rows to find the invoices. Delivery lines are matched by CODVENTA only.
            cmd.Parameters.AddWithValue("@CODINGRESO", codIngreso)
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            sql = ""
            sql = "DELETE FROM CAJAFACTURASCOBRADAS " &
                "WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()


            sql = ""
            sql = "DELETE FROM CAJAINGRESOS " &
                "WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' Audited through the transactional command before Commit, with the converted quotes
            ' and the flags 0, 0, 1.
            auditoria.InsertarMovimiento("Caja - Cobro Factura Contado", max.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codsucursal, codempresa), "Nro. Caja " & max.Descripcion_Tabla("NUMEROCAJA", "CAJA", "NUMCAJA", Numcaja, codempresa), CStr(codIngreso), max.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), cotizacion1, cotizacion2, fechaingreso, fechaingreso, " Factura/s Nro. " & facturas, CStr(importeTotalCobrado), CStr(dtfacturascobradas.Rows.Count), 0, 0, 1, codusuario, codempresa, cmd)


            myTrans.Commit()   ' Transaccion de confirmacion

            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarIngreso")
            Catch ex2 As Exception
                If Not myTrans.Connection Is Nothing Then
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
    ''' Lists, in ascending order, the company's type 0 receipt keys dated in the current year or
    ''' later. The cash-box condition sits inside a SQL block comment, so numcaja filters nothing.
    ''' There is no Try, so a failure propagates to the caller before Cerrar runs.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal numcaja As Long, ByVal codEmpresa As Long) As DataSet
        cnn = New SqlClient.SqlConnection
        'abrimos la conexion
        cnn = ser.Abrir()
        da = New SqlClient.SqlDataAdapter
        'cadena sql
        sql = ""
        sql = "SELECT " &
              "CODINGRESO AS CODINGRESO " &
              "FROM CAJAINGRESOS " &
              "WHERE CODEMPRESA = " & codEmpresa &
              " /*AND NUMCAJA = " & numcaja &
              "*/  AND TIPOINGRESO = 0 AND YEAR(FECINGRESO) > = YEAR(GETDATE()) ORDER BY 1 ASC"
        da = New SqlClient.SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)

        ser.Cerrar(cnn)
        Return ds
    End Function

    ''' <summary>
    ''' Reads one receipt header. The inner join on MONEDA returns nothing if the currency row is
    ''' missing. A missing collector gives 0 and empty strings. Dates use style 103 (dd/mm/yyyy),
    ''' and FECGRA becomes label text with the time in style 108 (hh:mi:ss).
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal CodigoIngreso As Long, ByVal codEmpresa As Long) As DataSet
        cnn = New SqlClient.SqlConnection
        'abrimos la conexion
        cnn = ser.Abrir()
        da = New SqlClient.SqlDataAdapter
        'cadena sql
        sql = ""

        sql = "SELECT I.CODINGRESO AS CODINGRESO, I.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, ISNULL(I.COTIZACION1, 0) AS COTIZACION1, ISNULL(I.COTIZACION2, 0) AS COTIZACION2, CONVERT(VARCHAR(10), I.FECINGRESO, 103) AS FECHAINGRESO, ISNULL(I.CODCOBRADOR,0) AS CODCOBRADOR, ISNULL(RTRIM(C.NUMCOBRADOR),'') AS NUMCOBRADOR, ISNULL(RTRIM(C.DESCOBRADOR),'') AS DESCOBRADOR, ISNULL(I.NUMEROPLANILLA,0) AS NUMERO, ISNULL(I.CODCOMPROBANTEPLA,0) AS COMPROBANTE, 'FECHA GRABACION : ' +  CONVERT(VARCHAR,I.FECGRA,103) +' HORA: '+ CONVERT(VARCHAR,I.FECGRA,108) as FECGRA FROM CAJAINGRESOS I INNER JOIN MONEDA M ON I.CODMONEDA = M.CODMONEDA LEFT OUTER JOIN COBRADOR C ON I.CODCOBRADOR = C.CODCOBRADOR WHERE I.CODINGRESO = " & CodigoIngreso & " AND I.CODEMPRESA = " & codEmpresa


        Try
            da = New SqlClient.SqlDataAdapter(sql, cnn)
            ds = New DataSet
            da.Fill(ds)
        Catch ex As Exception
            ' The message is shown and the method still returns ds, which after a failed Fill is
            ' the new, possibly partial DataSet.
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function


    ''' <summary>
    ''' The reader is returned open, and closing it closes its connection. On error the connection is
    ''' closed, the message is shown and Nothing is returned. The same applies to the other reader
    ''' methods below.
    ''' </summary>
    Public Function DsRecorrerFacturasCobradas(ByVal CodigoIngreso As Long) As SqlClient.SqlDataReader
        ' The inner joins drop any linked invoice that lacks its currency, client or voucher type.
        ' CLIENTE is "APELLIDO, NOMBRE", and ELECTRONICO defaults to 0.
        Dim cmd As New SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader

        sql = ""
        sql = "SELECT " &
                    "FC.CODVENTA AS CODVENTA, V.CODCOMPROBANTE AS CODCOMPROBANTE, " &
                    "RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, RTRIM(V.NUMVENTA) AS NUMVENTA, " &
                    "V.CODCLIENTE AS CODCLIENTE, (RTRIM(CL.APELLIDO) + ', ' + RTRIM(CL.NOMBRE)) AS CLIENTE, " &
                    "RTRIM(M.NUMMONEDA) AS MONEDA, V.COTIZACION1 AS COTIZACION1, V.COTIZACION2 AS COTIZACION2, " &
                    "V.TOTALEXENTA AS TOTALEXENTA, V.TOTALGRAVADA AS TOTALGRAVADA, V.TOTALIVA AS TOTALIVA, " &
                    "V.TOTALDESCUENTO AS TOTALDESCUENTO , isnull(TC.ELECTRONICO,0) as ELECTRONICO " &
                    "FROM CAJAFACTURASCOBRADAS FC " &
                    "INNER JOIN VENTAS V ON FC.CODVENTA = V.CODVENTA " &
                    "INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " &
                    "INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " &
                    "INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " &
                    "WHERE FC.CODINGRESO = " & CodigoIngreso & ""
        Try
            cnn = New SqlClient.SqlConnection
            'abrimos la conexion
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Aliases such as IMPORTEFORMACOBRO, COTIZACION1 and COTIZACION2 mirror the column names
    ''' Insertar reads from dtFormaCobro. Ordering by CODFORMACOBRO follows the Linea values the
    ''' lines were saved with.
    ''' </summary>
    Public Function DsRecorrerFormasCobro(ByVal CodigoIngreso As Long) As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader

        sql = ""
        sql = "SELECT " &
                    "FC.CODFORMACOBRO AS CODFORMACOBRO, FC.CODFORCOBRO AS CODFORCOBRO, " &
                    "RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, FC.CODMONEDA AS CODMONEDA, " &
                    "RTRIM(M.NUMMONEDA) AS MONEDA, FC.IMPORTE AS IMPORTEFORMACOBRO, " &
                    "COTIZACION1 AS COTIZACION1, COTIZACION2 AS COTIZACION2 " &
                    "FROM CAJAFORMACOBRO FC " &
                    "INNER JOIN TIPOFORMACOBRO TF ON FC.CODFORCOBRO = TF.CODFORCOBRO " &
                    "INNER JOIN MONEDA M ON FC.CODMONEDA = M.CODMONEDA " &
                    "WHERE FC.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cnn = New SqlClient.SqlConnection
            'abrimos la conexion
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' NUMCHEQUE comes back as stored, including the receipt-key suffix added for payment codes
    ''' "15" and "7". VENCIMIENTO is dd/mm/yyyy, and cheques whose bank is missing from BANCO are
    ''' not returned.
    ''' </summary>
    Public Function DsRecorrerCheque(ByVal CodigoIngreso As Long) As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader

        sql = ""
        sql = "SELECT " &
                    "C.CODFORMACOBRO AS CODFORMACOBRO, C.CODBANCO AS CODBANCO, " &
                    "RTRIM(B.NUMBANCO) AS NUMBANCO, RTRIM(B.DESBANCO)AS DESBANCO, " &
                    "RTRIM(C.NUMCHEQUE) AS NUMCHEQUE, " &
                    "C.CODESTADO AS CODESTADO, RTRIM(C.LIBRADOR) AS LIBRADOR," &
                    "CONVERT(VARCHAR(10), C.FECHAVCTO, 103) AS VENCIMIENTO " &
                    "FROM CAJACHEQUESRECIBIDOS C " &
                    "INNER JOIN BANCO B ON C.CODBANCO = B.CODBANCO " &
                    "WHERE C.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cnn = New SqlClient.SqlConnection
            'abrimos la conexion
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' The fee and withholding columns sit inside a SQL block comment, so only the line, card code,
    ''' card name and number are returned; the card TIPO is not among them.
    ''' </summary>
    Public Function DsRecorrerTarjeta(ByVal CodigoIngreso As Long) As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader

        sql = ""
        sql = "SELECT " &
                    "CT.CODFORMACOBRO AS CODFORMACOBRO, CT.CODTARJETA AS CODTARJETA, " &
                    "RTRIM(T.DESTARJETA) AS DESTARJETA, RTRIM(CT.NUMTARJETA) AS NUMTARJETA/*, " &
                    "T.COMISION AS COMPROC, T.IVACOMISION AS IVACOM, " &
                    "T.RENTA AS RETRENTA, T.IVARENTA AS RETIVA*/ " &
                    "FROM CAJATARJETAS CT " &
                    "INNER JOIN TIPOTARJETA T ON CT.CODTARJETA = T.CODTARJETA " &
                    "WHERE CT.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cnn = New SqlClient.SqlConnection
            'abrimos la conexion
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns only the payment line and the note number of each credit note, in line order.
    ''' </summary>
    Public Function DsRecorrerNotaCredito(ByVal CodigoIngreso As Long) As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader

        sql = ""

        sql = "SELECT NC.CODFORMACOBRO, NC.NUMNOTACREDITO FROM CAJANOTACREDITO NC WHERE CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cnn = New SqlClient.SqlConnection
            'abrimos la conexion
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Gives each currency of the company its most recent quote through a correlated MAX on
    ''' FECHAMOVIMIENTO. A currency with several quotes on that latest date yields several rows, and
    ''' a currency with none is omitted. Missing factors read 0 and a missing date reads as an empty
    ''' string.
    ''' </summary>
    Public Function RecorrerCotizacion(ByVal codigo_empresa As Integer) As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader

        sql = ""
        sql = "SELECT " &
               "RTRIM(M.DESMONEDA) AS DESMONEDA, ISNULL(C.FACTORCOBRO, 0) AS FACTORCOBRO, " &
               "ISNULL(C.FACTORVENTA, 0) AS FACTORVENTA, " &
                "ISNULL(CONVERT(VARCHAR(10), C.FECHAMOVIMIENTO, 103), '') AS FECHA " &
               "FROM MONEDA M, COTIZACION C " &
               "WHERE(M.CODMONEDA = C.CODMONEDA) AND " &
               "M.CODEMPRESA = " & codigo_empresa & " " &
               "AND C.FECHAMOVIMIENTO = " &
               "(SELECT MAX(CO.FECHAMOVIMIENTO) FROM COTIZACION CO " &
               "WHERE CO.CODMONEDA = M.CODMONEDA)"
        Try
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir()
            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Sets one receipt's collector in its own transaction. The affected-row count is not checked,
    ''' so an unknown codIngreso still returns True; failures follow the same rollback and message
    ''' rules as Insertar.
    ''' </summary>
    Public Function ActualizaCobrador(ByVal codIngreso As Long, ByVal codcobrador As Long) As Boolean

        Dim cmd As New SqlClient.SqlCommand

        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ActualizaCobrador")

        cmd.Connection = cnn
        cmd.Transaction = myTrans

        Try
            sql = ""
            sql = "UPDATE CAJAINGRESOS SET CODCOBRADOR = " & codcobrador & " WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            myTrans.Commit()   ' Transaccion de confirmacion

            Return True
        Catch ex As Exception

            Try
                myTrans.Rollback("ActualizaCobrador")
            Catch ex2 As Exception
                If Not myTrans.Connection Is Nothing Then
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
    ''' Parses invariant decimal text with NumberStyles.Float: "1250000.50" gives 1250000.50 and
    ''' "-3.5E2" gives -350. A thousands separator or a comma, as in "1,5", throws FormatException,
    ''' and so does an empty string; Nothing fails at Trim. Inside Insertar any of these exceptions
    ''' rolls the receipt back.
    ''' </summary>
    Private Shared Function ValorNumerico(ByVal valor As String) As Decimal
        Return Decimal.Parse(valor.Trim(), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
