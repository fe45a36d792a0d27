Imports System.Configuration
Imports System.Globalization
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the program's host does (es-PY with a 24-hour clock) and parameterised access to the
''' database behind the stand-in, for making catalog rows and reading back what a job wrote.
''' </summary>
Public Module Bd

    Public Sub Preparar()
        Dim c As CultureInfo = CType(New CultureInfo("es-PY").Clone(), CultureInfo)
        c.DateTimeFormat.LongTimePattern = "HH:mm:ss"
        c.DateTimeFormat.ShortTimePattern = "HH:mm"
        Thread.CurrentThread.CurrentCulture = c
        CultureInfo.DefaultThreadCurrentCulture = c
    End Sub

    Public Function Tabla(ByVal sql As String, ByVal ParamArray valores() As Object) As DataTable
        Using cnn As New SqlConnection(ConfigurationManager.ConnectionStrings("BD").ConnectionString)
            Dim cmd As New SqlCommand(sql, cnn)
            For i As Integer = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(valores(i), DBNull.Value))
            Next
            Dim dt As New DataTable
            Call New SqlDataAdapter(cmd).Fill(dt)
            Return dt
        End Using
    End Function

    ''' <summary>First column of the first row, or Nothing.</summary>
    Public Function Valor(ByVal sql As String, ByVal ParamArray valores() As Object) As Object
        Dim dt As DataTable = Tabla(sql, valores)
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0))
    End Function

    Public Function Cuenta(ByVal sql As String, ByVal ParamArray valores() As Object) As Integer
        Return CInt(Valor("SELECT COUNT(*) FROM " & sql, valores))
    End Function

    ''' <summary>Inserts a row whose first column gets a new code (highest + 1) and returns that code.</summary>
    Public Function Alta(ByVal tabla As String, ByVal campos As String, ByVal ParamArray valores() As Object) As Long
        Dim campo As String = campos.Split(","c)(0).Trim()
        Dim cod As Long = CLng(Valor("SELECT ISNULL(MAX(" & campo & "), 0) + 1 FROM " & tabla))
        Dim todos As New List(Of Object) From {cod}
        todos.AddRange(valores)
        Dim nombres As String = String.Join(", ", Enumerable.Range(0, todos.Count).Select(Function(i) "@p" & i))
        Bd.Tabla("INSERT INTO " & tabla & "(" & campos & ") VALUES(" & nombres & ")", todos.ToArray())
        Return cod
    End Function

    ''' <summary>Connections this machine holds open to the server (the port of the "BD" connection string).</summary>
    Public Function Conexiones() As Integer
        Dim puerto As Integer = CInt(New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("BD").ConnectionString).DataSource.Split(","c)(1))
        Return Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections().Count(
            Function(t) t.RemoteEndPoint.Port = puerto AndAlso t.State = Net.NetworkInformation.TcpState.Established)
    End Function

    ''' <summary>
    ''' Runs a job once and then three times more, and checks that those runs opened no connection: a
    ''' connection a run leaves open can't be pooled again. What each run returns (a reader is closed
    ''' first) is kept alive, so a connection it holds is not reclaimed; connections given up earlier
    ''' are closed before the first run.
    ''' </summary>
    Public Sub SinConexionesAbiertas(ByVal trabajo As Func(Of Object))
        GC.Collect()
        GC.WaitForPendingFinalizers()
        SqlConnection.ClearAllPools()
        Dim hechos As New List(Of Object)
        Dim antes As Integer
        For i As Integer = 0 To 3
            If i = 1 Then antes = Conexiones()
            hechos.Add(trabajo())
            If TypeOf hechos(i) Is IDataReader Then CType(hechos(i), IDataReader).Close()
        Next
        Assert.True(Conexiones() <= antes, "the job left a connection open")
        GC.KeepAlive(hechos)
    End Sub

    Public Function Empresa() As Long
        Return Alta("EMPRESA", "CODEMPRESA, NOMFANTASIA", "Prueba")
    End Function

    ''' <summary>A table with the given columns and rows, as the forms build them.</summary>
    Public Function Filas(ByVal columnas As String, ByVal ParamArray valores()() As Object) As DataTable
        Dim dt As New DataTable
        For Each c As String In columnas.Split(","c)
            dt.Columns.Add(c.Trim(), GetType(Object))
        Next
        For Each f As Object() In valores
            dt.Rows.Add(f)
        Next
        Return dt
    End Function

End Module

''' <summary>The catalog rows of a company that the cash jobs read: currency, cash box, branch and so on.</summary>
Public Class Caja
    Public Emp As Long = Bd.Empresa()
    Public Moneda As Long = Bd.Alta("MONEDA", "CODMONEDA, NUMMONEDA, DESMONEDA, PRIORIDAD, CODEMPRESA", "GS", "Guaranies", 1, Emp)
    Public NumCaja As Long = Bd.Alta("CAJA", "NUMCAJA, NUMEROCAJA, CODEMPRESA", "01", Emp)
    Public TipoEgreso As Long = Bd.Alta("TIPOEGRESO", "CODTIPOEGRESO, NUMTIPOEGRESO, DESTIPOEGRESO, PRIORIDAD, CODEMPRESA", "1", "Apertura", 1, Emp)
    ''' <summary>Payment form 1, which the closings give a banknote breakdown; made before any other.</summary>
    Public Efectivo As Long = Contado()
    Public ForCobro As Long = Bd.Alta("TIPOFORMACOBRO", "CODFORCOBRO, NUMFORCOBRO, DESFORCOBRO", "EF", "Efectivo")
    Public Sucursal As Long = Bd.Alta("SUCURSAL", "CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODEMPRESA", "1", "Central", Emp)
    Public Usuario As Long = 3

    Public Sub New()
        Bd.Preparar()
    End Sub

    Public Function Billete(ByVal numero As String, ByVal descripcion As String, ByVal importe As Decimal) As Long
        Return Bd.Alta("BILLETES", "CODBILLETE, NUMBILLETE, DESBILLETE, IMPORTE, CODEMPRESA", numero, descripcion, importe, Emp)
    End Function

    Private Shared Function Contado() As Long
        If Bd.Cuenta("TIPOFORMACOBRO WHERE CODFORCOBRO = 1") = 0 Then Bd.Tabla("INSERT INTO TIPOFORMACOBRO(CODFORCOBRO, NUMFORCOBRO, DESFORCOBRO) VALUES(1, '1', 'Contado')")
        Return 1
    End Function
End Class
