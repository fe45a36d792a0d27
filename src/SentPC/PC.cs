/*
 * Stores, changes, deletes and lists the machines (rows of the PC table, keyed by IP within a
 * company) for each company. Every method opens its own connection through ABD and closes it in a
 * finally block. The insert and update run inside a named transaction, and each writes an audit
 * row through Auditoria on the same command, so the change and its audit commit or roll back
 * together. The two DataSet queries have no transaction and return trimmed text columns.
 */
using System;
using System.Data.SqlClient;
using System.Data;
using Microsoft.VisualBasic.CompilerServices;
using Funcion;
using BD;
using SentAuditoria;
namespace SentPC
{
    public class PC
    {
        private string sql;
        private SqlCommand cmd;
        private SqlDataReader dr;
        private SqlDataAdapter da;
        private SqlConnection cnn;
        private ABD ser;
        private Funcion.Funcion max;
        private Auditoria auditoria;
        private Funcion.Funcion sentFuncion;
        private Funcion.Cadenas sentFuncion2;
        private long codA;
        private DataSet ds;
        /// <summary>
        /// Holds the transaction of the write now running; each write replaces it, so one instance
        /// should not run two writes at the same time.
        /// </summary>
        private SqlTransaction myTrans;
        private string strFecha;
        /// <summary>
        /// Culture for Paraguayan Spanish, built with user overrides allowed; no shown method reads
        /// it.
        /// </summary>
        private System.Globalization.CultureInfo formato;
        private DateTime fecha, b;
        public PC()
        {
            ser = new ABD();
            max = new Funcion.Funcion();
            auditoria = new Auditoria();
            sentFuncion = new Funcion.Funcion();
            sentFuncion2 = new Funcion.Cadenas();
            formato = new System.Globalization.CultureInfo("es-PY", true);
        }
        /// <summary>
        /// Returns true once the insert and its audit row have both committed, or false after any
        /// exception, which is swallowed.
        /// </summary>
        public bool Insertar(string Codigo_Ip, string Descripcion_Pc, string Nombre_Pc,
                             long Codigo_De_Usuario, long Codigo_De_Empresa, long Codigo_Sucursal)
        {
            cnn = new SqlConnection();
            cnn = ser.Abrir();
            SqlCommand myCommand = cnn.CreateCommand();
            // BeginTransaction needs an open connection, so ABD.Abrir must hand back an opened
            // one; the transaction name is what the rollback below refers to.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarPc");
            myCommand.Connection = cnn;
            myCommand.Transaction = myTrans;
            try
            {
                sql = "";
                sql = "INSERT INTO PC(CODUSUARIO, CODEMPRESA,CODSUCURSAL, IP, NOMBRE, " +
                      "DESCRIPCION, FECGRA) VALUES (" + Codigo_De_Usuario + ", " +
                      Codigo_De_Empresa + ", " + Codigo_Sucursal + ", @IP, @NOMBRE, @DESCRIPCION, " +
                      "GETDATE())";
                myCommand.CommandText = sql;
                // Null text arguments are stored as empty strings rather than DBNull.
                myCommand.Parameters.AddWithValue("@IP", Codigo_Ip ?? "");
                myCommand.Parameters.AddWithValue("@NOMBRE", Nombre_Pc ?? "");
                myCommand.Parameters.AddWithValue("@DESCRIPCION", Descripcion_Pc ?? "");
                myCommand.ExecuteNonQuery();
                // Clears the parameters because the same command, still bound to this transaction,
                // is passed on to the audit call.
                myCommand.Parameters.Clear();

                // Looks up the branch description and logs it with the IP and name; the numeric
                // flags 1, 0, 0 are the only arguments that differ from the audit call in
                // Modificar.
                auditoria.InsertarTabla("Habilitar Maquina", "Sucursal: " + sentFuncion.Descripcion_Tabla(
                "DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", Conversions.ToString(Codigo_Sucursal), Codigo_De_Empresa), "Ip:" + Codigo_Ip +
                "Nombre Pc: " + Nombre_Pc, 1, 0, 0, Codigo_De_Usuario, Codigo_De_Empresa, myCommand);
                myTrans.Commit();
                return true;
            }
            catch (Exception e)
            {
                // Rolls back to the named transaction; if the rollback itself throws a
                // SqlException, the method still returns false either way.
                try
                {
                    myTrans.Rollback("InsertarPc");
                }
                catch (SqlException ex)
                {
                    if (myTrans.Connection != null)
                    {
                        return false;
                    }
                }
                return false;
            }
            finally
            {
                // Runs after either return, so the connection is closed on success and on failure.
                ser.Cerrar(ref cnn);
            }
        }
        /// <summary>
        /// Deletes every row with this IP in the company; unlike insert and update, it writes no
        /// audit row.
        /// </summary>
        public bool Eliminar(string Codigo_De_Pc, long Codigo_de_Empresa)
        {
            cnn = new SqlConnection();
            cnn = ser.Abrir();
            SqlCommand myCommand = cnn.CreateCommand();
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarPc");
            myCommand.Connection = cnn;
            myCommand.Transaction = myTrans;
            try
            {
                sql = "";
                sql = "DELETE FROM PC WHERE IP = @IP AND CODEMPRESA = " + Codigo_de_Empresa + "";
                myCommand.CommandText = sql;
                myCommand.Parameters.AddWithValue("@IP", Codigo_De_Pc ?? "");
                // The affected row count is ignored, so an IP that matches nothing still commits
                // and returns true.
                myCommand.ExecuteNonQuery();
                myTrans.Commit();
                return true;
            }
            catch (Exception e)
            {
                try
                {
                    myTrans.Rollback("EliminarPc");
                }
                catch (SqlException ex)
                {
                    if (myTrans.Connection != null)
                    {
                        return false;
                    }
                }
                return false;
            }
            finally
            {
                ser.Cerrar(ref cnn);
            }
        }
        /// <summary>
        /// Rewrites name, description, user and branch, and resets FECGRA to the server time, for
        /// the row matching the IP and company. It returns true even when no row matched, because
        /// the row count is not checked.
        /// </summary>
        public bool Modificar(string Codigo_De_Pc, string Nombre_De_Pc, string Descripcion_De_Pc,
                              long Codigo_De_Usuario, long Codigo_De_Empresa, long Codigo_Sucursal)
        {
            cnn = new SqlConnection();
            cnn = ser.Abrir();
            SqlCommand myCommand = cnn.CreateCommand();
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarPc");
            myCommand.Connection = cnn;
            myCommand.Transaction = myTrans;
            try
            {
                sql = "";
                sql = "UPDATE PC SET DESCRIPCION = @DESCRIPCION, NOMBRE = @NOMBRE, CODUSUARIO = " +
                      Codigo_De_Usuario + ", CODSUCURSAL = " + Codigo_Sucursal + ", " +
                      "FECGRA = GETDATE () WHERE IP = @IP" +
                      " and CodEmpresa = " + Codigo_De_Empresa + " ";
                myCommand.CommandText = sql;
                myCommand.Parameters.AddWithValue("@DESCRIPCION", Descripcion_De_Pc ?? "");
                myCommand.Parameters.AddWithValue("@NOMBRE", Nombre_De_Pc ?? "");
                myCommand.Parameters.AddWithValue("@IP", Codigo_De_Pc ?? "");
                myCommand.ExecuteNonQuery();
                myCommand.Parameters.Clear();

                // Audits the update under the same action text as the insert, with the flags 0, 1,
                // 0 to tell the two apart.
                auditoria.InsertarTabla("Habilitar Maquina", "Sucursal: " + sentFuncion.Descripcion_Tabla(
                "DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", Conversions.ToString(Codigo_Sucursal), Codigo_De_Empresa), "Ip:" + Codigo_De_Pc +
                "Nombre Pc: " + Nombre_De_Pc, 0, 1, 0, Codigo_De_Usuario, Codigo_De_Empresa, myCommand);
                myTrans.Commit();
                return true;
            }
            catch (Exception e)
            {
                try
                {
                    myTrans.Rollback("ModificarPc");
                }
                catch (SqlException ex)
                {
                    if (myTrans.Connection != null)
                    {
                        return false;
                    }
                }
                return false;
            }
            finally
            {
                ser.Cerrar(ref cnn);
            }
        }
        /// <summary>
        /// Returns one table holding the trimmed IPs of the company, in ascending order; a company
        /// with no machines gives an empty table.
        /// </summary>
        public DataSet DsRecorrerCodigo(long Codigo_De_Empresa)
        {
            cnn = new SqlConnection();
            cnn = ser.Abrir();
            da = new SqlDataAdapter();
            sql = "";
            sql = "SELECT RTRIM(IP) as IP FROM PC WHERE CODEMPRESA = " + Codigo_De_Empresa + " ORDER BY IP";
            da = new SqlDataAdapter(sql, cnn);
            ds = new DataSet();
            try
            {
                // The adapter is given a connection that is already open, so Fill leaves it open
                // and the finally block closes it.
                da.Fill(ds);
            }
            finally
            {
                ser.Cerrar(ref cnn);
            }
            return ds;
        }
        public DataSet DsRecorrerDescripcion(string Codigo_De_Pc, long Codigo_De_Empresa)
        {
            cnn = new SqlConnection();
            cnn = ser.Abrir();
            da = new SqlDataAdapter();
            sql = "";
            // The inner join on CODSUCURSAL drops any machine whose branch code has no SUCURSAL
            // row; for example, a PC with CODSUCURSAL 7 and no branch 7 gives an empty table.
            sql = "SELECT RTRIM(P.IP) as IP, RTRIM(P.NOMBRE) as NOMBRE, RTRIM(P.DESCRIPCION) as DESCRIPCION, isnull(P.CODSUCURSAL,0) as codsucursal, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL" +
                  " FROM PC P, SUCURSAL S WHERE P.IP = @IP" +
                  " AND P.CodEmpresa = " + Codigo_De_Empresa + " AND P.CODSUCURSAL = S.CODSUCURSAL";
            da = new SqlDataAdapter(sql, cnn);
            da.SelectCommand.Parameters.AddWithValue("@IP", Codigo_De_Pc ?? "");
            ds = new DataSet();
            try
            {
                da.Fill(ds);
            }
            finally
            {
                // Closes the connection even when Fill throws; the exception still propagates to
                // the caller because there is no catch.
                ser.Cerrar(ref cnn);
            }
            return ds;
        }
    }
}
