Imports SentRangoComprobanteDetalle

Public Class RangoPruebas

    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test gets its own Caja, voucher type
    ''' and ip string.
    ''' </summary>
    Private ReadOnly c As New Caja
    Private ReadOnly comp As Long = Bd.Alta("TIPOCOMPROBANTE", "CODCOMPROBANTE, NUMTIPOCOMPRO, DESCOMPROBANTE, CODEMPRESA", "FC", "Factura", c.Emp)
    ''' <summary>
    ''' ip ends in the voucher code, so DETPC rows of different tests differ as long as their comp
    ''' values differ.
    ''' </summary>
    Private ReadOnly ip As String = "127.1.1." & comp

    ''' <summary>
    ''' Inserts the range 100 to 200 with last number 150 and the given validity; the other values
    ''' are fixed.
    ''' </summary>
    Private Function Insertar(ByVal r As SentRangoComprobanteDetalle.SentRangoComprobanteDetalle, ByVal validez As String) As Boolean
        Return r.Insertar(c.Emp, c.Sucursal, ip, comp, 100, 200, 150, "Epson", 3, "12345678", validez)
    End Function

    <Fact>
    Public Sub G1_AgregarModificarEliminarRango()
        Dim r As New SentRangoComprobanteDetalle.SentRangoComprobanteDetalle
        Assert.True(Insertar(r, "31/12/2027"))
        Dim fila As DataRow = Bd.Tabla("SELECT RANGO1, RANGO2, ULTIMO, IMPRESORA, VALIDEZ FROM DETPC WHERE IP = @p0", ip).Rows(0)
        ' All five columns are compared through CStr, so the validity date is read back in
        ' dd/MM/yyyy form.
        Assert.Equal({"100", "200", "150", "Epson", "31/12/2027"}, fila.ItemArray.Select(Function(x) CStr(x)).ToArray())
        ' The row is found by company, branch, ip and voucher type, and its range, last number,
        ' printer and timbrado are replaced.
        Assert.True(r.Modificar(c.Emp, c.Sucursal, ip, comp, 1, 500, 10, "HP", 3, "87654321", "30/06/2028"))
        Assert.Equal(500D, CDec(Bd.Valor("SELECT RANGO2 FROM DETPC WHERE IP = @p0", ip)))
        ' an empty validity goes into the DATETIME column as SQL Server reads '': 1900-01-01
        Assert.True(r.Modificar(c.Emp, c.Sucursal, ip, comp, 1, 600, 12, "Epson TM-U220", 3, "12345678", ""))
        ' CargarDetPc returns VALIDEZ already as text.
        Dim det As DataRow = r.CargarDetPc(c.Emp, ip, c.Sucursal).Rows(0)
        Assert.Equal({"600", "12", "Epson TM-U220", "12345678", "01/01/1900"}, {CStr(det("RANGO2")), CStr(det("ULTIMO")), det("IMPRESORA"), det("NROTIMBRADO"), det("VALIDEZ")})
        ' Eliminar gets the range values as strings for the audit row.
        Assert.True(r.Eliminar(3, c.Emp, c.Sucursal, ip, comp, "1", "500", "10"))
        Assert.Equal(0, Bd.Cuenta("DETPC WHERE IP = @p0", ip))
        Dim audit As DataTable = Bd.Tabla("SELECT CODIGO, DESCRIPCION FROM AUDITORIA WHERE FORMULARIO = 'Rango Comprobante' AND CODEMPRESA = @p0 ORDER BY CODAUDITORIA", c.Emp)
        ' The four audit rows come from the insert, the two modifies and the delete.
        Assert.Equal(4, audit.Rows.Count)
        Assert.Equal("Sucursal: Central", audit.Rows(0)("CODIGO"))
        ' The description concatenates the fields with no space after "Ip:".
        Assert.Equal("Ip:" & ip & "Comprobante: FC Rango1: 100 Rango2: 200 Ultimo: 150", audit.Rows(0)("DESCRIPCION"))
    End Sub

    <Fact>
    Public Sub G1_ValidezVaciaQuedaNullYUnFalloDeshaceElAlta()
        Dim r As New SentRangoComprobanteDetalle.SentRangoComprobanteDetalle
        ' a validity that is no date fails the UPDATE after the INSERT: the whole insert rolls back
        Assert.False(Insertar(r, "no es fecha"))
        ' Neither the DETPC row nor its audit row remains after the failed insert.
        Assert.Equal(0, Bd.Cuenta("DETPC WHERE IP = @p0", ip))
        Assert.Equal(0, Bd.Cuenta("AUDITORIA WHERE CODEMPRESA = @p0", c.Emp))
        Assert.True(Insertar(r, ""))
        ' On insert an empty validity is stored as NULL, unlike Modificar, which stores the
        ' DATETIME default shown in G1.
        Assert.True(IsDBNull(Bd.Valor("SELECT VALIDEZ FROM DETPC WHERE IP = @p0", ip)))
        ' the same range twice breaks the key and returns False without a dialog
        Assert.False(Insertar(r, ""))
    End Sub

    <Fact>
    Public Sub G2_G3_ExisteYRangosDeUnaMaquina()
        Dim r As New SentRangoComprobanteDetalle.SentRangoComprobanteDetalle
        ' Before any insert, the machine has no range for this voucher type.
        Assert.False(r.ExisteDetPc(ip, c.Sucursal, c.Emp, comp))
        Assert.True(Insertar(r, "31/12/2027"))
        Dim otro As Long = Bd.Alta("TIPOCOMPROBANTE", "CODCOMPROBANTE, NUMTIPOCOMPRO, DESCOMPROBANTE, CODEMPRESA", "NC", "Nota", c.Emp)
        ' Adds a second voucher type on the same machine, with empty timbrado and validity.
        Assert.True(r.Insertar(c.Emp, c.Sucursal, ip, otro, 1, 50, 0, "Epson", 3, "", ""))
        Assert.True(r.ExisteDetPc(ip, c.Sucursal, c.Emp, comp))
        Dim dt As DataTable = r.CargarDetPc(c.Emp, ip, c.Sucursal)
        ' The NC row's empty validity comes back as an empty string, giving "NC " after the space.
        ' The results are sorted so order does not matter.
        Assert.Equal({"FC 31/12/2027", "NC "}, dt.Rows.Cast(Of DataRow).Select(Function(x) x("NUMTIPOCOMPRO") & " " & x("VALIDEZ")).OrderBy(Function(x) x).ToArray())
    End Sub

    <Fact>
    Public Sub G4_G5_UltimoNumeroYUltimoEnvio()
        Dim r As New SentRangoComprobanteDetalle.SentRangoComprobanteDetalle
        Assert.True(Insertar(r, ""))
        ' Ultimo returns an open reader, which is closed before the next one is opened.
        Dim dr As SqlDataReader = r.Ultimo(comp, ip, c.Emp, c.Sucursal)
        Assert.True(dr.Read())
        Assert.Equal(150D, CDec(dr("ULTIMO")))
        dr.Close()
        ' ModificarUltimo sets the last number directly.
        Assert.True(r.ModificarUltimo(c.Emp, c.Sucursal, ip, comp, 151))
        dr = r.Ultimo(comp, ip, c.Emp, c.Sucursal)
        dr.Read()
        Assert.Equal(151D, CDec(dr("ULTIMO")))
        dr.Close()
        ' With no shipment for the company, UltimoEnvio returns "0".
        Assert.Equal("0", r.UltimoEnvio(c.Emp))
        Dim envio As Long = Bd.Alta("ENVIOS", "CODENVIO, CODEMPRESA", c.Emp)
        ' After one shipment, UltimoEnvio returns that shipment's code as text.
        Assert.Equal(CStr(envio), r.UltimoEnvio(c.Emp))
    End Sub

    <Fact>
    Public Sub G6_DescuentoYComision()
        Dim r As New SentRangoComprobanteDetalle.SentRangoComprobanteDetalle
        Assert.True(Insertar(r, ""))
        ' A fresh range has no maximum discount and reads as 0.
        Assert.Equal(0D, r.MaximoDescuento(comp, ip, c.Emp, c.Sucursal))
        ' "12.5" is stored as 12.5.
        Assert.True(r.ModificarDescuento(c.Emp, c.Sucursal, ip, comp, "5", "12.5", 3))
        Assert.Equal(12.5D, r.MaximoDescuento(comp, ip, c.Emp, c.Sucursal))
        ' The commission is written by plain SQL and then read back through MaximaComision.
        Bd.Tabla("UPDATE DETPC SET TOTALCOMISION = 3.25 WHERE IP = @p0", ip)
        Assert.Equal(3.25D, r.MaximaComision(comp, ip, c.Emp, c.Sucursal))
        ' with no range the reader has no row and the caller gets the exception
        Assert.ThrowsAny(Of Exception)(Function() r.MaximoDescuento(comp, "sin rango", c.Emp, c.Sucursal))
    End Sub

    <Fact>
    Public Sub G7_MarcasDeActivo()
        Dim r As New SentRangoComprobanteDetalle.SentRangoComprobanteDetalle
        Assert.True(Insertar(r, ""))
        ' A new range starts inactive.
        Assert.False(r.ActivoDetPc(ip, c.Sucursal, c.Emp, comp))
        ' Flag 1 marks this voucher type active.
        Assert.True(r.ModificarActivoDetpc(c.Emp, c.Sucursal, ip, comp, 3, 1))
        Assert.True(r.ActivoDetPc(ip, c.Sucursal, c.Emp, comp))
        ' Once one voucher type is active, both per-machine checks report active too.
        Assert.True(r.ActivoDetPc_sincomprobante(ip, c.Sucursal, c.Emp))
        Assert.True(r.ActivoPc(ip, c.Sucursal, c.Emp))
        Assert.True(r.ModificarDescuento(c.Emp, c.Sucursal, ip, comp, "5", "10", 3))
        ' deactivating every voucher type of the machine (code 0) also clears the discount
        Assert.True(r.ModificarActivoDetpc(c.Emp, c.Sucursal, ip, 0, 3, 0))
        Assert.False(r.ActivoPc(ip, c.Sucursal, c.Emp))
        Dim fila As DataRow = Bd.Tabla("SELECT DESCUENTO, TOTALDESCUENTO, USUDESCUENTO FROM DETPC WHERE IP = @p0", ip).Rows(0)
        ' The discount total is reset to 0 and USUDESCUENTO to NULL.
        Assert.Equal(0D, CDec(fila("TOTALDESCUENTO")))
        Assert.True(IsDBNull(fila("USUDESCUENTO")))
    End Sub

End Class
