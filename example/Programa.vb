Imports System.Globalization
Imports System.Threading

''' <summary>
''' The library's example: it does the host program's part (the regional settings of a Paraguayan
''' machine, the "BD" connection string in App.config) and then uses the classes as a form would.
''' </summary>
Module Programa

    Sub Main()
        Dim cultura As CultureInfo = CType(New CultureInfo("es-PY").Clone(), CultureInfo)
        cultura.DateTimeFormat.LongTimePattern = "HH:mm:ss"
        cultura.DateTimeFormat.ShortTimePattern = "HH:mm"
        Thread.CurrentThread.CurrentCulture = cultura

        Const empresa As Long = 1, usuario As Long = 1
        Dim zona As New SentZona.Zona
        If Not zona.Insertar("CEN", "Centro", 1, usuario, empresa) Then Throw New Exception("No se pudo agregar la zona")
        Dim codZona As Long = zona.DsRecorrerCodigo(empresa).Rows.Cast(Of DataRow).Max(Function(r) CLng(r("CODZONA")))
        Console.WriteLine("Zona agregada: codigo " & codZona)

        Dim sucursal As New SentSucursal.Sucursal
        If Not sucursal.Insertar("01", "Casa central", CStr(codZona), "Palma 123", "021 400 000", usuario, empresa, "123", "0") Then Throw New Exception("No se pudo agregar la sucursal")
        Dim codSucursal As Long = sucursal.DsRecorrerCodigo(empresa).Rows.Cast(Of DataRow).Max(Function(r) CLng(r("CODSUCURSAL")))
        Dim fila As DataRow = sucursal.DsRecorrerDescripcion(codSucursal).Rows(0)
        Console.WriteLine("Sucursal leida: " & fila("NUMSUCURSAL") & " " & fila("DESSUCURSAL") & ", " & fila("DIRECCION") & " " & fila("NUMEROCASA") &
                          ", tel. " & fila("TELEFONO") & ", zona " & fila("CODZONA") & " " & fila("DESZONA"))
    End Sub

End Module
