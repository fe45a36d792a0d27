Imports SentCobroFacturas

Public Class CobroPruebas

    ''' <summary>A receipt's catalog rows and the tables a collection form fills.</summary>
    Private Class Cobro
        ''' <summary>
        ''' Field initializers run in order, so C must come first: the fields after it read C.Emp,
        ''' C.Moneda and other members of C.
        ''' </summary>
        Public C As New Caja
        Public Banco As Long = Bd.Alta("BANCO", "CODBANCO, NUMBANCO, DESBANCO, CODEMPRESA", "B1", "Banco Uno", C.Emp)
        Public Estado As Long = Bd.Alta("ESTADOCHEQUE", "CODESTADO, NUMESTADO", "0")
        Public Cobrador As Long = Bd.Alta("COBRADOR", "CODCOBRADOR, NUMCOBRADOR, DESCOBRADOR", "7", "Luis")
        Public Comp As Long = Bd.Alta("TIPOCOMPROBANTE", "CODCOMPROBANTE, NUMTIPOCOMPRO, DESCOMPROBANTE, CODEMPRESA", "FC", "Factura", C.Emp)
        ''' <summary>
        ''' NCREDITO = 1 marks this type; R1 expects the credit note row to carry it.
        ''' </summary>
        Public NotaCredito As Long = Bd.Alta("TIPOCOMPROBANTE", "CODCOMPROBANTE, NUMTIPOCOMPRO, DESCOMPROBANTE, NCREDITO, CODEMPRESA", "NC", "Nota de credito", 1, C.Emp)
        Public Cliente As Long = Bd.Alta("CLIENTES", "CODCLIENTE, NUMCLIENTE, APELLIDO, NOMBRE", "10", "Perez", "Ana")
        Public Tarjeta1 As Long = Bd.Alta("TIPOTARJETA", "CODTARJETA, NUMTIPOTARJE, DESTARJETA, CODEMPRESA", "V", "Visa", C.Emp)
        Public Tarjeta2 As Long = Bd.Alta("TIPOTARJETA", "CODTARJETA, NUMTIPOTARJE, DESTARJETA, CODEMPRESA", "D", "Debito", C.Emp)
        ''' <summary>
        ''' Each sale has a taxed total of 1000 plus 100 of VAT, in the currency of C. Venta reads
        ''' Comp, Cliente and C.Moneda, so these lines must stay below them.
        ''' </summary>
        Public Venta1 As Long = Venta("001-1")
        Public Venta2 As Long = Venta("001-2")
        Public Envio As Long = Bd.Alta("ENVIOS", "CODENVIO, CODEMPRESA", C.Emp)
        ''' <summary>
        ''' Venta1 belongs to delivery Envio; a CODENVIO of 0 gives Venta2 no delivery.
        ''' </summary>
        Public Facturas As DataTable = Bd.Filas("CODVENTA, CODENVIO", {Venta1, Envio}, {Venta2, 0})
        Public Formas As DataTable
        Public Cheques As DataTable = Bd.Filas("Linea, Librador, CodBanco, CodEstado, Vencimiento, Numero", {2, "Gomez", Banco, Estado, "20/12/2026", "0012"}, {6, DBNull.Value, Banco, Estado, "21/12/2026", "0034"})
        Public Tarjetas As DataTable = Bd.Filas("Linea, Numero, CodTarjeta, TIPO", {3, "4111", Tarjeta1, 1}, {4, "5222", Tarjeta2, 2})
        Public Notas As DataTable = Bd.Filas("Linea, Numero", {5, "NC-1"})
        ''' <summary>
        ''' The date is kept in the same dd/MM/yyyy text that R3 reads back as FECHAINGRESO.
        ''' </summary>
        Public Fecha As String = Date.Today.ToString("dd/MM/yyyy")

        Public Sub New()
            ' The delivery row starts with RENDICION null. R1 expects the receipt to set it to 1,
            ' and R2 expects deletion to clear it again.
            Bd.Tabla("INSERT INTO ENVIOSDETALLE(CODENVIO, CODVENTA) VALUES(@p0, @p1)", Envio, Venta1)
            ' Form 7 has a fixed code in a table shared by all tests, so it is inserted only if it
            ' is missing.
            Bd.Tabla("INSERT INTO TIPOFORMACOBRO(CODFORCOBRO, NUMFORCOBRO, DESFORCOBRO) SELECT 7, '7', 'Cheque' WHERE NOT EXISTS(SELECT 1 FROM TIPOFORMACOBRO WHERE CODFORCOBRO = 7)")
            ' cheques on payment form 7 get the receipt number appended; form 1 does not
            Formas = Bd.Filas("Linea, CodForCobro, CodMoneda, Cotizacion1, Cotizacion2, ImporteFormaCobro",
                              {1, C.ForCobro, C.Moneda, "1", "1", "1.234.567,50"}, {2, 7, C.Moneda, "1", "1", "50.000"},
                              {3, C.ForCobro, C.Moneda, "1", "1", "110.000,50"}, {4, C.ForCobro, C.Moneda, "1", "1", "20.000"},
                              {5, C.ForCobro, C.Moneda, "1", "1", "5.000"}, {6, 1, C.Moneda, "1", "1", "10.000"})
            ' Linea, the column that the cheque, card and note tables carry, becomes the key of
            ' Formas.
            Formas.PrimaryKey = {Formas.Columns("Linea")}
        End Sub

        Private Function Venta(ByVal numero As String) As Long
            Return Bd.Alta("VENTAS", "CODVENTA, NUMVENTA, CODCOMPROBANTE, CODCLIENTE, CODMONEDA, TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO, CODEMPRESA",
                           numero, Comp, Cliente, C.Moneda, 0, 1000, 100, 0, C.Emp)
        End Function

        ''' <summary>
        ''' The caller passes the card table, so a test can vary it. The receipt is returned as the
        ''' company's highest CAJAINGRESOS code, which is unambiguous because each Cobro has its own
        ''' company.
        ''' </summary>
        Public Function Insertar(ByVal tarjetas As DataTable) As Long
            ' 3, 10, 1 and 30 are the commission, VAT-on-commission, income-withholding and
            ' VAT-withholding percentages checked in R1.
            Assert.True(New CobroFacturas().Insertar(Fecha, C.Moneda, "1", "1", "0", Facturas, Formas, Cheques, tarjetas, Notas, C.NumCaja, C.Sucursal, 3, C.Emp,
                                                      "", "", Cobrador, 3D, 10D, 1D, 30D, 0, Banco, "CTA-1"))
            Return CLng(Bd.Valor("SELECT MAX(CODINGRESO) FROM CAJAINGRESOS WHERE CODEMPRESA = @p0", C.Emp))
        End Function
    End Class

    <Fact>
    Public Sub R1_CobrarFacturas()
        Dim r As New Cobro
        ' CREDITOS and CAJATARJETABANCO codes are global highest + 1, so the new codes are
        ' predicted relative to these baselines.
        Dim baseCredito As Long = CLng(Bd.Valor("SELECT ISNULL(MAX(CODCREDITO), 0) FROM CREDITOS"))
        Dim baseBanco As Long = CLng(Bd.Valor("SELECT ISNULL(MAX(CODCAJATARJETABANCO), 0) FROM CAJATARJETABANCO"))
        Dim cod As Long = r.Insertar(r.Tarjetas)
        Dim ingreso As DataRow = Bd.Tabla("SELECT TIPOINGRESO, VUELTO, NUMEROPLANILLA, CODCOBRADOR FROM CAJAINGRESOS WHERE CODINGRESO = @p0", cod).Rows(0)
        Assert.Equal(0, ingreso("TIPOINGRESO"))
        Assert.True(IsDBNull(ingreso("NUMEROPLANILLA")))
        Assert.Equal(CDec(r.Cobrador), CDec(ingreso("CODCOBRADOR")))
        Assert.Equal(2, Bd.Cuenta("CAJAFACTURASCOBRADAS WHERE CODINGRESO = @p0", cod))
        Assert.Equal(1, Bd.Valor("SELECT RENDICION FROM ENVIOSDETALLE WHERE CODENVIO = @p0", r.Envio))
        Assert.Equal(1234567.5D, CDec(Bd.Valor("SELECT IMPORTE FROM CAJAFORMACOBRO WHERE CODINGRESO = @p0 AND CODFORMACOBRO = 1", cod)))
        Assert.Equal(6, Bd.Cuenta("CAJAFORMACOBRO WHERE CODINGRESO = @p0", cod))
        Dim cheques As DataTable = Bd.Tabla("SELECT NUMCHEQUE, LIBRADOR, IMPORTE FROM CAJACHEQUESRECIBIDOS WHERE CODINGRESO = @p0 ORDER BY CODFORMACOBRO", cod)
        Assert.Equal("0012" & cod, cheques.Rows(0)("NUMCHEQUE"))
        Assert.Equal("0034", cheques.Rows(1)("NUMCHEQUE"))
        Assert.Equal("", cheques.Rows(1)("LIBRADOR"))
        Assert.Equal(2, Bd.Cuenta("CAJATARJETAS WHERE CODINGRESO = @p0", cod))

        ' type 1: fees of 110000,50 with 3 % commission, 10 % VAT on it, 1 % income and 30 % VAT withholding
        Dim banco As DataTable = Bd.Tabla("SELECT CODCAJATARJETABANCO, CODCREDITO, COMPROCESADOR, IVACOMISION, RETRENTA, RETIVA, MONTONETO FROM CAJATARJETABANCO WHERE CODINGRESO = @p0 ORDER BY CODCAJATARJETABANCO", cod)
        ' 3 % of 110000,50 gives 3300, 10 % of that gives 330, and 1 % gives 1100, all as whole
        ' amounts. 110000,50 less 3300, 330, 1100 and 3000 is 102270,50, stored as 102270.
        Assert.Equal({CDec(baseBanco + 1), 3300D, 330D, 1100D, 3000D, 102270D}, {banco.Rows(0)(0), banco.Rows(0)(2), banco.Rows(0)(3), banco.Rows(0)(4), banco.Rows(0)(5), banco.Rows(0)(6)})
        ' The type 1 card creates no bank credit.
        Assert.True(IsDBNull(banco.Rows(0)("CODCREDITO")))
        ' other types: no fees, and a bank credit of the whole amount
        Assert.Equal({CDec(baseBanco + 2), CDec(baseCredito + 2), 0D, 20000D}, {banco.Rows(1)(0), banco.Rows(1)(1), banco.Rows(1)(2), banco.Rows(1)(6)})
        Dim credito As DataRow = Bd.Tabla("SELECT CODTIPOCREDITO, NUMDEPOSITO, NUMCEDULA, IMPORTE, EFECTIVO, CODBANCO, NUMCUENTA FROM CREDITOS WHERE CODCREDITO = @p0", baseCredito + 2).Rows(0)
        ' NUMCEDULA reads back as the text "NULL"; a database null would make CStr fail. The card
        ' number "5222" becomes the deposit number, and the bank and account are those passed to
        ' Insertar.
        Assert.Equal({"5", "5222", "NULL", "20000,00", "0,00", CStr(r.Banco), "CTA-1"}, credito.ItemArray.Select(Function(x) CStr(x)).ToArray())

        Assert.Equal(CDec(r.NotaCredito), CDec(Bd.Valor("SELECT CODCOMPROBANTE FROM CAJANOTACREDITO WHERE CODINGRESO = @p0", cod)))
        Dim audit As DataRow = Bd.Tabla("SELECT DESCRIPCION2, NUMERO, OBSERVACION, IMPORTE, CANTIDAD FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Caja - Cobro Factura Contado' AND CODEMPRESA = @p0", r.C.Emp).Rows(0)
        ' IMPORTE is the sum of the six lines: 1234567,5 + 50000 + 110000,5 + 20000 + 5000 + 10000
        ' = 1429568. CANTIDAD counts the two invoices, and OBSERVACION lists their numbers.
        Assert.Equal({"Nro. Caja 01", CStr(cod), " Factura/s Nro. 001-1 - 001-2", "1429568,00", "2"}, audit.ItemArray.Select(Function(x) CStr(x)).ToArray())
    End Sub

    <Fact>
    Public Sub R2_EliminarCobro()
        Dim r As New Cobro
        ' a deposit recorded before the receipt, whose cards are a type 1 card and then another type
        Dim deposito As Long = Bd.Alta("CREDITOS", "CODCREDITO, CODEMPRESA", r.C.Emp)
        ' The deposit above was written before the receipt, so its code is lower than the card
        ' credit's.
        Dim cod As Long = r.Insertar(r.Tarjetas)
        ' The card credit is the highest CREDITOS code linked from this receipt's bank rows.
        Dim credito As Object = Bd.Valor("SELECT MAX(CODCREDITO) FROM CAJATARJETABANCO WHERE CODINGRESO = @p0", cod)
        ' Eliminar takes most of its values as text, unlike Insertar.
        Assert.True(New CobroFacturas().Eliminar(cod, r.Facturas, r.Formas, CStr(r.C.Moneda), "1", "1", CStr(r.C.NumCaja), r.Fecha, CStr(r.C.Sucursal), "3", CStr(r.C.Emp), r.Tarjetas))
        For Each tabla As String In {"CAJAINGRESOS", "CAJAFACTURASCOBRADAS", "CAJAFORMACOBRO", "CAJACHEQUESRECIBIDOS", "CAJATARJETAS", "CAJATARJETABANCO", "CAJANOTACREDITO"}
            Assert.Equal(0, Bd.Cuenta(tabla & " WHERE CODINGRESO = @p0", cod))
        Next
        ' Only the receipt's own credit is removed; the earlier deposit stays.
        Assert.Equal(0, Bd.Cuenta("CREDITOS WHERE CODCREDITO = @p0", credito))
        Assert.Equal(1, Bd.Cuenta("CREDITOS WHERE CODCREDITO = @p0", deposito))
        ' the delivery that the receipt settled is pending again
        Assert.Equal(1, Bd.Cuenta("ENVIOSDETALLE WHERE CODENVIO = @p0 AND RENDICION IS NULL AND FECHARENDICION IS NULL", r.Envio))
        ' The newest audit row of the company records the deletion with the same total as the
        ' receipt.
        Dim audit As DataRow = Bd.Tabla("SELECT IMPORTE, ELIMINAR FROM AUDITORIAMOVIMIENTO WHERE CODEMPRESA = @p0 ORDER BY CODAUDITORIA DESC", r.C.Emp).Rows(0)
        Assert.Equal("1429568,00", audit("IMPORTE"))
        Assert.Equal(1, audit("ELIMINAR"))
    End Sub

    <Fact>
    Public Sub R3_R4_RecorrerCobrosYCambiarCobrador()
        Dim r As New Cobro
        Dim cod As Long = r.Insertar(r.Tarjetas)
        Dim cf As New CobroFacturas
        ' Single also checks that this register holds exactly one receipt.
        Assert.Equal(CDec(cod), CDec(cf.DsRecorrerCodigo(r.C.NumCaja, r.C.Emp).Tables(0).Rows.Cast(Of DataRow).Single()("CODINGRESO")))
        Dim fila As DataRow = cf.DsRecorrerDescripcion(cod, r.C.Emp).Tables(0).Rows(0)
        Assert.Equal({r.Fecha, "Luis", "0", "Guaranies"}, {fila("FECHAINGRESO"), fila("DESCOBRADOR"), CStr(fila("NUMERO")), fila("DESMONEDA")})
        ' Reads one column of every row as text and closes the reader, which closes its
        ' connection.
        Dim leer = Function(dr As SqlDataReader, campo As String) As String()
                       Dim l As New List(Of String)
                       While dr.Read()
                           l.Add(CStr(dr(campo)))
                       End While
                       dr.Close()
                       Return l.ToArray()
                   End Function
        ' Invoice order is not fixed, so the numbers are sorted before comparing.
        Assert.Equal({"001-1", "001-2"}, leer(cf.DsRecorrerFacturasCobradas(cod), "NUMVENTA").OrderBy(Function(x) x).ToArray())
        ' The customer is shown as surname, comma, first name.
        Assert.Equal({"Perez, Ana", "Perez, Ana"}, leer(cf.DsRecorrerFacturasCobradas(cod), "CLIENTE"))
        Assert.Equal(6, leer(cf.DsRecorrerFormasCobro(cod), "NUMFORCOBRO").Length)
        ' The due dates come back in dd/MM/yyyy text, in cheque line order.
        Assert.Equal({"20/12/2026", "21/12/2026"}, leer(cf.DsRecorrerCheque(cod), "VENCIMIENTO"))
        Assert.Equal({"Visa", "Debito"}, leer(cf.DsRecorrerTarjeta(cod), "DESTARJETA"))
        Assert.Equal({"NC-1"}, leer(cf.DsRecorrerNotaCredito(cod), "NUMNOTACREDITO"))
        ' closing a reader closes its connection
        Dim lectores As Func(Of Long, SqlDataReader)() = {AddressOf cf.DsRecorrerFacturasCobradas, AddressOf cf.DsRecorrerFormasCobro, AddressOf cf.DsRecorrerCheque,
                                                          AddressOf cf.DsRecorrerTarjeta, AddressOf cf.DsRecorrerNotaCredito}
        ' Each reader method is checked on its own: after its reader is closed, repeated calls
        ' must not leave extra connections.
        For Each lector As Func(Of Long, SqlDataReader) In lectores
            Bd.SinConexionesAbiertas(Function() lector(cod))
        Next

        ' A second collector is created for the same receipt, and the change is read back through
        ' its description.
        Dim otro As Long = Bd.Alta("COBRADOR", "CODCOBRADOR, NUMCOBRADOR, DESCOBRADOR", "8", "Rosa")
        Assert.True(cf.ActualizaCobrador(cod, otro))
        Assert.Equal("Rosa", cf.DsRecorrerDescripcion(cod, r.C.Emp).Tables(0).Rows(0)("DESCOBRADOR"))
    End Sub

End Class
