Imports SentCreditos

Public Class CreditosPruebas

    ''' <summary>A company's bank, account, credit type and deposit; returns bank, deposit code.</summary>
    Private Shared Function Deposito(ByVal c As Caja, Optional ByVal cuenta As String = Nothing) As Long()
        ' banco goes into the account row as CODBANCO and into Insertar as the bank argument. It
        ' also goes back to callers as element 0, which Modificar and the tests reuse.
        Dim banco As Long = Bd.Alta("BANCO", "CODBANCO, NUMBANCO, DESBANCO, CODEMPRESA", "B1", "Banco Uno", c.Emp)
        ' The default account number is "CTA" followed by the bank value, which is why Modificar
        ' and Eliminar rebuild it as "CTA" & d(0). K2 passes "99" to get a deposit in a second
        ' account.
        If cuenta Is Nothing Then cuenta = "CTA" & banco
        ' The NOT EXISTS guard makes the insert do nothing when an account with that number
        ' already exists, so two calls with the same account share one CUENTABANCARIA row.
        Bd.Tabla("INSERT INTO CUENTABANCARIA(NUMCUENTA, DESCRIPCION, CODBANCO, CODMONEDA) SELECT @p0, 'Cuenta corriente', @p1, @p2 WHERE NOT EXISTS(SELECT 1 FROM CUENTABANCARIA WHERE NUMCUENTA = @p0)", cuenta, banco, c.Moneda)
        Dim tipo As Long = Bd.Alta("TIPOCREDITO", "CODTIPOCREDITO, NUMTIPOCREDITO, DESTIPOCREDITO, CODEMPRESA", "D", "Deposito", c.Emp)
        ' The same vacia table is passed as both the cheque and the banknote detail, so the
        ' deposit is first recorded with neither; K1 adds them later through Modificar.
        Dim vacia As DataTable = Bd.Filas("CODBANCO")
        ' After deposit number "77" come the amounts "1000" and "500". The audit asserted in K1
        ' calls them the cheque amount and the cash amount, and K1 reads them back as IMPORTE and
        ' EFECTIVO.
        Assert.True(New SentCreditos.SentCreditos().Insertar(cuenta, "", c.Moneda, banco, tipo, "77", "15/12/2026", "1234567", "1000", "500", "1", "1", 3, CInt(c.Emp), "Deposito del dia", c.Sucursal, vacia, vacia))
        ' The company's highest CODCREDITO right after the insert is taken as the new deposit's
        ' code. The array holds bank, deposit code and credit type code, which the tests read as
        ' d(0), d(1) and d(2).
        Return {banco, CLng(Bd.Valor("SELECT MAX(CODCREDITO) FROM CREDITOS WHERE CODEMPRESA = @p0", c.Emp)), tipo}
    End Function

    ''' <summary>
    ''' Every call rewrites the deposit with the same values: number 78, cheque amount "2000", cash
    ''' "750" and detail "Cambiado". Only the cheque and banknote tables vary, and the second
    ''' argument is what K1 later reads back as FECHAVENTA.
    ''' </summary>
    Private Shared Sub Modificar(ByVal c As Caja, ByVal d As Long(), ByVal cheques As DataTable, ByVal billetes As DataTable)
        Assert.True(New SentCreditos.SentCreditos().Modificar(d(1), "14/12/2026", "CTA" & d(0), c.Moneda, d(0), d(2), 78, "16/12/2026", "1234567", "2000", "750", "1", "1", 3, c.Emp, "Cambiado", c.Sucursal, cheques, billetes))
    End Sub

    ''' <summary>
    ''' Takes one deposit through insert, modify and delete, checking stored columns, cheque and
    ''' banknote rows and the audit trail. It then records a second deposit that carries its details
    ''' from the start.
    ''' </summary>
    <Fact>
    Public Sub K1_RegistrarModificarEliminarDeposito()
        Dim c As New Caja
        Dim d As Long() = Deposito(c)
        Dim fila As DataRow = Bd.Tabla("SELECT NUMDEPOSITO, FECHA, FECHAVENTA, IMPORTE, EFECTIVO FROM CREDITOS WHERE CODCREDITO = @p0", d(1)).Rows(0)
        ' Each value is compared as text. FECHAVENTA is still NULL after the insert, hence "True",
        ' and "1000,00" relies on CStr using a culture with a comma decimal separator and on the
        ' column returning two decimals.
        Assert.Equal({"77", "15/12/2026", "True", "1000,00", "500,00"}, {CStr(fila(0)), CDate(fila(1)).ToString("dd/MM/yyyy"), CStr(IsDBNull(fila(2))), CStr(fila(3)), CStr(fila(4))})
        Dim billete As Long = c.Billete("50M", "Cincuenta mil", 50000)
        ' Two cheques on the deposit's bank and one banknote row whose CODDESGLOSE is 0; the
        ' asserts below show that a new breakdown is created for the deposit.
        Modificar(c, d, Bd.Filas("CODBANCO, NUMCHEQUE", {d(0), "111"}, {d(0), "222"}), Bd.Filas("CODDESGLOSE, CODBILLETE, CANTIDAD, VALOR", {0, billete, 15, "50.000"}))
        fila = Bd.Tabla("SELECT NUMDEPOSITO, FECHAVENTA, IMPORTE, DETALLE FROM CREDITOS WHERE CODCREDITO = @p0", d(1)).Rows(0)
        Assert.Equal("78", fila("NUMDEPOSITO"))
        Assert.Equal(New Date(2026, 12, 14), fila("FECHAVENTA"))
        ' There is one CREDITOSCHEQUE row per cheque in the table passed to Modificar.
        Assert.Equal(2, Bd.Cuenta("CREDITOSCHEQUE WHERE CODCREDITO = @p0", d(1)))
        Dim desglose As Object = Bd.Valor("SELECT CODDESGLOSE FROM DESGLOSEBILLETE WHERE CODCREDITO = @p0", d(1))
        ' The breakdown header's IMPORTE equals Modificar's cash argument 750, not 15 × 50000. The
        ' quantity per banknote is kept separately in DESGLOSEBILLETEDET.
        Assert.Equal(750D, CDec(Bd.Valor("SELECT IMPORTE FROM DESGLOSEBILLETEDETALLE WHERE CODDESGLOSE = @p0", desglose)))
        Assert.Equal(15, Bd.Valor("SELECT CANTIDAD FROM DESGLOSEBILLETEDET WHERE CODDESGLOSE = @p0", desglose))

        ' Eliminar takes the code as a string plus the deposit's current values (number 78,
        ' detail, amounts, bank), which supply the text of the delete audit row.
        Assert.True(New SentCreditos.SentCreditos().Eliminar(CStr(d(1)), c.Sucursal, d(2), 78, "Cambiado", c.Moneda, "1", "1", "CTA" & d(0), "2000", "750", d(0), "16/12/2026", 3, CInt(c.Emp)))
        ' Deleting the deposit also removes its cheque rows and banknote quantities, checked
        ' through the breakdown code captured before the delete.
        Assert.Equal(0, Bd.Cuenta("CREDITOS WHERE CODCREDITO = @p0", d(1)))
        Assert.Equal(0, Bd.Cuenta("CREDITOSCHEQUE WHERE CODCREDITO = @p0", d(1)))
        Assert.Equal(0, Bd.Cuenta("DESGLOSEBILLETEDET WHERE CODDESGLOSE = @p0", desglose))
        Dim audit As DataTable = Bd.Tabla("SELECT DESCRIPCION2, IMPORTE, INSERTAR, MODIFICAR, ELIMINAR FROM AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Depósitos' AND CODEMPRESA = @p0 ORDER BY CODAUDITORIA", c.Emp)
        Assert.Equal("Tipo Crédito = Deposito Detalle = Deposito del dia", audit.Rows(0)("DESCRIPCION2"))
        Assert.Equal("Importe Cheque = 1000 Importe efectivo = 500", audit.Rows(0)("IMPORTE"))
        ' Each audit row's three flags are joined: "100" for the insert, "010" for the modify,
        ' "001" for the delete. The exact array also requires exactly three 'Depósitos' rows for
        ' the company.
        Assert.Equal({"100", "010", "001"}, audit.Rows.Cast(Of DataRow).Select(Function(r) r("INSERTAR") & r("MODIFICAR") & r("ELIMINAR")).ToArray())

        ' a deposit recorded with cheques and banknotes keeps them
        Assert.True(New SentCreditos.SentCreditos().Insertar("CTA" & d(0), "", c.Moneda, d(0), d(2), "79", "17/12/2026", "1234567", "1000", "100000", "1", "1", 3, CInt(c.Emp), "Con detalle", c.Sucursal,
                                                             Bd.Filas("CODBANCO, NUMCHEQUE", {d(0), "333"}), Bd.Filas("CODBILLETE, CANTIDAD, VALOR", {billete, 2, "50.000"})))
        Dim nuevo As Object = Bd.Valor("SELECT MAX(CODCREDITO) FROM CREDITOS WHERE CODEMPRESA = @p0", c.Emp)
        Assert.Equal("333", Bd.Valor("SELECT NUMCHEQUE FROM CREDITOSCHEQUE WHERE CODCREDITO = @p0 AND CODBANCO = @p1", nuevo, d(0)))
        Dim billetes As DataTable = New SentCreditos.SentCreditos().DsRecorrerBilletes(CLng(nuevo))
        ' The single banknote line is worth 2 × 50000 = 100000, and Single fails if any other
        ' number of rows comes back.
        Assert.Equal("Cincuenta mil 2 100000", billetes.Rows.Cast(Of DataRow).Select(Function(r) r("BILLETE") & " " & r("CANTIDAD") & " " & CDec(r("IMPORTE")).ToString("0")).Single())
        ' Here the cash argument 100000 and 2 × 50000 coincide, so the header IMPORTE is 100000
        ' either way.
        Assert.Equal(100000D, CDec(Bd.Valor("SELECT DB.IMPORTE FROM DESGLOSEBILLETE D INNER JOIN DESGLOSEBILLETEDETALLE DB ON DB.CODDESGLOSE = D.CODDESGLOSE WHERE D.CODCREDITO = @p0", nuevo)))
    End Sub

    ''' <summary>
    ''' Three Modificar calls on one deposit: the first creates a breakdown, the second reuses its
    ''' code, and the third sends no banknote rows.
    ''' </summary>
    <Fact>
    Public Sub K1_SinBilletesSeBorraElDesgloseAnterior()
        Dim c As New Caja
        Dim d As Long() = Deposito(c)
        Dim billete As Long = c.Billete("1M", "Mil", 1000)
        ' CODDESGLOSE 0 lets Modificar create the breakdown, whose code is then read from
        ' DESGLOSEBILLETE to feed the next call.
        Modificar(c, d, Bd.Filas("CODBANCO"), Bd.Filas("CODDESGLOSE, CODBILLETE, CANTIDAD, VALOR", {0, billete, 3, "1.000"}))
        Dim desglose As Object = Bd.Valor("SELECT CODDESGLOSE FROM DESGLOSEBILLETE WHERE CODCREDITO = @p0", d(1))
        ' an existing breakdown is replaced, not duplicated
        Modificar(c, d, Bd.Filas("CODBANCO"), Bd.Filas("CODDESGLOSE, CODBILLETE, CANTIDAD, VALOR", {desglose, billete, 4, "1.000"}))
        ' The quantity went from 3 to 4 under the same breakdown code, so the row was updated in
        ' place.
        Assert.Equal(4, Bd.Valor("SELECT CANTIDAD FROM DESGLOSEBILLETEDET WHERE CODDESGLOSE = @p0", desglose))
        ' Called with Bd.Filas("CODBILLETE") and no row values, Modificar is expected to drop both
        ' the breakdown header and its detail rows.
        Modificar(c, d, Bd.Filas("CODBANCO"), Bd.Filas("CODBILLETE"))
        Assert.Equal(0, Bd.Cuenta("DESGLOSEBILLETE WHERE CODCREDITO = @p0", d(1)))
        Assert.Equal(0, Bd.Cuenta("DESGLOSEBILLETEDET WHERE CODDESGLOSE = @p0", desglose))
    End Sub

    <Fact>
    Public Sub K2_RecorrerDepositos()
        Dim c As New Caja
        Dim d As Long() = Deposito(c)
        ' This second deposit into account "99" only serves to show that DsRecorrerCodigo leaves
        ' it out.
        Deposito(c, "99")
        Dim s As New SentCreditos.SentCreditos
        ' deposits into account 99 are left out of the list
        Assert.Equal(CStr(d(1)), s.DsRecorrerCodigo(c.Emp).Tables(0).Rows.Cast(Of DataRow).Single()("CODCREDITO"))
        ' DsRecorrerDescripcion takes the code as a string and returns dates as text: the deposit
        ' date as dd/MM/yyyy and the NULL FECHAVENTA as an empty string.
        Dim fila As DataRow = s.DsRecorrerDescripcion(CStr(d(1)), c.Emp).Tables(0).Rows(0)
        Assert.Equal("Banco Uno", fila("DESBANCO"))
        Assert.Equal("Cuenta corriente", fila("DESCRIPCION"))
        Assert.Equal("15/12/2026", fila("FECHA"))
        Assert.Equal("", fila("FECHAVENTA"))
        Assert.Equal("Deposito", fila("DESTIPOCREDITO"))
    End Sub

    ''' <summary>
    ''' Adds CONCILIAR, set True only on the row whose CODCREDITO equals cod, and sets
    ''' FECHACONCILIACION1 on every row; the reconcile and undo calls read these two columns.
    ''' Columns.Add throws if the column already exists, so each table can be marked once, and every
    ''' call below marks a freshly loaded table.
    ''' </summary>
    Private Shared Function Marcar(ByVal dt As DataTable, ByVal cod As Long) As DataTable
        dt.Columns.Add("CONCILIAR", GetType(Boolean))
        dt.Columns.Add("FECHACONCILIACION1", GetType(String))
        For Each r As DataRow In dt.Rows
            ' CLng fails on a NULL CODCREDITO, so every row handed in must carry a code.
            r("CONCILIAR") = CLng(r("CODCREDITO")) = cod
            r("FECHACONCILIACION1") = "20/12/2026"
        Next
        Return dt
    End Function

    <Fact>
    Public Sub K3_K4_ConciliarYDesconciliar()
        Dim c As New Caja
        Dim uno As Long = Deposito(c)(1)
        Dim otro As Long = Deposito(c)(1)
        Dim s As New SentCreditos.SentCreditos
        ' With an empty first argument, both unreconciled deposits of the company come back.
        Dim pendientes As DataTable = s.DsConciliar("", c.Emp)
        Assert.Equal(2, pendientes.Rows.Count)
        ' Only uno is marked; otro is in the same table but must stay unreconciled.
        Assert.True(s.Conciliar("20/12/2026", Marcar(pendientes, uno), "Banco Uno", "CTA", "31/12/2026", 3, c.Emp))
        Assert.Equal(New Date(2026, 12, 20), Bd.Valor("SELECT FECHACONCILIACION FROM CREDITOS WHERE CODCREDITO = @p0", uno))
        Assert.True(IsDBNull(Bd.Valor("SELECT FECHACONCILIACION FROM CREDITOS WHERE CODCREDITO = @p0", otro)))
        ' The reconcile writes one audit row, with CANTIDAD '1' for the single marked row.
        Assert.Equal(1, Bd.Cuenta("AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Conciliación de Depósitos' AND CANTIDAD = '1' AND CODEMPRESA = @p0", c.Emp))
        ' a new instance reconciles and undoes as well
        Assert.True(New SentCreditos.SentCreditos().Conciliar("20/12/2026", Marcar(s.DsConciliar("", c.Emp), otro), "Banco Uno", "CTA", "31/12/2026", 3, c.Emp))
        ' After the second pass, no deposit of the company is left without a reconciliation date.
        Assert.Equal(0, Bd.Cuenta("CREDITOS WHERE FECHACONCILIACION IS NULL AND CODEMPRESA = @p0", c.Emp))

        Dim conciliados As DataTable = s.DsDesconciliar("", c.Emp)
        ' DsDesconciliar returns FECHACONCILIACION as dd/MM/yyyy text for both reconciled
        ' deposits.
        Assert.Equal({"20/12/2026", "20/12/2026"}, conciliados.Rows.Cast(Of DataRow).Select(Function(r) r("FECHACONCILIACION")).ToArray())
        Assert.True(New SentCreditos.SentCreditos().Desconciliar(Marcar(conciliados, uno), "Banco Uno", "CTA", "31/12/2026", 3, c.Emp))
        ' Once uno is undone, only otro keeps a reconciliation date.
        Assert.Equal(CDec(otro), CDec(Bd.Valor("SELECT CODCREDITO FROM CREDITOS WHERE FECHACONCILIACION IS NOT NULL AND CODEMPRESA = @p0", c.Emp)))
        Assert.Equal(1, Bd.Cuenta("AUDITORIAMOVIMIENTO WHERE FORMULARIO = 'Desconciliación de Depósitos' AND CODEMPRESA = @p0", c.Emp))
    End Sub

    <Fact>
    Public Sub K5_ChequesDeUnDepositoYPorDepositar()
        Dim c As New Caja
        Dim d As Long() = Deposito(c)
        ' Two cheque states are created, and the one with NUMESTADO "1" is given to A3 only.
        Dim alDia As Long = Bd.Alta("ESTADOCHEQUE", "CODESTADO, NUMESTADO", "0")
        Dim rechazado As Long = Bd.Alta("ESTADOCHEQUE", "CODESTADO, NUMESTADO", "1")
        Dim campos As String = "(CODBANCO, NUMCHEQUE, LIBRADOR, FECHAVCTO, IMPORTE, CODESTADO, CODEMPRESA) VALUES(@p0, @p1, 'Gomez', @p2, 1500, @p3, @p4)"
        Bd.Tabla("INSERT INTO CHEQUERECIBIDO" & campos, d(0), "A1", New Date(2026, 12, 20), alDia, c.Emp)
        Bd.Tabla("INSERT INTO CHEQUERECIBIDO" & campos, d(0), "A2", New Date(2026, 12, 21), alDia, c.Emp)
        Bd.Tabla("INSERT INTO CHEQUERECIBIDO" & campos, d(0), "A3", New Date(2026, 12, 21), rechazado, c.Emp)
        ' @p1 comes before @p0 in the VALUES list. The bank (@p0, as elsewhere) goes into CODBANCO
        ' and the deposit code into CODFORMACOBRO.
        Bd.Tabla("INSERT INTO CAJACHEQUESRECIBIDOS(CODINGRESO, CODFORMACOBRO, CODBANCO, NUMCHEQUE, LIBRADOR, FECHAVCTO, IMPORTE, CODESTADO, CODEMPRESA) VALUES(0, @p1, @p0, @p2, 'Caja', @p3, 700, @p4, @p5)", d(0), d(1), "B1", New Date(2026, 12, 22), alDia, c.Emp)
        Dim s As New SentCreditos.SentCreditos
        ' Three of the four cheques are offered: A1 and A2 from CHEQUERECIBIDO and B1 from
        ' CAJACHEQUESRECIBIDOS. A3, the only one in the "1" state, is left out here and again at
        ' the end.
        Assert.Equal(3, s.DsRecorrerDatosChequeSinDepositar(c.Emp, "").Rows.Count)
        Assert.Equal("Gomez", s.DsRecorrerDatosCheque(d(0), "A1").Rows(0)("LIBRADOR"))
        Modificar(c, d, Bd.Filas("CODBANCO, NUMCHEQUE", {d(0), "A1"}, {d(0), "B1"}), Bd.Filas("CODBILLETE"))
        Dim cheques As DataTable = s.DsRecorrerCheque(d(1))
        ' CODCHEQUE numbers the cheques 1 and 2 within the deposit, and VENCIMIENTO comes back as
        ' dd/MM/yyyy text. The strings are sorted so the check does not depend on row order.
        Assert.Equal({"1 A1 20/12/2026", "2 B1 22/12/2026"}, cheques.Rows.Cast(Of DataRow).Select(Function(r) r("CODCHEQUE") & " " & r("NUMCHEQUE") & " " & r("VENCIMIENTO")).OrderBy(Function(x) x).ToArray())
        ' deposited cheques are no longer offered
        Assert.Equal(0, s.DsRecorrerDatosCheque(d(0), "A1").Rows.Count)
        ' With A1 and B1 deposited, only A2 remains.
        Assert.Equal("A2", s.DsRecorrerDatosChequeSinDepositar(c.Emp, "").Rows.Cast(Of DataRow).Single()("NUMCHEQUE"))
    End Sub

    <Fact>
    Public Sub K6_BilletesDeUnDeposito()
        Dim c As New Caja
        Dim d As Long() = Deposito(c)
        Dim b1 As Long = c.Billete("50M", "Cincuenta mil", 50000)
        Dim b2 As Long = c.Billete("10M", "Diez mil", 10000)
        ' The 10000 line is sent first and the 50000 line second.
        Modificar(c, d, Bd.Filas("CODBANCO"), Bd.Filas("CODDESGLOSE, CODBILLETE, CANTIDAD, VALOR", {0, b2, 3, "10.000"}, {0, b1, 2, "50.000"}))
        Dim dt As DataTable = New SentCreditos.SentCreditos().DsRecorrerBilletes(d(1))
        ' The amounts are 2 × 50000 = 100000 and 3 × 10000 = 30000. The expected array is not
        ' sorted, so the test also fixes the row order DsRecorrerBilletes returns, with Cincuenta
        ' mil first.
        Assert.Equal({"Cincuenta mil 2 100000", "Diez mil 3 30000"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("BILLETE") & " " & r("CANTIDAD") & " " & CDec(r("IMPORTE")).ToString("0")).ToArray())
    End Sub

End Class
