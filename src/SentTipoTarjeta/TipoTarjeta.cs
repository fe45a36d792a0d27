/*
 * Writes and reads rows of the TipoTarjeta table through SqlClient. Insertar, Modificar and
 * Eliminar each get a connection from ser.Abrir() and start a named ReadCommitted transaction.
 * Each runs one statement on a single command, then hands that same command to
 * auditoria.InsertarTabla before committing, so the audit call gets the command bound to the open
 * transaction. An exception inside the try rolls back and is reported through the return value (0
 * or false) instead of being thrown. The two DsRecorrer methods fill a DataSet without a
 * transaction, either listing one company's codes or loading one record with its related names.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
namespace SentTipoTarjeta
{
	public class TipoTarjeta
	{
		/// <summary>
		/// Every public method reassigns these fields, so cnn, myTrans, sql, b and strFecha only
		/// hold the objects and text of the latest call.
		/// </summary>
		string sql;
		BD.ABD ser;
		Funcion.Funcion max;
        SentAuditoria.Auditoria auditoria;
        SqlCommand cmd;
        DataSet ds;
        SqlDataReader dr;
        SqlDataAdapter da;
        SqlConnection cnn;
        SqlTransaction myTrans;
        string strFecha;
        CultureInfo formato;
        DateTime fecha;
        DateTime b;
        
        public TipoTarjeta()
        {
            ser = new BD.ABD();
            max = new Funcion.Funcion();
            auditoria = new SentAuditoria.Auditoria();
            // Uses es-PY with user overrides enabled; Insertar and Modificar parse the current
            // time with this culture.
            formato = new CultureInfo("es-PY", true);
        }

        /// <summary>
        /// Maps a null string, or "NULL" in any letter case with surrounding blanks (such as " null
        /// "), to DBNull.Value so the column is written as SQL NULL. Any other text is returned
        /// unchanged and untrimmed, and SQL Server converts it to the column type.
        /// </summary>
        private static object ValorSql(string valor)
        {
            if (valor == null || valor.Trim().ToUpper() == "NULL")
            {
                return DBNull.Value;
            }
            return valor;
        }
		
		//-codtarjeta ->valor a insertar para la clave primaria
		//-codEmpresa -> cod_empresa
		//-codUsuario -> variable preestablecida para el usuario
		
		//-numtipotarje -> campo para insertar
		//-destarjeta -> campo para insertar
        
        // Metodo Insertar
        public int Insertar(int codtarjeta, int codUsuario, string codEmpresa, 
                    string numtipotarje, string destarjeta, 
                    string tipo, string codcliente, string comision, string ivacomision, string renta, string ivarenta, string contable, string codtarde, string codprocde)
        {
            // Returns the new codtarjeta on success or 0 on failure; the codtarjeta argument is
            // overwritten below, so its incoming value never reaches the table.
            cnn = new SqlConnection();
            cnn=ser.Abrir();

            int retorno;
            SqlCommand cmd1;
            cmd1 = cnn.CreateCommand();
            // The key comes from max.MaximoMas1 on the same connection, before the transaction
            // begins. checked makes a result outside the int range throw OverflowException here,
            // outside the try, and a result of 0 is turned into 1.
            codtarjeta= checked((int)max.MaximoMas1("codtarjeta", "TipoTarjeta", cnn));
            if ((codtarjeta==0))
            {
                codtarjeta=1;
            }


            // The current time is turned into text and parsed back with the es-PY culture; if that
            // text does not parse, FormatException reaches the caller before any transaction
            // opens. strFecha is then placed in the SQL as a quoted literal, so SQL Server must be
            // able to read its format.
            b = DateTime.Parse( Conversions.ToString(DateAndTime.Now), formato);
            strFecha = Conversions.ToString(b);            
            // Rollback in the catch block reuses this transaction name.
            myTrans=cnn.BeginTransaction(IsolationLevel.ReadCommitted,"TipoTarjetaInsertar");
            cmd1.Connection=cnn;
            cmd1.Transaction=myTrans;

            // Conversion.Val reads only the leading number, so "", "0" or "abc" give 0 and become
            // "NULL", which ValorSql turns into DBNull. "12abc" gives 12, so the text "12abc"
            // itself is sent; if SQL Server cannot convert it, the insert fails and 0 is returned.
            if(Conversion.Val(contable) == 0)
            {
                contable = "NULL";
            }
            if(Conversion.Val(codcliente) == 0)
            {
                codcliente = "NULL";
            }

            try{

                sql="";
                // codtarjeta and codUsuario are inlined as quoted literals and converted by SQL
                // Server, while the caller's text values go through parameters. A null codEmpresa,
                // numtipotarje, destarjeta or tipo is sent as an empty string, not NULL.
                sql="INSERT INTO "+
                    "TipoTarjeta(codtarjeta, CODUSUARIO, CODEMPRESA, numtipotarje, destarjeta, FECGRA, TIPO, CODCLIENTE, COMISION, IVACOMISION, RENTA, IVARENTA, CODPLANCUENTA, CODTIPOTARJETADE,CODPROCESADORATARJETA)  "+
                    "VALUES( '"+
                    Conversions.ToString(codtarjeta)+"', '"+
                    Conversions.ToString(codUsuario)+"', "+
                    "@codempresa, "+
                    "@numtipotarje,"+
                    "@destarjeta,'"+
                    strFecha+"', "+
                    "@tipo, "+
                    "@codcliente, "+
                    "@comision, "+
                    "@ivacomision, "+
                    "@renta, "+
                    "@ivarenta, "+
                    "@contable , "+
                    "@codtarde , " +
                    "@codprocde)";

                cmd1.CommandText = sql;
                cmd1.Parameters.AddWithValue("@codempresa", codEmpresa ?? "");
                cmd1.Parameters.AddWithValue("@numtipotarje", numtipotarje ?? "");
                cmd1.Parameters.AddWithValue("@destarjeta", destarjeta ?? "");
                cmd1.Parameters.AddWithValue("@tipo", tipo ?? "");
                cmd1.Parameters.AddWithValue("@codcliente", ValorSql(codcliente));
                cmd1.Parameters.AddWithValue("@comision", ValorSql(comision));
                cmd1.Parameters.AddWithValue("@ivacomision", ValorSql(ivacomision));
                cmd1.Parameters.AddWithValue("@renta", ValorSql(renta));
                cmd1.Parameters.AddWithValue("@ivarenta", ValorSql(ivarenta));
                cmd1.Parameters.AddWithValue("@contable", ValorSql(contable));
                cmd1.Parameters.AddWithValue("@codtarde", ValorSql(codtarde));
                cmd1.Parameters.AddWithValue("@codprocde", ValorSql(codprocde));
                cmd1.ExecuteNonQuery();
                // Clearing the parameters leaves cmd1, still bound to cnn and myTrans, empty for
                // auditoria.InsertarTabla. Insertar passes the flags 1, 0, 0, Modificar passes 0,
                // 1, 0 and Eliminar passes 0, 0, 1.
                cmd1.Parameters.Clear();
                // Conversions.ToLong throws for a non-numeric codEmpresa such as "A1". Because
                // this happens inside the try after the INSERT has run, the catch rolls the insert
                // back and 0 is returned.
                auditoria.InsertarTabla("TipoTarjeta", numtipotarje, destarjeta, 1, 0, 0, 
                codUsuario, Conversions.ToLong(codEmpresa), cmd1);
                myTrans.Commit();
                retorno=codtarjeta;
            }
            catch(Exception ex)
            {

                // A SqlException from Rollback itself is absorbed; every path through this catch
                // leaves retorno at 0.
                try
                {
                    myTrans.Rollback("TipoTarjetaInsertar");
                    retorno=0;
                }
                catch (SqlException)
                {
                    if(!(myTrans.Connection == null))
                    {
                        retorno=0;
                    }
                    retorno=0;
                }
                retorno=0;

            }
            finally
            {
                // Runs on both the commit and the rollback path, closing the connection obtained
                // above before the method returns.
                cnn.Close();
            }
            return retorno;
        }

        // Metodo Eliminar
		public bool Eliminar(string valor_de_la_clave_primaria, long codusuario, long codempresa)
		{
            // Returns true once the delete and its audit call commit, and false if anything in the
            // try throws. A null key also gives false, because its Trim call fails inside the try.
            cnn = new SqlConnection();
            cnn = ser.Abrir();

            bool retorno;
            SqlCommand cmd1;
            cmd1 = cnn.CreateCommand();

            myTrans =cnn.BeginTransaction(IsolationLevel.ReadCommitted,"EliminarTipoTarjeta");
            cmd1.Connection=cnn;
            cmd1.Transaction=myTrans;

            try
            {
                //Buscamos el valor que se va a eliminar para auditarlo.
                string destarjeta = max.Descripcion_Tabla("DESTARJETA", "TIPOTARJETA", "CODTARJETA", valor_de_la_clave_primaria.Trim(), codempresa);
                string numero = max.Descripcion_Tabla("NUMTIPOTARJE", "TIPOTARJETA", "CODTARJETA", valor_de_la_clave_primaria.Trim(), codempresa);
                
                sql="";
                // The DELETE filters by codtarjeta only; codempresa is used just for the two
                // lookups and the audit. A key that matches no row affects zero rows, which is not
                // checked, so the method still commits and returns true.
                sql="DELETE FROM TipoTarjeta WHERE codtarjeta = @codtarjeta";

                cmd1.CommandText=sql;
                cmd1.Parameters.AddWithValue("@codtarjeta", valor_de_la_clave_primaria.Trim());
                cmd1.ExecuteNonQuery();
                cmd1.Parameters.Clear();

                auditoria.InsertarTabla("TipoTarjeta", numero, destarjeta, 0, 0, 1, 
                codusuario, codempresa, cmd1);

                myTrans.Commit();
                retorno=true;

            }
            catch(Exception ex)
            {

                // As in Insertar, a SqlException from the rollback is absorbed and the result is
                // false on every path.
                try
                {
                    myTrans.Rollback("EliminarTipoTarjeta");
                    retorno=false;
                }
                catch (SqlException)
                {
                    if(!(myTrans.Connection == null))
                    {
                        retorno=false;
                    }
                    retorno=false;
                }
                retorno=false;

            }
            finally
            {
                cnn.Close();
            }
            return retorno;
        }

        // Metodo Modificar
        public bool Modificar(int codtarjeta, int codUsuario, string numtipotarje, string destarjeta, long codempresa, 
        string tipo, string codcliente, string comision, string ivacomision, string renta, string ivarenta, string contable, string codtarde, string codprocde)
        {
            // Returns true on commit and false on any failure in the try. The row is chosen by
            // codtarjeta alone, and numtipotarje is not written to the table; it is only passed to
            // the audit call.
            cnn = new SqlConnection();
            cnn = ser.Abrir();

            bool retorno;
            SqlCommand cmd1;
            cmd1 = cnn.CreateCommand();
            b = DateTime.Parse( Conversions.ToString(DateAndTime.Now), formato);
            strFecha = Conversions.ToString(b);       
            myTrans=cnn.BeginTransaction(IsolationLevel.ReadCommitted,"TipoTarjetaModificar");
            cmd1.Connection=cnn;
            cmd1.Transaction=myTrans;


            // Same rule as in Insertar: a contable or codcliente whose leading number is 0 is
            // stored as NULL.
            if(Conversion.Val(contable) == 0)
            {
                contable = "NULL";
            }
            if(Conversion.Val(codcliente) == 0)
            {
                codcliente = "NULL";
            }

            try
            {

                sql="";
                // CODUSUARIO, FECGRA and the key are inlined as quoted literals; the other changed
                // columns are parameters. A null destarjeta or tipo is sent as an empty string.
                sql="UPDATE TipoTarjeta "+
                    "SET CODUSUARIO = '"+
                    Conversions.ToString(codUsuario)+"', "+
                    "destarjeta = @destarjeta, "+
                    "FECGRA = '" + strFecha + "', "+
                    "TIPO = @tipo, " +
                    "CODCLIENTE = @codcliente, " +
                    "COMISION = @comision, " +
                    "IVACOMISION = @ivacomision, " +
                    "RENTA = @renta, " +
                    "IVARENTA = @ivarenta, " +
                    "CODPLANCUENTA = @contable, " +
                    "CODTIPOTARJETADE = @codtarde, \r\n" +
                    "CODPROCESADORATARJETA = @codprocde \r\n" +
                    "WHERE codtarjeta = '"+
                    Conversions.ToString(codtarjeta)+"'";

                cmd1.CommandText=sql;
                cmd1.Parameters.AddWithValue("@destarjeta", destarjeta ?? "");
                cmd1.Parameters.AddWithValue("@tipo", tipo ?? "");
                cmd1.Parameters.AddWithValue("@codcliente", ValorSql(codcliente));
                cmd1.Parameters.AddWithValue("@comision", ValorSql(comision));
                cmd1.Parameters.AddWithValue("@ivacomision", ValorSql(ivacomision));
                cmd1.Parameters.AddWithValue("@renta", ValorSql(renta));
                cmd1.Parameters.AddWithValue("@ivarenta", ValorSql(ivarenta));
                cmd1.Parameters.AddWithValue("@contable", ValorSql(contable));
                cmd1.Parameters.AddWithValue("@codtarde", ValorSql(codtarde));
                cmd1.Parameters.AddWithValue("@codprocde", ValorSql(codprocde));
                cmd1.ExecuteNonQuery();
                cmd1.Parameters.Clear();

                // Gets the emptied cmd1, still attached to myTrans, so this call comes before the
                // commit and a failure in it rolls back the UPDATE.
                auditoria.InsertarTabla("TipoTarjeta", numtipotarje, destarjeta, 0, 1, 0, 
                codUsuario, codempresa, cmd1);

                myTrans.Commit();
                retorno=true;
            }
            catch(Exception ex)
            {

                try
                {
                    myTrans.Rollback("TipoTarjetaModificar");
                    retorno=false;
                }
                catch (SqlException)
                {
                    if(!(myTrans.Connection == null))
                    {
                        retorno=false;
                    }
                    retorno=false;
                }
                retorno=false;

            }
            finally
            {
                cnn.Close();
            }
            return retorno;
        }

        //Metodo para Recorrer toda la tabla por codigo 
        //del modelo de primer vinculo en esta clase TipoTarjeta 
		public DataSet DsRecorrerCodigo(long cod_empresa)
		{
            // Returns one table with the codtarjeta of every row for the company. There is no try,
            // so connection or query errors reach the caller. Conversion.Str puts a leading space
            // before non-negative numbers, so 5 becomes " 5", which SQL Server ignores.
            cnn = new SqlConnection();
            cnn=ser.Abrir();

            da=new SqlDataAdapter();
            da=new SqlDataAdapter("SELECT codtarjeta FROM TipoTarjeta WHERE CODEMPRESA = "+Conversion.Str(cod_empresa)+"", cnn);
            ds=new DataSet();
            da.Fill(ds);
            cnn.Close();
            return ds;
        }//Fin del metodo DsRecorrer

        //Metodo para Recorrer toda la tabla por descripcion de forma que 
        //se enlace y recorra toda la tabla donde tenga enlace con el caso de uso
        //de esta clase modelo de primer vinculo TipoTarjeta
		public DataSet DsRecorrerDescripcion(long codigo_de_busqueda, long cod_empresa)
		{
            // Loads one record by codtarjeta and company as a single-table DataSet, which is empty
            // when no row matches. The LEFT JOINs keep the row when no processor or TIPOTARJETADE
            // entry exists, and ISNULL then supplies 0 or 'No Asignado'. Client and plan-account
            // values come from correlated subqueries. The client number is cast to at most 10
            // characters, and the name, built as "APELLIDO, NOMBRE", to 40. Plan accounts are also
            // matched on the same company code.
            cnn = new SqlConnection();
            cnn=ser.Abrir();

            da=new SqlDataAdapter();
            da=new SqlDataAdapter("SELECT RTRIM(T.destarjeta) AS destarjeta, "+
                                "RTRIM(T.numtipotarje) AS numtipotarje, "+
                                "ISNULL(T.CODCLIENTE,0) AS CODCLIENTE, "+
                                "ISNULL(T.COMISION,0) AS COMISION, "+
                                "ISNULL(T.IVACOMISION,0) AS IVACOMISION, "+
                                "ISNULL(T.RENTA,0) AS RENTA, "+
                                "ISNULL(T.IVARENTA,0) AS IVARENTA, "+
                                "ISNULL(RTRIM(CAST((SELECT RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE "+
                                "FROM CLIENTES CL WHERE CL.CODCLIENTE = T.CODCLIENTE) AS VARCHAR(10))),'')  AS NUMCLIENTE, "+
                                "ISNULL(rtrim(cast((SELECT RTRIM(RTRIM(CL.APELLIDO)+', '+ RTRIM(CL.NOMBRE)) "+
                                "AS NOMBRECLIENTE FROM CLIENTES CL "+
                                "WHERE CL.CODCLIENTE = T.CODCLIENTE) "+
                                "AS VARCHAR(40))),'') AS NOMBRECLIENTE, "+
                                "isnull(T.CODPLANCUENTA,0) as CODPLANCUENTA, "+
                                "isnull((Select rtrim(PLA.NUMPLANCUENTA) from PLANCUENTAS PLA "+
                                "where PLA.CODPLANCUENTA = T.CODPLANCUENTA and PLA.CODEMPRESA = "+
                                Conversion.Str(cod_empresa)+"), '') as NUMPLANCUENTA, "+
                                "isnull((Select rtrim(PLA.DESPLANCUENTA) "+
                                "from PLANCUENTAS PLA where PLA.CODPLANCUENTA = T.CODPLANCUENTA "+
                                "and PLA.CODEMPRESA = "+Conversion.Str(cod_empresa)+"), '') "+
                                "as DESPLANCUENTA, RTRIM(T.TIPO) AS TIPO  "+
                                ",ISNULL(PD.CODPROCESADORATARJETA, 0) AS CODPROCESADORA, \r\n"+
                                "ISNULL(PD.DESPROCESADORATARJETA, 'No Asignado') AS PROCESADORA, \r\n"+
                                "ISNULL(TD.CODTIPOTARJETADE, 0) AS CODTARJETASET, \r\n"+
                                "ISNULL(TD.DESTIPOTARJETADE, 'No Asignado') AS TARJETASET \r\n "+
                                "FROM TipoTarjeta T\r\n"+
                                "LEFT JOIN TIPOTARJETADE TD ON T.CODTIPOTARJETADE = TD.CODTIPOTARJETADE \r\n" +
                                "LEFT JOIN PROCESADORATARJETA PD ON PD.CODPROCESADORATARJETA = T.CODPROCESADORATARJETA \r\n" +
                                "WHERE T.codtarjeta = "+Conversion.Str(codigo_de_busqueda)+" AND T.CODEMPRESA = "+Conversion.Str(cod_empresa)+" "
                                , cnn);
            // The connection is closed right after Fill, so the caller works with the DataSet
            // disconnected.
            ds=new DataSet();
            da.Fill(ds);
            cnn.Close();
            return ds;
        }//Fin del metodo DsRecorrer
	}//Fin de la clase modelo TipoTarjeta
} //Fin del namespace
