Imports SentCierreCaja

Public Class CierrePruebas

    ''' <summary>
    ''' Two balance lines in the text form the closing form uses, read in es-PY style: the first is
    ''' payment form forCobro with amount "1.234,50" (1234.5) at rate 1, and the second is
    ''' c.ForCobro with rate "7.300,5" (7300.5) and amount 200. Efectivo is always 1, and ForCobro
    ''' is created later as highest + 1, so ordering by CODFORCOBRO puts form 1 first.
    ''' </summary>
    Private Shared Function Saldos(ByVal c As Caja, ByVal forCobro As Long) As DataTable
        Return Bd.Filas("CodForCobro, CodMoneda, Cotizacion1, Cotizacion2, Importe", {forCobro, c.Moneda, "1", "1", "1.234,50"}, {c.ForCobro, c.Moneda, "7.300,5", "1", "200"})
    End Function

    <Fact>
    Public Sub C1_CerrarCaja()
        ' Each test builds a new Caja with its own company, register and codes, so its queries can
        ' filter on those values without seeing rows from other tests.
        Dim c As New Caja
        ' the opening balance is the PRIORIDAD = 1 income of that day, payment method and currency
        Bd.Alta("CAJAINGRESOS", "CODINGRESO, CODTIPOEGRESO, CODFORCOBRO, CODMONEDA, NUMCAJA, FECINGRESO, IMPORTE, CODEMPRESA", c.TipoEgreso, c.ForCobro, c.Moneda, c.NumCaja, New Date(2026, 12, 15), 300000, c.Emp)
        Dim cc As New CierreCaja
        ' The date is passed as dd/MM/yyyy text, which matches the es-PY culture that the Caja
        ' constructor sets.
        Assert.True(cc.RealizarCierre(c.NumCaja, 1, 3, c.Emp, "15/12/2026", Saldos(c, c.Efectivo), c.Sucursal))
        ' This is the first closing of this register, so the test expects it to open on its own
        ' closing day.
        Dim primero As DataRow = Bd.Tabla("SELECT NUMCIERRE, FECAPERTURA, FECCIERRE FROM CAJACIERRE WHERE NUMCAJA = @p0", c.NumCaja).Rows(0)
        Assert.Equal(New Date(2026, 12, 15), primero("FECAPERTURA"))
        ' Row 0 is form 1, which has no income, so its opening balance is 0 and its closing
        ' balance is 1234.5. Row 1 is ForCobro, whose opening balance of 300000 comes from the
        ' income row inserted above for that form and currency.
        Dim filas As DataTable = Bd.Tabla("SELECT CODFORCOBRO, COTIZACION1, SALDOINICIAL, SALDOCIERRE FROM CAJASALDO WHERE NUMCIERRE = @p0 ORDER BY CODFORCOBRO", primero("NUMCIERRE"))
        Assert.Equal(1234.5D, CDec(filas.Rows(0)("SALDOCIERRE")))
        Assert.Equal(0D, CDec(filas.Rows(0)("SALDOINICIAL")))
        Assert.Equal(7300.5D, CDec(filas.Rows(1)("COTIZACION1")))
        Assert.Equal(300000D, CDec(filas.Rows(1)("SALDOINICIAL")))
        ' the next closing opens where the last one closed
        Assert.True(cc.RealizarCierre(c.NumCaja, 1, 3, c.Emp, "18/12/2026", Saldos(c, 1), c.Sucursal))
        ' The date is passed as a Date parameter, so the lookup does not depend on how the culture
        ' formats text.
        Assert.Equal(New Date(2026, 12, 15), Bd.Valor("SELECT FECAPERTURA FROM CAJACIERRE WHERE NUMCAJA = @p0 AND FECCIERRE = @p1", c.NumCaja, New Date(2026, 12, 18)))
        ' Rows(0) is the company's oldest audit row, the one written by the first closing.
        Dim audit As DataRow = Bd.Tabla("SELECT DESCRIPCION1, MONEDA, COTIZACION1, IMPORTE, CANTIDAD FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Cierre de Caja' AND CODEMPRESA = @p0 ORDER BY CODAUDITORIA", c.Emp).Rows(0)
        ' The values come back as text. The rate is stored with a dot ("7300.5") rather than the
        ' es-PY comma. Rate and amount match the second balance line, and CANTIDAD matches the two
        ' lines.
        Assert.Equal({"Central", "Guaranies", "7300.5", "200", "2"}, audit.ItemArray.Select(Function(x) CStr(x)).ToArray())
    End Sub

    <Fact>
    Public Sub C2_CerrarConDesgloseDeBilletes()
        Dim c As New Caja
        Dim b1 As Long = c.Billete("50M", "Cincuenta mil", 50000)
        Dim b2 As Long = c.Billete("10M", "Diez mil", 10000)
        ' importe is the breakdown total, "270.000" = 5 × 50.000 + 2 × 10.000; VALOR is the face
        ' value of each note.
        Dim billetes As DataTable = Bd.Filas("importe, VALOR, CODBILLETE, CANTIDAD", {"270.000", "50.000", b1, 5}, {"270.000", "10.000", b2, 2})
        Assert.True(New CierreCaja().RealizarCierreBillete(c.NumCaja, 1, 3, c.Emp, "15/12/2026", Saldos(c, c.Efectivo), c.Sucursal, billetes))
        Dim cierre As Object = Bd.Valor("SELECT NUMCIERRE FROM CAJACIERRE WHERE NUMCAJA = @p0", c.NumCaja)
        ' Only payment form 1 gets a breakdown.
        Dim desglose As Object = Bd.Valor("SELECT CODDESGLOSE FROM DESGLOSEBILLETE WHERE NUMCIERRE = @p0 AND CODFORCOBRO = 1", cierre)
        ' The detail row holds the total parsed from "270.000".
        Assert.Equal(270000D, CDec(Bd.Valor("SELECT IMPORTE FROM DESGLOSEBILLETEDETALLE WHERE CODDESGLOSE = @p0", desglose)))
        Dim lineas As DataTable = New SentDesglose.SentDesglose().DsRecorrerDesglose(CStr(cierre), c.Moneda)
        ' Each breakdown line is face value times count: 2 × 10000 = 20000 and 5 × 50000 = 250000.
        ' They are sorted because the reader's order is not asserted.
        Assert.Equal({20000D, 250000D}, lineas.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("IMPORTE"))).OrderBy(Function(x) x).ToArray())
        ' The breakdown adds no balance rows: there is one CAJASALDO row for each of the two
        ' balance lines.
        Assert.Equal(2, Bd.Cuenta("CAJASALDO WHERE NUMCIERRE = @p0", cierre))
    End Sub

    <Fact>
    Public Sub C3_VerificarFechaContraUltimoCierre()
        Dim c As New Caja
        Dim cc As New CierreCaja
        ' The register has no closing yet, so no comparison holds.
        Assert.False(cc.VerificarCierre(c.NumCaja, c.Emp, "15/12/2026", "<="))
        Assert.True(cc.RealizarCierre(c.NumCaja, 1, 3, c.Emp, "15/12/2026", Saldos(c, c.Efectivo), c.Sucursal))
        ' The operator compares the given date with the last closing (15/12): 14 <= 15 passes, 16
        ' <= 15 fails, 16 > 15 passes. The padded " = " is also accepted.
        Assert.True(cc.VerificarCierre(c.NumCaja, c.Emp, "14/12/2026", "<="))
        Assert.True(cc.VerificarCierre(c.NumCaja, c.Emp, "15/12/2026", " = "))
        Assert.False(cc.VerificarCierre(c.NumCaja, c.Emp, "16/12/2026", "<="))
        Assert.True(cc.VerificarCierre(c.NumCaja, c.Emp, "16/12/2026", ">"))
        ' anything but a comparison word throws before a connection is opened
        Assert.Throws(Of ArgumentException)(Function() cc.VerificarCierre(c.NumCaja, c.Emp, "16/12/2026", "> 0 OR 1 ="))
        ' Nothing is rejected the same way as the injected text.
        Assert.Throws(Of ArgumentException)(Function() cc.VerificarCierre(c.NumCaja, c.Emp, "16/12/2026", Nothing))
    End Sub

    <Fact>
    Public Sub C4_FacturasContadoPendientesDelDia()
        Dim c As New Caja
        ' register 7 is always checked as the first turn: sales saved before 13:00
        Dim venta As Long = Bd.Alta("VENTAS", "CODVENTA, ESTADO, MODALIDADPAGO, FECHAVENTA, FECGRA, CODEMPRESA", 0, 0, New Date(2026, 12, 15), New Date(2026, 12, 15, 10, 0, 0), c.Emp)
        ' This sale falls on the 16th and was saved at 14:00, after 13:00, so the first-turn check
        ' on that day finds nothing.
        Bd.Alta("VENTAS", "CODVENTA, ESTADO, MODALIDADPAGO, FECHAVENTA, FECGRA, CODEMPRESA", 0, 0, New Date(2026, 12, 16), New Date(2026, 12, 16, 14, 0, 0), c.Emp)
        Dim cc As New CierreCaja
        ' The sale of the 15th, saved at 10:00 and not yet collected, counts as pending.
        Assert.True(cc.VerificaFacturasPendientes(7, c.Emp, "15/12/2026"))
        Assert.False(cc.VerificaFacturasPendientes(7, c.Emp, "16/12/2026"))
        ' Linking the sale to a receipt in CAJAFACTURASCOBRADAS is what takes it off the pending
        ' list.
        Bd.Tabla("INSERT INTO CAJAFACTURASCOBRADAS(CODINGRESO, CODVENTA) VALUES(0, @p0)", venta)
        Assert.False(cc.VerificaFacturasPendientes(7, c.Emp, "15/12/2026"))
    End Sub

    <Fact>
    Public Sub C5_DeshacerCierres()
        Dim c As New Caja
        Dim cc As New CierreCaja
        ' This is a one-note breakdown of 1000 that every closing in this test reuses.
        Dim billetes As DataTable = Bd.Filas("importe, VALOR, CODBILLETE, CANTIDAD", {"1.000", "1.000", 1, 1})
        Assert.True(cc.RealizarCierreBillete(c.NumCaja, 1, 3, c.Emp, "15/12/2026", Saldos(c, c.Efectivo), c.Sucursal, billetes))
        Dim cierre As Object = Bd.Valor("SELECT NUMCIERRE FROM CAJACIERRE WHERE NUMCAJA = @p0", c.NumCaja)
        ' Deleting the closing removes the closing, its balances and its breakdown, and writes one
        ' audit row flagged ELIMINAR.
        Assert.True(cc.EliminarCierre(c.NumCaja, "15/12/2026", c.Sucursal, 3, c.Emp))
        Assert.Equal(0, Bd.Cuenta("CAJACIERRE WHERE NUMCAJA = @p0", c.NumCaja))
        Assert.Equal(0, Bd.Cuenta("CAJASALDO WHERE NUMCIERRE = @p0", cierre))
        Assert.Equal(0, Bd.Cuenta("DESGLOSEBILLETE WHERE NUMCIERRE = @p0", cierre))
        Assert.Equal(1, Bd.Cuenta("AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Eliminar Cierre de Caja' AND ELIMINAR = 1 AND CODEMPRESA = @p0", c.Emp))

        ' EliminarCierreBillete keeps the banknote breakdown
        Assert.True(cc.RealizarCierreBillete(c.NumCaja, 1, 3, c.Emp, "16/12/2026", Saldos(c, 1), c.Sucursal, billetes))
        ' The closing of the 15th is gone, so this query finds only the new closing of the 16th.
        cierre = Bd.Valor("SELECT NUMCIERRE FROM CAJACIERRE WHERE NUMCAJA = @p0", c.NumCaja)
        Assert.True(cc.EliminarCierreBillete(c.NumCaja, "16/12/2026", c.Sucursal, 3, c.Emp))
        Assert.Equal(0, Bd.Cuenta("CAJACIERRE WHERE NUMCAJA = @p0", c.NumCaja))
        Assert.Equal(1, Bd.Cuenta("DESGLOSEBILLETE WHERE NUMCIERRE = @p0", cierre))

        ' two cash rows, each with its breakdown, beside another company's closing of the register on that day
        Dim dolar As Long = Bd.Alta("MONEDA", "CODMONEDA, NUMMONEDA, DESMONEDA, CODEMPRESA", "US", "Dolar", c.Emp)
        ' This is a closing of the same register number on the same day, but under a new company,
        ' with its own breakdown below.
        Dim otra As Long = Bd.Alta("CAJACIERRE", "NUMCIERRE, NUMCAJA, FECCIERRE, CODEMPRESA", c.NumCaja, New Date(2026, 12, 17), Bd.Empresa())
        Dim suyo As Long = Bd.Alta("DESGLOSEBILLETE", "CODDESGLOSE, NUMCIERRE", otra)
        ' Both lines use form 1, one in guaranies and one in dollars, so each gets its own
        ' breakdown (two rows, checked below).
        Dim dos As DataTable = Bd.Filas("CodForCobro, CodMoneda, Cotizacion1, Cotizacion2, Importe", {c.Efectivo, c.Moneda, "1", "1", "1.000"}, {c.Efectivo, dolar, "7.300", "1", "10"})
        Assert.True(cc.RealizarCierreBillete(c.NumCaja, 1, 3, c.Emp, "17/12/2026", dos, c.Sucursal, billetes))
        ' The company filter is needed because the other company's closing shares this NUMCAJA.
        cierre = Bd.Valor("SELECT NUMCIERRE FROM CAJACIERRE WHERE NUMCAJA = @p0 AND CODEMPRESA = @p1", c.NumCaja, c.Emp)
        Assert.Equal(2, Bd.Cuenta("DESGLOSEBILLETE WHERE NUMCIERRE = @p0", cierre))
        Assert.True(cc.EliminarCierre(c.NumCaja, "17/12/2026", c.Sucursal, 3, c.Emp))
        Assert.Equal(0, Bd.Cuenta("DESGLOSEBILLETE WHERE NUMCIERRE = @p0", cierre))
        ' Deletion is scoped to this company, so the other company's breakdown survives.
        Assert.Equal(1, Bd.Cuenta("DESGLOSEBILLETE WHERE CODDESGLOSE = @p0", suyo))
    End Sub

    <Fact>
    Public Sub C6_FormasDeCobroDeUnCierre()
        Dim c As New Caja
        Dim cc As New CierreCaja
        Assert.True(cc.RealizarCierre(c.NumCaja, 1, 3, c.Emp, "15/12/2026", Saldos(c, c.Efectivo), c.Sucursal))
        Dim dr As SqlDataReader = cc.DsRecorrerFormasCobroCierre(c.NumCaja, c.Emp, "15/12/2026")
        Dim filas As New List(Of String)
        While dr.Read()
            ' IMPORTE is concatenated under es-PY, so 1234.5 becomes "1234,50". "1" is form 1's
            ' NUMFORCOBRO and "EF" is ForCobro's.
            filas.Add(dr("NUMFORCOBRO") & " " & dr("MONEDA") & " " & dr("IMPORTE"))
        End While
        ' The reader is closed before the connection check below runs.
        dr.Close()
        filas.Sort()
        Assert.Equal({"1 GS 1234,50", "EF GS 200,00"}, filas.ToArray())
        ' closing the reader closes its connection
        Bd.SinConexionesAbiertas(Function() cc.DsRecorrerFormasCobroCierre(c.NumCaja, c.Emp, "15/12/2026"))
    End Sub

End Class
