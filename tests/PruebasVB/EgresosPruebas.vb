Imports SentEgresos

Public Class EgresosPruebas

    ''' <summary>
    ''' Every outflow uses the same type, register, currency and date. cuota and compra default to
    ''' 0, which E1_CeroEsNull shows are stored as NULL, and the new code is taken as the company's
    ''' highest CODEGRESO.
    ''' </summary>
    Private Shared Function Insertar(ByVal c As Caja, ByVal importe As String, Optional ByVal cuota As Integer = 0, Optional ByVal compra As Long = 0) As Long
        Assert.True(New Egresos().Insertar(c.TipoEgreso, cuota, compra, c.NumCaja, importe, c.Moneda, "1", "1", "15/12/2026", "Pago", c.Usuario, c.Emp, c.ForCobro))
        Return CLng(Bd.Valor("SELECT MAX(CODEGRESO) FROM CAJAEGRESOS WHERE CODEMPRESA = @p0", c.Emp))
    End Function

    <Fact>
    Public Sub E1_RegistrarModificarEliminarEgreso()
        Dim c As New Caja
        ' The amount uses a dot decimal separator and is stored as 150000.5.
        Dim cod As Long = Insertar(c, "150000.5")
        Dim fila As DataRow = Bd.Tabla("SELECT IMPORTE, NUMEROCUOTA, CODCOMPRA, FECHAMOVIMIENTO FROM CAJAEGRESOS WHERE CODEGRESO = @p0", cod).Rows(0)
        Assert.Equal(150000.5D, CDec(fila("IMPORTE")))
        Assert.Equal(New Date(2026, 12, 15), fila("FECHAMOVIMIENTO"))
        Dim e As New Egresos
        Assert.True(e.Modificar(cod, c.TipoEgreso, c.NumCaja, "200000", "16/12/2026", "Otro", c.Usuario, c.Emp, c.Moneda, "1", "1", c.ForCobro))
        Assert.Equal(200000D, CDec(Bd.Valor("SELECT IMPORTE FROM CAJAEGRESOS WHERE CODEGRESO = @p0", cod)))
        ' Eliminar receives the outflow's current values, which feed the delete audit row.
        Assert.True(e.Eliminar(cod, c.NumCaja, c.TipoEgreso, "200000", c.Moneda, "1", "1", "16/12/2026", "Otro", c.Usuario, c.Emp))
        Assert.Equal(0, Bd.Cuenta("CAJAEGRESOS WHERE CODEGRESO = @p0", cod))
        Dim audit As DataTable = Bd.Tabla("SELECT DESCRIPCION1, DESCRIPCION2, NUMERO, MONEDA, IMPORTE, INSERTAR, MODIFICAR, ELIMINAR FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Caja - Egreso' AND CODEMPRESA = @p0 ORDER BY CODAUDITORIA", c.Emp)
        ' There is one 'Caja - Egreso' audit row per operation: insert, modify and delete, in that
        ' order by CODAUDITORIA.
        Assert.Equal(3, audit.Rows.Count)
        Assert.Equal("CAJA Nro.: 01", audit.Rows(0)("DESCRIPCION1"))
        Assert.Equal("Concepto: Apertura", audit.Rows(0)("DESCRIPCION2"))
        ' NUMERO holds the outflow code as text.
        Assert.Equal(CStr(cod), audit.Rows(0)("NUMERO"))
        Assert.Equal("Guaranies", audit.Rows(0)("MONEDA"))
        ' Each audit row carries the flag of its own operation.
        Assert.Equal({1, 1, 1}, {audit.Rows(0)("INSERTAR"), audit.Rows(1)("MODIFICAR"), audit.Rows(2)("ELIMINAR")})
    End Sub

    <Fact>
    Public Sub E1_CeroEsNullYOtroCodigoSeGuarda()
        Dim c As New Caja
        Dim compra As Long = Bd.Alta("COMPRAS", "CODCOMPRA, NUMCOMPRA", "F-77")
        Dim sinCompra As Long = Insertar(c, "10")
        Dim conCompra As Long = Insertar(c, "10", 2, compra)
        Dim filas As DataTable = Bd.Tabla("SELECT NUMEROCUOTA, CODCOMPRA FROM CAJAEGRESOS WHERE CODEGRESO IN (@p0, @p1) ORDER BY CODEGRESO", sinCompra, conCompra)
        ' The default cuota 0 and compra 0 are stored as NULL, not as zero.
        Assert.True(IsDBNull(filas.Rows(0)("NUMEROCUOTA")) AndAlso IsDBNull(filas.Rows(0)("CODCOMPRA")))
        ' Non-zero values are stored as given.
        Assert.Equal(2, filas.Rows(1)("NUMEROCUOTA"))
        Assert.Equal(CDec(compra), CDec(filas.Rows(1)("CODCOMPRA")))
    End Sub

    <Fact>
    Public Sub E2_EfectivizarChequeYDeshacer()
        Dim c As New Caja
        Dim banco As Long = Bd.Alta("BANCO", "CODBANCO, NUMBANCO, DESBANCO, CODEMPRESA", "B1", "Banco Uno", c.Emp)
        Dim cobranza As Long = Bd.Alta("COBRANZAS", "CODCOBRANZA")
        Dim numero As String = "CH" & cobranza
        ' This is the cheque to be cashed: it belongs to this company, its number is built from
        ' the cobranza code, and it is linked to that cobranza.
        Bd.Tabla("INSERT INTO CHEQUERECIBIDO(CODBANCO, NUMCHEQUE, IMPORTE, CODCOBRANZA, CODEMPRESA) VALUES(@p0, @p1, 5000, @p2, @p3)", banco, numero, cobranza, c.Emp)
        ' the same number on another company's cheque and on one an earlier outflow cashed
        Dim anterior As Long = Bd.Alta("CAJAEGRESOS", "CODEGRESO, CODEMPRESA", c.Emp)
        Bd.Tabla("INSERT INTO CHEQUERECIBIDO(CODBANCO, NUMCHEQUE, IMPORTE, CODEMPRESA) VALUES(@p0, @p1, 100, @p2)", Bd.Alta("BANCO", "CODBANCO, DESBANCO", "Dos"), numero, Bd.Empresa())
        Bd.Tabla("INSERT INTO CHEQUERECIBIDO(CODBANCO, NUMCHEQUE, IMPORTE, CODEGRESO, CODEMPRESA) VALUES(@p0, @p1, 200, @p2, @p3)", Bd.Alta("BANCO", "CODBANCO, DESBANCO", "Tres"), numero, anterior, c.Emp)
        Dim e As New Egresos
        ' Insertarcopia takes the cheque number as its last argument, with cuota and compra both
        ' 0.
        Assert.True(e.Insertarcopia(c.TipoEgreso, 0, 0, c.NumCaja, "5000", c.Moneda, "1", "1", "15/12/2026", "Cheque", c.Usuario, c.Emp, c.ForCobro, numero))
        Dim cod As Long = CLng(Bd.Valor("SELECT MAX(CODEGRESO) FROM CAJAEGRESOS WHERE CODEMPRESA = @p0", c.Emp))
        ' Only the cheque on banco, the one without an earlier outflow, is linked to the new
        ' outflow.
        Assert.Equal(CDec(cod), CDec(Bd.Valor("SELECT CODEGRESO FROM CHEQUERECIBIDO WHERE NUMCHEQUE = @p0 AND CODBANCO = @p1", numero, banco)))
        ' Exactly one cheque points at the new outflow, so the other two with the same number were
        ' skipped.
        Assert.Equal(1, Bd.Cuenta("CHEQUERECIBIDO WHERE CODEGRESO = @p0", cod))
        ' Cashing the cheque also creates an income row tied to the outflow through CODEGRESO.
        Dim ingreso As DataRow = Bd.Tabla("SELECT TIPOINGRESO, CODFORCOBRO, IMPORTE, OBSERVACION FROM CAJAINGRESOS WHERE CODEGRESO = @p0", cod).Rows(0)
        Assert.Equal(1, ingreso("TIPOINGRESO"))
        Assert.Equal(2D, CDec(ingreso("CODFORCOBRO")))
        Assert.Equal(5000D, CDec(ingreso("IMPORTE")))
        ' The observation embeds the cheque number and the outflow code, each followed by a space.
        Assert.Equal("Ingreso automatico efectivizacion del cheque N° " & numero & " , Egreso N° " & cod & " ", ingreso("OBSERVACION"))
        ' There are two insert audit rows: one for the outflow and one for the automatic income.
        Assert.Equal(2, Bd.Cuenta("AUDITORIAMOVIMIENTO WHERE CODEMPRESA = @p0 AND INSERTAR = 1", c.Emp))

        ' Eliminarcopia takes the outflow code and its values, but no cheque number.
        Assert.True(e.Eliminarcopia(cod, c.NumCaja, c.TipoEgreso, "5000", c.Moneda, "1", "1", "15/12/2026", "Cheque", c.Usuario, c.Emp))
        Assert.Equal(0, Bd.Cuenta("CAJAEGRESOS WHERE CODEGRESO = @p0", cod))
        Assert.Equal(0, Bd.Cuenta("CAJAINGRESOS WHERE CODEGRESO = @p0", cod))
        ' The cashed cheque row itself is gone, not just unlinked.
        Assert.Equal(0, Bd.Cuenta("CHEQUERECIBIDO WHERE NUMCHEQUE = @p0 AND CODBANCO = @p1", numero, banco))
        ' The cheque tied to the earlier outflow is kept.
        Assert.Equal(1, Bd.Cuenta("CHEQUERECIBIDO WHERE NUMCHEQUE = @p0 AND CODEGRESO = @p1", numero, anterior))
        ' The cobranza the cheque came from is deleted too.
        Assert.Equal(0, Bd.Cuenta("COBRANZAS WHERE CODCOBRANZA = @p0", cobranza))
        ' There are two delete audit rows, mirroring the two inserts.
        Assert.Equal(2, Bd.Cuenta("AUDITORIAMOVIMIENTO WHERE CODEMPRESA = @p0 AND ELIMINAR = 1", c.Emp))
    End Sub

    <Fact>
    Public Sub E3_RecorrerEgresosDeUnaCaja()
        Dim c As New Caja
        Dim compra As Long = Bd.Alta("COMPRAS", "CODCOMPRA, NUMCOMPRA", "F-1")
        Dim primero As Long = Insertar(c, "100")
        Insertar(c, "200", 3, compra)
        Dim e As New Egresos
        ' Both outflows of the register and company are listed.
        Dim codigos As DataSet = e.DsRecorrerCodigo(c.NumCaja, c.Emp)
        Assert.Equal(2, codigos.Tables(0).Rows.Count)
        Dim fila As DataRow = e.DsRecorrerDescripcion(primero, c.Emp).Tables(0).Rows(0)
        Assert.Equal("15/12/2026", fila("FECHAMOVIMIENTO"))
        ' A NULL cuota and purchase number come back as empty strings, while CODCOMPRA comes back
        ' as 0.
        Assert.Equal("", fila("NUMEROCUOTA"))
        Assert.Equal("", fila("NUMCOMPRA"))
        Assert.Equal(0D, CDec(fila("CODCOMPRA")))
        Assert.Equal("Efectivo", fila("DESFORCOBRO"))
        ' FECGRA is a text label with the recording date as dd/MM/yyyy followed by the time, so
        ' only its prefix is compared.
        Assert.StartsWith("FECHA GRABACION : " & Date.Today.ToString("dd/MM/yyyy") & " HORA: ", CStr(fila("FECGRA")))
        ' primero + 1 relies on the second outflow getting the next code.
        fila = e.DsRecorrerDescripcion(primero + 1, c.Emp).Tables(0).Rows(0)
        Assert.Equal("3", fila("NUMEROCUOTA"))
        Assert.Equal("F-1", fila("NUMCOMPRA"))
    End Sub

    <Fact>
    Public Sub E4_UltimasCotizacionesEnLasTresClases()
        Dim c As New Caja
        Dim dolar As Long = Bd.Alta("MONEDA", "CODMONEDA, NUMMONEDA, DESMONEDA, CODEMPRESA", "US", "Dolar", c.Emp)
        ' The dollar has two quotes, and the later one, 7300.5 / 7400, is the one expected.
        Bd.Alta("COTIZACION", "CODCOTIZACION, CODMONEDA, CODEMPRESA, FECHAMOVIMIENTO, FACTORCOBRO, FACTORVENTA", dolar, c.Emp, New Date(2026, 12, 1), 7000D, 7100D)
        Bd.Alta("COTIZACION", "CODCOTIZACION, CODMONEDA, CODEMPRESA, FECHAMOVIMIENTO, FACTORCOBRO, FACTORVENTA", dolar, c.Emp, New Date(2026, 12, 14), 7300.5D, 7400D)
        Bd.Alta("COTIZACION", "CODCOTIZACION, CODMONEDA, CODEMPRESA, FECHAMOVIMIENTO, FACTORCOBRO, FACTORVENTA", c.Moneda, c.Emp, New Date(2026, 12, 10), 1D, 1D)
        ' The three classes are checked against the same expected rows.
        Dim lectores As Func(Of SqlDataReader)() = {Function() New Egresos().RecorrerCotizacion(CInt(c.Emp)), Function() New SentCierreCaja.CierreCaja().RecorrerCotizacion(CInt(c.Emp)),
                                                    Function() New SentCobroFacturas.CobroFacturas().RecorrerCotizacion(CInt(c.Emp))}
        For Each leer As Func(Of SqlDataReader) In lectores
            Dim dr As SqlDataReader = leer()
            Dim filas As New List(Of String)
            While dr.Read()
                ' Rows are collected as text so that the sort below makes the comparison
                ' independent of row order.
                filas.Add(dr("DESMONEDA") & " " & dr("FACTORCOBRO") & " " & dr("FACTORVENTA") & " " & dr("FECHA"))
            End While
            dr.Close()
            filas.Sort()
            ' Only the latest quote per currency comes back. The factors show four decimals with a
            ' comma separator, and the date is formatted as dd/MM/yyyy.
            Assert.Equal({"Dolar 7300,5000 7400,0000 14/12/2026", "Guaranies 1,0000 1,0000 10/12/2026"}, filas.ToArray())
            ' closing the reader closes its connection
            Bd.SinConexionesAbiertas(leer)
        Next
    End Sub

End Class
