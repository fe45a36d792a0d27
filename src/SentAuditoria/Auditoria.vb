Imports System.Data.SqlClient

''' <summary>
''' The audit trail. Each call writes one row through the command it is handed, so the row commits
''' or rolls back with the caller's transaction, and leaves the command's Parameters empty.
''' </summary>
Public Class Auditoria

    ''' <summary>One row in AUDITORIA for a catalog change (flags 1/0/0 insert, 0/1/0 change, 0/0/1 delete).</summary>
    Public Sub InsertarTabla(ByVal formulario As String, ByVal codigo As String, ByVal descripcion As String,
                             ByVal insertar As Byte, ByVal modificar As Byte, ByVal eliminar As Byte,
                             ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal cmd As SqlCommand)
        Ejecutar(cmd, "INSERT INTO AUDITORIA(CODAUDITORIA, FORMULARIO, CODIGO, DESCRIPCION, INSERTAR, MODIFICAR, ELIMINAR, CODUSUARIO, CODEMPRESA, FECGRA) " &
                 "SELECT ISNULL(MAX(CODAUDITORIA), 0) + 1, @FORMULARIO, @CODIGO, @DESCRIPCION, @INSERTAR, @MODIFICAR, @ELIMINAR, @CODUSUARIO, @CODEMPRESA, GETDATE() FROM AUDITORIA",
                 "@FORMULARIO", formulario, "@CODIGO", codigo, "@DESCRIPCION", descripcion,
                 "@INSERTAR", insertar, "@MODIFICAR", modificar, "@ELIMINAR", eliminar,
                 "@CODUSUARIO", codUsuario, "@CODEMPRESA", codEmpresa)
    End Sub

    ''' <summary>One row in AUDITORIAMOVIMIENTO for a cash or document movement; the values are kept as text.</summary>
    Public Sub InsertarMovimiento(ByVal formulario As String, ByVal descripcion1 As String, ByVal descripcion2 As String,
                                  ByVal numero As String, ByVal moneda As String, ByVal cotizacion1 As String,
                                  ByVal cotizacion2 As String, ByVal fecha1 As String, ByVal fecha2 As String,
                                  ByVal observacion As String, ByVal importe As String, ByVal cantidad As String,
                                  ByVal insertar As Byte, ByVal modificar As Byte, ByVal eliminar As Byte,
                                  ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal cmd As SqlCommand)
        Ejecutar(cmd, "INSERT INTO AUDITORIAMOVIMIENTO(CODAUDITORIA, FORMULARIO, DESCRIPCION1, DESCRIPCION2, NUMERO, MONEDA, COTIZACION1, COTIZACION2, FECHA1, FECHA2, OBSERVACION, IMPORTE, CANTIDAD, INSERTAR, MODIFICAR, ELIMINAR, CODUSUARIO, CODEMPRESA, FECGRA) " &
                 "SELECT ISNULL(MAX(CODAUDITORIA), 0) + 1, @FORMULARIO, @DESCRIPCION1, @DESCRIPCION2, @NUMERO, @MONEDA, @COTIZACION1, @COTIZACION2, @FECHA1, @FECHA2, @OBSERVACION, @IMPORTE, @CANTIDAD, @INSERTAR, @MODIFICAR, @ELIMINAR, @CODUSUARIO, @CODEMPRESA, GETDATE() FROM AUDITORIAMOVIMIENTO",
                 "@FORMULARIO", formulario, "@DESCRIPCION1", descripcion1, "@DESCRIPCION2", descripcion2,
                 "@NUMERO", numero, "@MONEDA", moneda, "@COTIZACION1", cotizacion1, "@COTIZACION2", cotizacion2,
                 "@FECHA1", fecha1, "@FECHA2", fecha2, "@OBSERVACION", observacion, "@IMPORTE", importe,
                 "@CANTIDAD", cantidad, "@INSERTAR", insertar, "@MODIFICAR", modificar, "@ELIMINAR", eliminar,
                 "@CODUSUARIO", codUsuario, "@CODEMPRESA", codEmpresa)
    End Sub

    ' Runs the insert on the caller's command (connection and transaction) with the given name/value
    ' pairs as parameters; a text value of Nothing is stored as NULL.
    Private Sub Ejecutar(ByVal cmd As SqlCommand, ByVal sql As String, ByVal ParamArray valores() As Object)
        cmd.Parameters.Clear()
        For i As Integer = 0 To valores.Length - 1 Step 2
            cmd.Parameters.AddWithValue(CStr(valores(i)), If(valores(i + 1), DBNull.Value))
        Next
        cmd.CommandText = sql
        Try
            cmd.ExecuteNonQuery()
        Finally
            cmd.Parameters.Clear()
        End Try
    End Sub

End Class
