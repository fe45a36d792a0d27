/*
 * Reads and writes rows of the SUCURSAL table on SQL Server and lists zones for selection. Each
 * write method opens the connection through ABD, starts a named ReadCommitted transaction, runs
 * its statement on the shared command, and then hands that same command to the audit call so both
 * writes commit or roll back together. The connection is closed in finally whatever the outcome.
 * Read methods clear a reused DataTable, fill it through an adapter on the shared command and
 * return that same table instance.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Data;
using System.Data.SqlClient;
using Funcion;
using BD;
using SentAuditoria;

namespace SentSucursal
{
	public class Sucursal
	{
		Funcion.Funcion funcion;
		SentAuditoria.Auditoria auditoria;

		BD.ABD ser;
		/// <summary>
		/// Connection, command and transaction are single fields reused by every method, so calls
		/// on one instance share this state and each method rebinds the command before use.
		/// </summary>
		SqlConnection sqlc;
		SqlCommand cmd;
		SqlTransaction myTrans;
		string sql;

		/// <summary>
		/// Each table is created once; a later call clears and refills it, replacing what an
		/// earlier caller received.
		/// </summary>
		DataTable dtCodigo;
		DataTable dtDescripcion;
		DataTable dtZona;
		SqlDataReader dr;
		SqlDataAdapter da;

		public Sucursal()
		{
			funcion = new Funcion.Funcion();
			auditoria = new SentAuditoria.Auditoria();
			ser = new BD.ABD();
			dtCodigo = new DataTable("CODIGO");
			dtDescripcion = new DataTable("DESCRIPCION");
			dtZona = new DataTable("ZONA");
			cmd = new SqlCommand();
			sqlc = new SqlConnection();
		}

		/// <summary>
		/// Turns null into an empty string so the parameter always carries a value; any other text
		/// passes unchanged.
		/// </summary>
		private static object ValorTexto(string valor)
		{
			return valor ?? "";
		}

		/// <summary>
		/// Null or the "NULL" marker, matched after trimming so " NULL " also counts, becomes
		/// DBNull.Value so the column is stored as SQL NULL. Other text goes through as a string
		/// for the server to convert.
		/// </summary>
		private static object ValorNumerico(string valor)
		{
			if (valor == null || valor.Trim() == "NULL") return DBNull.Value;
			return valor;
		}

		public bool Insertar(string codigo, string descripcion, string codzona, string direccion,
							string telefono, Int64 codUsuario, Int64 codEmpresa, string numcasa, string ciudadset)
		{
			ser.Abrir(ref sqlc);
			myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarSucursal");
			cmd.Connection = sqlc; cmd.Transaction = myTrans;

			if (codzona == null) codzona = "NULL";

			// Conversion.Val reads the leading number, so "0", "" or non-numeric text gives 0 and
			// becomes the NULL marker, while "12B" gives 12 and is kept as "12B".
			if (Conversion.Val(numcasa) == 0) numcasa = " NULL ";
			if (string.IsNullOrEmpty(numcasa)) numcasa = " NULL ";
			// Same rule for the city code: a zero or non-numeric value is stored as NULL.
			if (Conversion.Val(ciudadset) == 0) ciudadset = "NULL";

			try
			{
				sql = "";
				// The new key is computed in the same batch as the highest CODSUCURSAL plus one,
				// so 7 gives 8 and an empty table gives 1. User and company ids are placed in the
				// text as numbers; other values go as parameters.
				sql = "DECLARE @CODIGO AS NUMERIC(18) SET @CODIGO = (SELECT ISNULL(MAX(CODSUCURSAL), 0) + 1 FROM SUCURSAL) " +
					  "INSERT INTO SUCURSAL(CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODZONA, DIRECCION, TELEFONO, " +
		  			  "CODUSUARIO, CODEMPRESA, FECGRA, NUMEROCASA,CODCIUDADDE) " + "VALUES(@CODIGO, @NUMSUCURSAL, @DESSUCURSAL, " +
		  			  "@CODZONA, @DIRECCION, @TELEFONO, " + Conversions.ToString(codUsuario) + ", " + Conversions.ToString(codEmpresa) + ", GETDATE(), @NUMEROCASA, @CODCIUDADDE )";
				cmd.CommandText = sql; 
				// Cleared first because the shared command can still hold parameters from an
				// earlier call that failed before its own Clear.
				cmd.Parameters.Clear();
				cmd.Parameters.AddWithValue("@NUMSUCURSAL", ValorTexto(codigo));
				cmd.Parameters.AddWithValue("@DESSUCURSAL", ValorTexto(descripcion));
				cmd.Parameters.AddWithValue("@CODZONA", ValorNumerico(codzona));
				cmd.Parameters.AddWithValue("@DIRECCION", ValorTexto(direccion));
				cmd.Parameters.AddWithValue("@TELEFONO", ValorTexto(telefono));
				cmd.Parameters.AddWithValue("@NUMEROCASA", ValorNumerico(numcasa));
				cmd.Parameters.AddWithValue("@CODCIUDADDE", ValorNumerico(ciudadset));
				cmd.ExecuteNonQuery();
				// Cleared so the audit call gets the command, still on this connection and
				// transaction, without this statement's parameters.
				cmd.Parameters.Clear();

				// The three flags are 1,0,0 here, 0,1,0 in Modificar and 0,0,1 in Eliminar.
				auditoria.InsertarTabla("Sucursal", codigo, descripcion, 1,0, 0, codUsuario, codEmpresa, cmd);

				myTrans.Commit(); return true;
			}
			catch (Exception ex)
			{
				// Every path out of this catch returns false, whether the rollback works or
				// throws.
				try 
				{ myTrans.Rollback("InsertarSucursal"); }
				catch (Exception)
				{ if (myTrans.Connection != null) return false; }
				return false;
			}
			finally { ser.Cerrar(ref sqlc); }
		}

		/// <summary>
		/// Rows are matched by the internal code; numcodigo is used only for the audit row, and
		/// NUMSUCURSAL is not updated.
		/// </summary>
		public bool Modificar(Int64 codigo, string numcodigo, string descripcion, string codzona, string direccion,
							string telefono, Int64 codUsuario, Int64 codEmpresa, string numcasa, string ciudadset)
		{
			ser.Abrir(ref sqlc);
			myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarSucursal");
			cmd.Connection = sqlc; cmd.Transaction = myTrans;

			if (codzona == null) codzona = "NULL";

			if (Conversion.Val(numcasa) == 0) numcasa = " NULL ";
			if (string.IsNullOrEmpty(numcasa)) numcasa = " NULL ";
			if (Conversion.Val(ciudadset) == 0) ciudadset = "NULL";

			try
			{
				sql = "";
				sql = "UPDATE SUCURSAL SET DESSUCURSAL = @DESSUCURSAL, CODZONA = @CODZONA, " +
					  "DIRECCION = @DIRECCION, TELEFONO = @TELEFONO, " +
					  "CODUSUARIO = " + Conversions.ToString(codUsuario) + ", FECGRA = GETDATE(),  NUMEROCASA = @NUMEROCASA, CODCIUDADDE = @CODCIUDADDE \r\n" +
					  "WHERE CODSUCURSAL = " + Conversions.ToString(codigo) + "";
				cmd.CommandText = sql; 
				cmd.Parameters.Clear();
				cmd.Parameters.AddWithValue("@DESSUCURSAL", ValorTexto(descripcion));
				cmd.Parameters.AddWithValue("@CODZONA", ValorNumerico(codzona));
				cmd.Parameters.AddWithValue("@DIRECCION", ValorTexto(direccion));
				cmd.Parameters.AddWithValue("@TELEFONO", ValorTexto(telefono));
				cmd.Parameters.AddWithValue("@NUMEROCASA", ValorNumerico(numcasa));
				cmd.Parameters.AddWithValue("@CODCIUDADDE", ValorNumerico(ciudadset));
				cmd.ExecuteNonQuery();
				cmd.Parameters.Clear();

				auditoria.InsertarTabla("Sucursal", numcodigo, descripcion, 0, 1, 0, codUsuario, codEmpresa, cmd);

				myTrans.Commit(); return true;
			}
			catch (Exception ex)
			{
				try 
				{ myTrans.Rollback("ModificarSucursal"); }
				catch (Exception ex2)
				{ if (myTrans.Connection != null) return false; }
				// Reached when the rollback succeeded, or when it threw and the transaction no
				// longer had a connection.
				Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
				return false;
			}
			finally { ser.Cerrar(ref sqlc); }
		}

		/// <summary>
		/// No parameters are added; the statement needs only the code built into its text.
		/// </summary>
		public bool Eliminar(Int64 codigo, string numcodigo, string descripcion, Int64 codUsuario, Int64 codEmpresa)
		{
			ser.Abrir(ref sqlc);
			myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarSucursal");
			cmd.Connection = sqlc; cmd.Transaction = myTrans;

			try
			{
				sql = "";
				sql = "DELETE FROM SUCURSAL WHERE CODSUCURSAL = " + Conversions.ToString(codigo) + " ";
				cmd.CommandText = sql; 
				cmd.ExecuteNonQuery();

				auditoria.InsertarTabla("Sucursal", numcodigo, descripcion, 0, 0, 1, codUsuario, codEmpresa, cmd);

				myTrans.Commit(); return true;
			}
			catch (Exception ex)
			{
				try 
				{ myTrans.Rollback("EliminarSucursal"); }
				catch (Exception)
				{ if (myTrans.Connection != null) return false; }
				return false;
			}
			finally { ser.Cerrar(ref sqlc); }
		}

		/// <summary>
		/// The argument is compared with CODEMPRESA, so the result lists the CODSUCURSAL of every
		/// branch of one company.
		/// </summary>
		public DataTable DsRecorrerCodigo(Int64 codigo)
		{
			dtCodigo.Rows.Clear();
			ser.Abrir(ref sqlc);
			sql = "";
			sql = "SELECT CODSUCURSAL FROM SUCURSAL WHERE CODEMPRESA = " + Conversions.ToString(codigo) + "";
			try
			{
				cmd.Connection = sqlc; cmd.CommandText = sql; da = new SqlDataAdapter(cmd); da.Fill(dtCodigo);
			}
			catch (Exception ex)
			{
				// On error the exception is shown and the table, already cleared above, is still
				// returned.
				Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
			}
			finally { ser.Cerrar(ref sqlc); }
			return dtCodigo;
		}

		public DataTable DsRecorrerDescripcion(Int64 codigo)
		{
			dtDescripcion.Rows.Clear();
			ser.Abrir(ref sqlc);
			sql = "";
			// Left joins keep the branch when its zone, city or parent branch is missing, and
			// ISNULL fills the gaps; a branch without zone gives CODZONA 0 and DESZONA ' '. The
			// parent comes from a self-join on CODSUCURSALPERTENECE.
			sql = "SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, ISNULL(S.CODZONA,0) AS CODZONA, " +
				"ISNULL(RTRIM(Z.DESZONA),' ') AS DESZONA, RTRIM(S.DIRECCION) AS DIRECCION, RTRIM(S.TELEFONO) AS TELEFONO, " +
		  		"ISNULL(SP.CODSUCURSAL, 0) AS CODSUCURSALPERTENECE, ISNULL(RTRIM(SP.NUMSUCURSAL), '') AS NUMSUCURSALPERTENECE, " +
		  		"ISNULL(RTRIM(SP.DESSUCURSAL), '') AS DESSUCURSALPERTENECE ,ISNULL(S.CODCIUDADDE,0) AS CODCIUDADDE, ISNULL(CSET.DESCIUDADDE,'') AS DESCIUDADDE, ISNULL(S.NUMEROCASA,0) AS NUMEROCASA \r\n" +
		  		"FROM SUCURSAL S LEFT OUTER JOIN ZONA Z ON S.CODZONA = Z.CODZONA LEFT JOIN CIUDADDE CSET ON CSET.CODCIUDADDE = S.CODCIUDADDE\r\n" +
		  		"LEFT OUTER JOIN SUCURSAL SP ON SP.CODSUCURSAL = S.CODSUCURSALPERTENECE WHERE S.CODSUCURSAL = " + Conversions.ToString(codigo) + "";
			try
			{
				cmd.Connection = sqlc; cmd.CommandText = sql; da = new SqlDataAdapter(cmd); da.Fill(dtDescripcion);
			}
			catch (Exception ex)
			{
				Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
			}
			finally { ser.Cerrar(ref sqlc); }
			return dtDescripcion;
		}

		public DataTable Zona(Int64 codEmpresa)
		{
			dtZona.Rows.Clear();
			ser.Abrir(ref sqlc);
			sql = "";
			// Inner joins drop any zone whose city, department or country link is missing.
			// DESCRIPCION reads zone / country / department / city, and rows are sorted by zone
			// name.
			sql = "SELECT (RTRIM(Z.DESZONA)+' / '+RTRIM(P.DESPAIS)+' / '+RTRIM(D.DESDEPARTAMENTO)+' / '+RTRIM(C.DESCIUDAD)) AS DESCRIPCION, Z.CODZONA AS CODIGO " +
				  "FROM ZONA Z INNER JOIN CIUDAD C ON Z.CODCIUDAD = C.CODCIUDAD INNER JOIN DEPARTAMENTO D ON C.CODDEPARTAMENTO = D.CODDEPARTAMENTO " +
		  		  " INNER JOIN PAIS P ON D.CODPAIS = P.CODPAIS WHERE Z.CODEMPRESA = " + Conversions.ToString(codEmpresa) + " ORDER BY Z.DESZONA";
			try
			{
				cmd.Connection = sqlc; cmd.CommandText = sql; da = new SqlDataAdapter(cmd); da.Fill(dtZona);
			}
			catch (Exception ex)
			{
				Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
			}
			finally { ser.Cerrar(ref sqlc); }
			return dtZona;
		}

	}
}
