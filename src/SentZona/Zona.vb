' Reads and writes rows of the ZONA table through one connection and command held in fields, and
' runs lookup queries on CIUDAD and DEPARTAMENTO. Each public method opens the connection with
' ser.Abrir and closes it with ser.Cerrar in its Finally block, so calls are independent and need
' no fixed order. The three write methods run their statement and then an auditoria.InsertarTabla
' call inside one named ReadCommitted transaction. They commit and return True only after both
' steps succeed, and otherwise roll back and return False. The read methods clear a DataTable
' field, fill it and return it, so every call hands back the same instance.
Imports Funcion.Funcion
Imports SentAuditoria.Auditoria
Imports System.Data.SqlClient
Imports System.Data
Imports BD.ABD

Public Class Zona

    Private funcion As New Funcion.Funcion
    Private auditoria As New SentAuditoria.Auditoria
    Private ser As New BD.ABD
    ''' <summary>
    ''' Created once in the constructor and reused by every method, each of which opens and closes
    ''' it through ser around its own work.
    ''' </summary>
    Private sqlc As SqlConnection
    Private cmd As SqlCommand
    Private myTrans As SqlTransaction
    Private sql As String
    Private dtCodigo As New DataTable("CODIGO")
    Private dtDescripcion As New DataTable("DESCRIPCION")
    ''' <summary>
    ''' Ciudad and Departamento both alias their columns to CODIGO and DESCRIPCION and return this
    ''' same instance, so calling one clears the rows a caller got from the other.
    ''' </summary>
    Private dtCargarCiudad As New DataTable("CIUDAD")
    Private dr As SqlDataReader
    Private da As SqlDataAdapter

    Public Sub New()
        cmd = New SqlCommand
        sqlc = New SqlConnection
    End Sub

    Public Function Insertar(ByVal codigo As String, ByVal descripcion As String, _
                             ByVal codCiudad As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean
        ' Opening the connection and beginning the transaction happen outside the Try, so a
        ' failure here reaches the caller instead of returning False, and ser.Cerrar is not
        ' reached.
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarZona")
        Dim result As Boolean
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' The new key is one more than the current maximum: with CODZONA values 3 and 41 it
            ' becomes 42, and on an empty table ISNULL turns the missing maximum into 0, giving 1.
            ' codCiudad is written into CODDEPARTAMENTO, while CODCIUDAD is stored as NULL.
            sql = "DECLARE @CODIGO AS NUMERIC(18) " & _
                  "SET @CODIGO = (SELECT ISNULL(MAX(CODZONA), 0) + 1 FROM ZONA) " & _
                  "INSERT INTO ZONA(CODZONA, NUMZONA, DESZONA, CODCIUDAD, CODDEPARTAMENTO, CODUSUARIO, CODEMPRESA, FECGRA) " & _
                  "VALUES(@CODIGO, @NUMZONA, @DESZONA, NULL, " & codCiudad & ", " & codUsuario & ", " & codEmpresa & ", GETDATE() )"
            cmd.Parameters.Clear()
            ' A Nothing code or description is stored as an empty string.
            cmd.Parameters.AddWithValue("@NUMZONA", If(codigo, ""))
            cmd.Parameters.AddWithValue("@DESZONA", If(descripcion, ""))
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            ' Parameters are cleared before the audit call so @NUMZONA and @DESZONA do not stay
            ' attached to the shared command it receives.
            cmd.Parameters.Clear()
            ' The audit call gets the command while it is still bound to this transaction, and the
            ' commit comes after it. The flags 1, 0, 0 differ from the 0, 1, 0 of Modificar and
            ' the 0, 0, 1 of Eliminar.
            auditoria.InsertarTabla("Zona", codigo, descripcion, 1, 0, 0, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            Result = True
        Catch ex As Exception
            Try
                ' If the rollback itself throws while the transaction still has a connection,
                ' False is returned at once, and the Finally block still closes the connection.
                myTrans.Rollback("InsertarZona")
            Catch exrb As Exception
                If Not myTrans.Connection Is Nothing Then
                    Result = False
                    Return Result
                End If
            End Try
            Result = False
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return Result
    End Function

    Public Function Modificar(ByVal codigo As Long, ByVal numcodigo As String, ByVal descripcion As String, _
                              ByVal codZona As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarZona")
        Dim result As Boolean
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' codZona is written into CODDEPARTAMENTO and the row is matched by the numeric
            ' codigo; numcodigo is only passed to the audit entry.
            sql = "UPDATE ZONA " & _
                  "SET DESZONA = @DESZONA, CODDEPARTAMENTO = " & codZona & ", " & _
                  "CODUSUARIO = " & codUsuario & ", FECGRA = GETDATE() " & _
                  "WHERE CODZONA = " & codigo & ""
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@DESZONA", If(descripcion, ""))
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            auditoria.InsertarTabla("Zona", numcodigo, descripcion, 0, 1, 0, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            Result = True
        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarZona")
            Catch exrb As Exception
                If Not myTrans.Connection Is Nothing Then
                    Result = False
                    Return Result
                End If
            End Try
            ' Unlike Insertar and Eliminar, this method also shows the exception text in a message
            ' box before returning False.
            MsgBox(ex.ToString())
            Result = False
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return Result
    End Function

    Public Function Eliminar(ByVal codigo As Long, ByVal numcodigo As String, ByVal descripcion As String, _
                             ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarZona")
        Dim result As Boolean
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' The row count from ExecuteNonQuery is not checked, so deleting a CODZONA that does
            ' not exist still audits, commits and returns True.
            sql = "DELETE FROM ZONA WHERE CODZONA = " & codigo & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            auditoria.InsertarTabla("Zona", numcodigo, descripcion, 0, 0, 1, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            Result = True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarZona")
            Catch exrb As Exception
                If Not myTrans.Connection Is Nothing Then
                    Result = False
                    Return Result
                End If
            End Try
            Result = False
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return Result
    End Function

    Public Function DsRecorrerCodigo(ByVal codigo As Long) As DataTable
        ' Rows are cleared first so the table holds only this call's results, while columns from
        ' earlier fills remain. Errors are swallowed and the table is returned as it stands.
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT CODZONA FROM ZONA WHERE CODEMPRESA = " & codigo & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function

    Public Function DsRecorrerDescripcion(ByVal codigo As Long) As DataTable
        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' CODDEPARTAMENTO and DESDEPARTAMENTO come back under the names CODCIUDAD and DESCIUDAD.
        ' Because of the INNER JOIN, a zone whose CODDEPARTAMENTO is NULL or matches no
        ' DEPARTAMENTO row gives an empty table, not a row with 0.
        sql = "SELECT RTRIM(Z.NUMZONA) AS NUMZONA, RTRIM(Z.DESZONA) AS DESZONA, " & _
              "ISNULL(Z.CODDEPARTAMENTO,0) AS CODCIUDAD, RTRIM(C.DESDEPARTAMENTO) AS DESCIUDAD " & _
              "FROM ZONA Z INNER JOIN DEPARTAMENTO C ON Z.CODDEPARTAMENTO = C.CODDEPARTAMENTO " & _
              "WHERE Z.CODZONA = " & codigo & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
            ' A failure is shown in a message box, and the cleared table is still returned.
            MsgBox(ex.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function

    Public Function Ciudad(ByVal codempresa As Long) As DataTable
        dtCargarCiudad.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT CODCIUDAD AS CODIGO, DESCIUDAD AS DESCRIPCION FROM CIUDAD WHERE CODEMPRESA = " & codempresa & " "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCargarCiudad)
        Catch ex As Exception
            MsgBox(ex.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCargarCiudad
    End Function

    Public Function Departamento(ByVal codempresa As Long) As DataTable
        ' This fills the same table that Ciudad returns, so its city rows are replaced by
        ' department rows here.
        dtCargarCiudad.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT CODDEPARTAMENTO AS CODIGO, DESDEPARTAMENTO AS DESCRIPCION FROM DEPARTAMENTO WHERE CODEMPRESA = " & codempresa & " "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCargarCiudad)
        Catch ex As Exception
            MsgBox(ex.ToString())
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCargarCiudad
    End Function

End Class
