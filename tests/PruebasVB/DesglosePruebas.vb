Imports SentDesglose

Public Class DesglosePruebas

    ''' <summary>
    ''' xUnit builds a new instance of the test class for each test, so Bd.Preparar runs before
    ''' every test in this class.
    ''' </summary>
    Public Sub New()
        Bd.Preparar()
    End Sub

    <Fact>
    Public Sub D1_AgregarModificarEliminarBillete()
        Dim c As New Caja
        Dim d As New SentDesglose.SentDesglose
        ' ISNULL turns an empty table's MAX into 0, so the first banknote is expected to get code
        ' 1.
        Dim antes As Long = CLng(Bd.Valor("SELECT ISNULL(MAX(CODBILLETE), 0) FROM BILLETES"))
        ' Insertar returns the new CODBILLETE, which is expected to be one above the previous
        ' maximum.
        Dim cod As Integer = d.Insertar("100M", "Cien mil", "100000", CStr(c.Moneda), 3, CInt(c.Emp))
        Assert.Equal(antes + 1, cod)
        ' Modificar gets no code and finds the banknote by its number "100M". The amount uses a
        ' dot decimal separator and is stored as 100000.5.
        Assert.True(d.Modificar("100M", "Billete de cien mil", "100000.50", CStr(c.Moneda), 3, CInt(c.Emp)))
        Dim fila As DataRow = Bd.Tabla("SELECT DESBILLETE, IMPORTE FROM BILLETES WHERE CODBILLETE = @p0", cod).Rows(0)
        Assert.Equal("Billete de cien mil", fila("DESBILLETE"))
        Assert.Equal(100000.5D, CDec(fila("IMPORTE")))
        Assert.True(d.Eliminar(cod, "100M", "Billete de cien mil", 3, c.Emp))
        Assert.Equal(0, Bd.Cuenta("BILLETES WHERE CODBILLETE = @p0", cod))
        ' There are three audit rows under 'Denominación de Billetes', one each for the insert,
        ' the modify and the delete.
        Assert.Equal(3, Bd.Cuenta("AUDITORIA WHERE FORMULARIO = 'Denominación de Billetes' AND CODEMPRESA = @p0", c.Emp))
    End Sub

    <Fact>
    Public Sub D1_UnFalloDeshaceLaBajaSinDialogo()
        Dim c As New Caja
        Dim d As New SentDesglose.SentDesglose
        Dim cod As Integer = d.Insertar("50M", "Cincuenta mil", "50000", CStr(c.Moneda), 3, CInt(c.Emp))
        ' an audit code longer than its column fails after the delete, which is rolled back
        Assert.False(d.Eliminar(cod, New String("x"c, 101), "Cincuenta mil", 3, c.Emp))
        ' Eliminar returned False and the banknote is still there, so the delete was undone along
        ' with the failed audit insert.
        Assert.Equal(1, Bd.Cuenta("BILLETES WHERE CODBILLETE = @p0", cod))
        ' Only the insert's audit row remains for the company.
        Assert.Equal(1, Bd.Cuenta("AUDITORIA WHERE CODEMPRESA = @p0", c.Emp))
    End Sub

    <Fact>
    Public Sub D2_RecorrerBilletes()
        Dim c As New Caja
        Dim d As New SentDesglose.SentDesglose
        Dim cod As Integer = d.Insertar("1M", "Mil", "1000", CStr(c.Moneda), 3, CInt(c.Emp))
        d.Insertar("2M", "Dos mil", "2000", CStr(c.Moneda), 3, CInt(c.Emp))
        Assert.Equal(2, d.DsRecorrerCodigo(c.Emp).Tables(0).Rows.Count)
        Dim fila As DataRow = d.DsRecorrerDescripcion(cod, c.Emp).Tables(0).Rows(0)
        Assert.Equal("Mil", fila("DESBILLETE"))
        ' IMPORTE comes back as text with two decimals and a dot separator, unlike the comma
        ' formats returned by other queries.
        Assert.Equal("1000.00", fila("IMPORTE"))
        Assert.Equal("Guaranies", fila("DESMONEDA"))
        ' MONEDA is the currency code, compared as Decimal so the column's numeric type does not
        ' matter.
        Assert.Equal(CDec(c.Moneda), CDec(fila("MONEDA")))
    End Sub

    ''' <summary>A shipment's catalog rows and two sales; returns the ids in order: chofer, empaquetador, comprobante, venta1, venta2.</summary>
    Private Shared Function Envio(ByVal c As Caja) As Long()
        Dim chofer As Long = Bd.Alta("CHOFERES", "CODCHOFER, NUMCHOFER, DESCHOFER", "C1", "Juan")
        Dim empaq As Long = Bd.Alta("EMPAQUETADOR", "CODEMPAQUETADOR, NUMEMPAQUETADOR, DESEMPAQUETADOR", "E1", "Ana")
        Dim comp As Long = Bd.Alta("TIPOCOMPROBANTE", "CODCOMPROBANTE, NUMTIPOCOMPRO, DESCOMPROBANTE, CODEMPRESA", "FC", "Factura", c.Emp)
        Dim cliente As Long = Bd.Alta("CLIENTES", "CODCLIENTE, NUMCLIENTE, APELLIDO, NOMBRE", "10", "Perez", "Ana")
        Dim campos As String = "CODVENTA, NUMVENTA, CODCOMPROBANTE, CODCLIENTE, CODMONEDA, TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO, MODALIDADPAGO, ESTADO, CODEMPRESA"
        ' The sale totals are set up for D6: 100 exempt + 1000 taxed + 100 VAT − 50 discount =
        ' 1150 for the first sale, and 0 + 500 + 50 − 0 = 550 for the second.
        Dim v1 As Long = Bd.Alta("VENTAS", campos, "001-1", comp, cliente, c.Moneda, 100, 1000, 100, 50, 1, 0, c.Emp)
        Dim v2 As Long = Bd.Alta("VENTAS", campos, "001-2", comp, cliente, c.Moneda, 0, 500, 50, 0, 1, 0, c.Emp)
        ' The DETPC row for this company, branch and voucher type starts with ULTIMO 0.
        ' Registering a shipment sets ULTIMO to the shipment's number, as D3 checks, and the IP
        ' value is the one Registrar and EliminarEnv pass.
        Bd.Tabla("INSERT INTO DETPC(CODEMPRESA, CODSUCURSAL, IP, CODCOMPROBANTE, ULTIMO) VALUES(@p0, @p1, '127.0.2.9', @p2, 0)", c.Emp, c.Sucursal, comp)
        Return {chofer, empaq, comp, v1, v2}
    End Function

    Private Shared Function Registrar(ByVal c As Caja, ByVal ids As Long()) As Long
        ' The details hold one row per sale, under a lowercase codventa column.
        Dim detalles As DataTable = Bd.Filas("codventa", {ids(3)}, {ids(4)})
        ' Passes shipment number "15", the driver, packer, branch and voucher type from Envio, the
        ' details and a change of "5000". The return value is the new CODENVIO.
        Return New SentDesglose.SentDesglose().InsertarEnvio(New Date(2026, 12, 15), "15", ids(0), ids(1), 3, c.Emp, CInt(c.Sucursal), CInt(ids(2)), detalles, "5000", "127.0.2.9")
    End Function

    <Fact>
    Public Sub D3_RegistrarEnvioConFacturas()
        Dim c As New Caja
        Dim ids As Long() = Envio(c)
        Dim cod As Long = Registrar(c, ids)
        Assert.True(cod > 0)
        Dim fila As DataRow = Bd.Tabla("SELECT NUMENVIO, FECHAENVIO, VUELTO FROM ENVIOS WHERE CODENVIO = @p0", cod).Rows(0)
        Assert.Equal(15D, CDec(fila("NUMENVIO")))
        Assert.Equal(New Date(2026, 12, 15), fila("FECHAENVIO"))
        Assert.Equal(5000D, CDec(fila("VUELTO")))
        Assert.Equal(2, Bd.Cuenta("ENVIOSDETALLE WHERE CODENVIO = @p0", cod))
        ' ULTIMO now holds the shipment number 15.
        Assert.Equal(15D, CDec(Bd.Valor("SELECT ULTIMO FROM DETPC WHERE CODEMPRESA = @p0", c.Emp)))
        Dim audit As DataRow = Bd.Tabla("SELECT DESCRIPCION1, NUMERO, CANTIDAD, INSERTAR FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Envios' AND CODEMPRESA = @p0", c.Emp).Rows(0)
        ' CANTIDAD '2' counts the two sales in the details, and NUMERO is the shipment number.
        Assert.Equal({"Central", "15", "2", "1"}, {audit(0), audit(1), audit(2), CStr(audit(3))})

        ' the older variant saves a shipment with each invoice's change
        Dim detalles As DataTable = Bd.Filas("codventa, vuelto, CODPRODUCTO", {ids(3), "1.250,75", 1}, {ids(4), "0", 2})
        ' Insertarenv takes no shipment-level change. Each detail row carries its own vuelto,
        ' written with a dot for thousands and a comma for decimals.
        Dim otro As Integer = New SentDesglose.SentDesglose().Insertarenv(New Date(2026, 12, 16), "16", ids(0), ids(1), 3, c.Emp, CInt(c.Sucursal), CInt(ids(2)), detalles, "127.0.2.9")
        ' Shipment codes are consecutive, so the second shipment gets cod + 1.
        Assert.Equal(cod + 1, otro)
        Assert.Equal(16D, CDec(Bd.Valor("SELECT NUMENVIO FROM ENVIOS WHERE CODENVIO = @p0", otro)))
        ' "1.250,75" is stored as 1250.75 and "0" as 0.
        Assert.Equal({0D, 1250.75D}, Bd.Tabla("SELECT VUELTO FROM ENVIOSDETALLE WHERE CODENVIO = @p0 ORDER BY VUELTO", otro).Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray())
        ' ULTIMO follows the newest shipment number, 16.
        Assert.Equal(16D, CDec(Bd.Valor("SELECT ULTIMO FROM DETPC WHERE CODEMPRESA = @p0", c.Emp)))
        ' Each of the two variants writes one insert audit row.
        Assert.Equal(2, Bd.Cuenta("AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Envios' AND INSERTAR = 1 AND CODEMPRESA = @p0", c.Emp))
    End Sub

    <Fact>
    Public Sub D4_RendirSoloLasFacturasMarcadas()
        Dim c As New Caja
        Dim ids As Long() = Envio(c)
        Dim cod As Long = Registrar(c, ids)
        ' RENDIDO True marks only the first sale as settled.
        Dim detalles As DataTable = Bd.Filas("codventa, RENDIDO", {ids(3), True}, {ids(4), False})
        ' ModificarEnvio returns the shipment code when at least one sale is marked.
        Assert.Equal(cod, New SentDesglose.SentDesglose().ModificarEnvio(CInt(cod), "15", "16/12/2026", 3, CInt(c.Emp), detalles))
        Dim filas As DataTable = Bd.Tabla("SELECT RENDICION, FECHARENDICION FROM ENVIOSDETALLE WHERE CODENVIO = @p0 ORDER BY CODVENTA", cod)
        Assert.Equal(1, filas.Rows(0)("RENDICION"))
        Assert.Equal(New Date(2026, 12, 16), filas.Rows(0)("FECHARENDICION"))
        ' The unmarked sale keeps a NULL RENDICION.
        Assert.True(IsDBNull(filas.Rows(1)("RENDICION")))
        ' The settlement audit goes to AUDITORIA, not AUDITORIAMOVIMIENTO.
        Assert.Equal(1, Bd.Cuenta("AUDITORIA WHERE FORMULARIO = 'Rendicion de Envios' AND CODEMPRESA = @p0", c.Emp))
        ' with no invoice checked there is nothing to run: 0 and no change
        Assert.Equal(0, New SentDesglose.SentDesglose().ModificarEnvio(CInt(cod), "15", "17/12/2026", 3, CInt(c.Emp), Bd.Filas("codventa, RENDIDO", {ids(4), False})))
    End Sub

    <Fact>
    Public Sub D5_EliminarEnvio()
        Dim c As New Caja
        Dim ids As Long() = Envio(c)
        Dim cod As Long = Registrar(c, ids)
        ' EliminarEnv gets the code as a string and today's date rather than the shipment date,
        ' plus the same details as at registration.
        Assert.True(New SentDesglose.SentDesglose().EliminarEnv(Date.Today, CStr(cod), "15", ids(0), ids(1), 3, c.Emp, CInt(c.Sucursal), CInt(ids(2)), Bd.Filas("codventa", {ids(3)}, {ids(4)}), "127.0.2.9"))
        Assert.Equal(0, Bd.Cuenta("ENVIOS WHERE CODENVIO = @p0", cod))
        Assert.Equal(0, Bd.Cuenta("ENVIOSDETALLE WHERE CODENVIO = @p0", cod))
        ' The delete audit row counts the two sales in CANTIDAD.
        Assert.Equal(1, Bd.Cuenta("AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Envios' AND ELIMINAR = 1 AND CANTIDAD = '2' AND CODEMPRESA = @p0", c.Emp))
    End Sub

    <Fact>
    Public Sub D6_RecorrerEnvios()
        Dim c As New Caja
        Dim ids As Long() = Envio(c)
        Dim cod As Long = Registrar(c, ids)
        Dim d As New SentDesglose.SentDesglose
        Dim codigos As DataTable = d.DsRecorrerCodigoenvio(c.Emp)
        Assert.Equal(CDec(cod), CDec(codigos.Rows.Cast(Of DataRow).Single()("CODENVIO")))
        ' DsRecorrerDescripcionEnv returns one row per sale in the shipment.
        Dim env As DataTable = d.DsRecorrerDescripcionEnv(cod)
        Assert.Equal(2, env.Rows.Count)
        ' CLIENTE joins APELLIDO and NOMBRE with a space.
        Assert.Equal("Perez Ana", env.Rows(0)("CLIENTE"))
        Assert.Equal("15/12/2026", env.Rows(0)("FECHAENVIO"))
        ' This query shows an unsettled sale as 0 with an empty FECHARENDICION, while
        ' DsRecorrerDescripcionenvios below leaves RENDIDO NULL.
        Assert.Equal(0, env.Rows(0)("RENDIDO"))
        Assert.Equal("", env.Rows(0)("FECHARENDICION"))
        ' The TOTAL values are the sums set up in Envio, 1150 and 550, sorted so row order does
        ' not matter.
        Assert.Equal({1150D, 550D}, env.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("TOTAL"))).OrderByDescending(Function(x) x).ToArray())
        Dim envios As DataTable = d.DsRecorrerDescripcionenvios(cod).Tables(0)
        Assert.Equal(2, envios.Rows.Count)
        Assert.True(IsDBNull(envios.Rows(0)("RENDIDO")))
        Assert.Equal("Juan", envios.Rows(0)("CHOFER"))
    End Sub

    <Fact>
    Public Sub D7_DesgloseDeUnCierre()
        Dim c As New Caja
        Dim b1 As Long = c.Billete("50M", "Cincuenta mil", 50000)
        Dim b2 As Long = c.Billete("10M", "Diez mil", 10000)
        ' Creates a cash closing for c.NumCaja; its code links the breakdown below.
        Dim cierre As Long = Bd.Alta("CAJACIERRE", "NUMCIERRE, NUMCAJA, CODEMPRESA", c.NumCaja, c.Emp)
        Dim desglose As Long = Bd.Alta("DESGLOSEBILLETE", "CODDESGLOSE, NUMCIERRE, CODEMPRESA", cierre, c.Emp)
        ' Two rows are in the company's currency, and a third holds the same 10000 banknote in
        ' currency 999. Only two rows are expected back, so the query must leave that third row
        ' out.
        Bd.Tabla("INSERT INTO DESGLOSEBILLETEDET(CODDESGLOSE, CODMONEDA, CODBILLETE, CANTIDAD, IMPORTE) VALUES(@p0, @p1, @p2, 5, 50000), (@p0, @p1, @p3, 2, 10000), (@p0, 999, @p3, 1, 10000)", desglose, c.Moneda, b1, b2)
        Dim dt As DataTable = New SentDesglose.SentDesglose().DsRecorrerDesglose(CStr(cierre), c.Moneda)
        Assert.Equal(2, dt.Rows.Count)
        ' ToDictionary throws on a repeated description, so this also checks that there is one row
        ' per banknote.
        Dim importes = dt.Rows.Cast(Of DataRow).ToDictionary(Function(r) CStr(r("BILLETE")), Function(r) CDec(r("IMPORTE")))
        ' IMPORTE per banknote is quantity times value: 5 × 50000 = 250000 and 2 × 10000 = 20000.
        Assert.Equal(250000D, CDec(importes("Cincuenta mil")))
        Assert.Equal(20000D, CDec(importes("Diez mil")))
    End Sub

End Class
