Imports SentZona

Public Class ZonaPruebas

    Public Sub New()
        Bd.Preparar()
    End Sub

    <Fact>
    Public Sub Z1_AgregarModificarEliminarZona()
        Dim emp As Long = Bd.Empresa()
        Dim z As New Zona
        ' Captures the highest zone code, or 0 when the table is empty, so the insert can be
        ' checked to take the next number: a maximum of 41 means code 42.
        Dim antes As Long = CLng(Bd.Valor("SELECT ISNULL(MAX(CODZONA), 0) FROM ZONA"))
        Assert.True(z.Insertar("Z1", "Centro", 7, 3, emp))
        ' Only the first row for this company is read, so the checks assume the insert produced
        ' the company's only zone.
        Dim fila As DataRow = Bd.Tabla("SELECT CODZONA, NUMZONA, DESZONA, CODCIUDAD, CODDEPARTAMENTO FROM ZONA WHERE CODEMPRESA = @p0", emp).Rows(0)
        Dim cod As Long = CLng(fila("CODZONA"))
        Assert.Equal("Centro", fila("DESZONA"))
        ' codCiudad goes to CODDEPARTAMENTO and CODCIUDAD stays NULL
        Assert.Equal(7D, CDec(fila("CODDEPARTAMENTO")))
        Assert.True(IsDBNull(fila("CODCIUDAD")))
        Assert.Equal(antes + 1, cod)

        ' Modificar takes the zone code first, then the same fields as Insertar; the third
        ' argument changes from 7 to 8.
        Assert.True(z.Modificar(cod, "Z1", "Norte", 8, 3, emp))
        fila = Bd.Tabla("SELECT NUMZONA, DESZONA, CODDEPARTAMENTO FROM ZONA WHERE CODZONA = @p0", cod).Rows(0)
        Assert.Equal("Z1", fila("NUMZONA"))
        Assert.Equal("Norte", fila("DESZONA"))
        Assert.Equal(8D, CDec(fila("CODDEPARTAMENTO")))

        ' The number and description passed here are the ones the audit row for the deletion is
        ' expected to record.
        Assert.True(z.Eliminar(cod, "Z1", "Norte", 3, emp))
        Assert.Equal(0, Bd.Cuenta("ZONA WHERE CODZONA = @p0", cod))
        Dim audit As DataTable = Bd.Tabla("SELECT CODIGO, DESCRIPCION, INSERTAR, MODIFICAR, ELIMINAR FROM AUDITORIA WHERE FORMULARIO = 'Zona' AND CODEMPRESA = @p0 ORDER BY CODAUDITORIA", emp)
        ' Each audit row becomes its three flags plus its description, so the insert appears as "1
        ' 0 0 Centro" and the two later rows carry "Norte".
        Assert.Equal({"1 0 0 Centro", "0 1 0 Norte", "0 0 1 Norte"},
                     audit.Rows.Cast(Of DataRow).Select(Function(r) r("INSERTAR") & " " & r("MODIFICAR") & " " & r("ELIMINAR") & " " & r("DESCRIPCION")).ToArray())
    End Sub

    <Fact>
    Public Sub Z1_UnaZonaSinTextoSeGuardaVacia()
        Dim emp As Long = Bd.Empresa()
        ' Nothing for both text fields still succeeds, and the description is read back as an
        ' empty string.
        Assert.True(New Zona().Insertar(Nothing, Nothing, 1, 3, emp))
        Assert.Equal("", Bd.Valor("SELECT DESZONA FROM ZONA WHERE CODEMPRESA = @p0", emp))
    End Sub

    <Fact>
    Public Sub Z2_RecorrerZonas()
        Dim emp As Long = Bd.Empresa()
        ' The returned code serves as the zone's department, so zone A joins to Central, while
        ' depto + 1000 is meant to match no department.
        Dim depto As Long = Bd.Alta("DEPARTAMENTO", "CODDEPARTAMENTO, DESDEPARTAMENTO, CODEMPRESA", "Central", emp)
        Dim z As New Zona
        Assert.True(z.Insertar("A", "Zona A", depto, 3, emp))
        Assert.True(z.Insertar("B", "Zona B", depto + 1000, 3, emp))
        ' Sorting makes codigos(0) zone A, since A was inserted first.
        Dim codigos As Long() = z.DsRecorrerCodigo(emp).Rows.Cast(Of DataRow).Select(Function(r) CLng(r("CODZONA"))).OrderBy(Function(x) x).ToArray()
        Assert.Equal(2, codigos.Length)
        Dim desc As DataTable = z.DsRecorrerDescripcion(codigos(0))
        Assert.Equal("Zona A", desc.Rows(0)("DESZONA"))
        ' The department name is returned under the DESCIUDAD column.
        Assert.Equal("Central", desc.Rows(0)("DESCIUDAD"))
        ' a zone whose department does not exist returns no row (INNER JOIN)
        Assert.Equal(0, z.DsRecorrerDescripcion(codigos(1)).Rows.Count)
    End Sub

    <Fact>
    Public Sub Z3_CiudadesYDepartamentosEnUnaTabla()
        Dim emp As Long = Bd.Empresa()
        Bd.Alta("CIUDAD", "CODCIUDAD, DESCIUDAD, CODEMPRESA", "Luque", emp)
        Bd.Alta("CIUDAD", "CODCIUDAD, DESCIUDAD, CODEMPRESA", "Limpio", emp)
        Bd.Alta("DEPARTAMENTO", "CODDEPARTAMENTO, DESDEPARTAMENTO, CODEMPRESA", "Central", emp)
        Dim z As New Zona
        Dim ciudades As DataTable = z.Ciudad(emp)
        Assert.Equal(2, ciudades.Rows.Count)
        Dim deptos As DataTable = z.Departamento(emp)
        ' Both calls hand back one DataTable instance, so after the second call the cities are
        ' gone: one row, read through DESCRIPCION.
        Assert.Same(ciudades, deptos)
        Assert.Equal("Central", deptos.Rows(0)("DESCRIPCION"))
        Assert.Equal(1, deptos.Rows.Count)
    End Sub

End Class
