/*
 * Looks up company-scoped reference data in SQL Server and writes a few records. Each method opens
 * a connection through ser.Abrir and builds its SQL from the caller's table and column names plus
 * a company code. It then returns a DataSet, a scalar, a string, a flag or a live reader, and
 * hands the connection back to ser.Cerrar. All methods share the instance fields ser, cnn, sql and
 * cmd, so each call replaces the previous call's connection and command. Sucursal, Predeterminado,
 * DsRecorrerTabla and both Moneda methods do not create ser, so they use whatever ABD instance an
 * earlier call stored there.
 */
using BD;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Data;
using System.Data.SqlClient;

namespace Funcion
{
    public partial class Funcion
    {
        /// <summary>
        /// Lists every company as CODIGO and trimmed NOMBRE, ordered by trade name, for use as a
        /// pick list; the query has no parameters.
        /// </summary>
        public DataSet Empresa()
        {
            ser = new ABD();
            cnn = new SqlConnection();
            try
            {
                cnn = ser.Abrir();
                sql = "";
                sql = "SELECT CODEMPRESA AS CODIGO, RTRIM(NOMFANTASIA) AS NOMBRE FROM EMPRESA ORDER BY NOMFANTASIA";
                da = new SqlDataAdapter(sql, cnn);
                ds = new DataSet();
                da.Fill(ds);
            }
            catch (Exception)
            {
                // This is the only method here that turns a connection or query failure into a
                // message box; the caller gets an empty DataSet instead of an exception.
                Interaction.MsgBox("No se pudo realizar la Conexión.\r\nVerifique el Servidor.", MsgBoxStyle.Critical | MsgBoxStyle.SystemModal, "Acceso");
                ds = new DataSet();
            }
            finally
            {
                // Runs on success and on failure, so Cerrar also receives a connection that never
                // opened.
                ser.Cerrar(ref cnn);
            }
            return ds;
        }

        /// <summary>
        /// Returns the branches of one company with a display column built as number plus space
        /// plus description, e.g. number 01 and description Centro give "01 Centro".
        /// </summary>
        public DataSet Sucursal(long empresa)
        {
            cnn = new SqlConnection();
            // ser is not assigned here, so an earlier call such as Empresa must already have
            // stored an ABD instance in it.
            cnn = ser.Abrir();
            sql = "";
            // The company code is embedded as a quoted literal, e.g. empresa 5 gives codempresa =
            // '5'; there is no try, so any SQL error reaches the caller.
            sql = "select rtrim(numsucursal) + ' ' + rtrim(dessucursal) as Nombre, codsucursal as Codigo from sucursal where codempresa = '" + Conversions.ToString(empresa) + "' ORDER BY NUMSUCURSAL";
            da = new SqlDataAdapter(sql, cnn);
            ds = new DataSet();
            da.Fill(ds);
            ser.Cerrar(ref cnn);
            return ds;
        }

        /// <summary>
        /// Returns the row of a table marked as the company's default, meaning the priority column
        /// equals 1, with code, trimmed number and trimmed description columns.
        /// </summary>
        public DataSet Predeterminado(string campo_Cod, string campo_Num, string campo_Des, string nombre_tabla, long valor_empresa, string Nombre_Campo_Prioridad = "PRIORIDAD")
        {
            cnn = new SqlConnection();
            cnn = ser.Abrir();
            da = new SqlDataAdapter();
            sql = "";
            // Trimmed columns are aliased back to their own names, so the result keeps the
            // caller's column names; e.g. table MONEDA, company 3 ends with WHERE CODEMPRESA = 3
            // AND PRIORIDAD = 1.
            sql = "SELECT  " + campo_Cod + " , rtrim(" + campo_Num + ") as " + campo_Num + " , rtrim(" + campo_Des + ") as  " + campo_Des + "  FROM " + nombre_tabla + "  WHERE CODEMPRESA = " + Conversions.ToString(valor_empresa) + "  AND " + Nombre_Campo_Prioridad + " = 1";
            da = new SqlDataAdapter(sql, cnn);
            ds = new DataSet();
            da.Fill(ds);
            // Closes through SqlConnection.Close directly rather than through ser.Cerrar.
            cnn.Close();
            return ds;
        }

        /// <summary>
        /// Reports whether the company already has at least one row whose priority column equals 1
        /// in the given table.
        /// </summary>
        public bool ExistePrioridad(string nombre_tabla, string nombre_campo, int codigo_empresa, string nombre_campo_empresa = "codempresa", string campo_prioridad = "prioridad")
        {
            bool result = default(bool);
            ser = new ABD();
            cnn = ser.Abrir();
            sql = "";
            // The CASE always yields one row, because its SELECT has no FROM: a count of 0 gives
            // 'False', and a count of 3 gives 'True'.
            sql = "select case when (select count(*) from " + nombre_tabla + " where " + nombre_campo_empresa + " = " + Conversions.ToString(codigo_empresa) + " and " + campo_prioridad + " = 1) <= 0  then 'False' when (select count(*) from " + nombre_tabla + " where " + nombre_campo_empresa + " = " + Conversions.ToString(codigo_empresa) + " and " + campo_prioridad + " = 1) > 0  then 'True' end as Existe ";
            cmd = new SqlCommand(sql, cnn);
            dr = cmd.ExecuteReader();
            try
            {
                dr.Read();
                // The comparison is text-based and not case-insensitive, so only the exact string
                // True sets the result; any read error leaves the default false.
                if (Operators.ConditionalCompareObjectEqual(dr["Existe"], "True", false))
                {
                    result = true;
                }
                else
                {
                    result = false;
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                dr.Close();
                ser.Cerrar(ref cnn);
                ser.Cerrar(ref cnn);
            }
            return result;
        }

        /// <summary>
        /// Overwrites user, save timestamp and priority on every row of the company in the table;
        /// with the default Valor_de_prioridad of 0 this clears the company's default marker.
        /// </summary>
        public bool EstablerPrioridad(string nombre_tabla, int codigo_usuario, string codigo_empresa, string nombre_campo_usuario = "CODUSUARIO", string nombre_campo_fecha_de_grabacion = "FECGRA", string nombre_campo_empresa = "codempresa", string nombre_campo_prioridad = "prioridad", int Valor_de_prioridad = 0)
        {
            ser = new ABD();
            cnn = ser.Abrir();
            // The current time is turned to a string, parsed with formato and turned back to text,
            // and that text is written into the date column as a quoted literal.
            b = Conversions.ToString(DateTime.Parse(Conversions.ToString(DateAndTime.Now), formato));
            strFecha = b;
            bool result;
            try
            {
                sql = "";
                // e.g. table MONEDA, user 12, company "4" gives UPDATE MONEDA SET CODUSUARIO = 12,
                // FECGRA = '…', prioridad = 0 WHERE codempresa = 4.
                sql = "UPDATE " + nombre_tabla + " SET " + nombre_campo_usuario + " = " + Conversions.ToString(codigo_usuario) + ", " + nombre_campo_fecha_de_grabacion + " = '" + strFecha + "', " + nombre_campo_prioridad + " = " + Conversions.ToString(Valor_de_prioridad) + " WHERE " + nombre_campo_empresa + " = " + codigo_empresa + " ";
                cmd = new SqlCommand(sql, cnn);
                cmd.ExecuteNonQuery();
            }
            catch (Exception)
            {
                // Returning inside the catch still runs the finally block, so the connection is
                // closed before false reaches the caller.
                result = false;
                return result;
            }
            finally
            {
                cnn.Close();
                ser.Cerrar(ref cnn);
            }
            // Reached only when ExecuteNonQuery did not throw; true does not mean that any row
            // matched.
            result = true;
            return result;
        }

        /// <summary>
        /// Returns the trimmed value of one column as NUMCODIGO for rows where the searched column
        /// equals the given value within the company.
        /// </summary>
        public DataSet DsRecorrerTabla(string nombre_campo_devuelto, string nombre_tabla, string campo_buscado, string variable_buscada, long codigo_empresa)
        {
            cnn = new SqlConnection();
            cnn = ser.Abrir();
            da = new SqlDataAdapter();
            sql = "";
            sql = "SELECT rtrim(" + nombre_campo_devuelto + ") AS NUMCODIGO FROM " + nombre_tabla + " where " + campo_buscado + " = @valor and codempresa = '" + Conversions.ToString(codigo_empresa) + "' ";
            da = new SqlDataAdapter(sql, cnn);
            // Only the searched value is parameterized; a null value becomes an empty string,
            // which matches empty-string columns rather than NULL ones.
            da.SelectCommand.Parameters.AddWithValue("@valor", variable_buscada ?? string.Empty);
            ds = new DataSet();
            da.Fill(ds);
            ser.Cerrar(ref cnn);
            ser.Cerrar(ref cnn);
            return ds;
        }

        /// <summary>
        /// Tells whether the table holds any row for the company by reading MAX of the company
        /// column filtered to that same company.
        /// </summary>
        public bool ExisteResgistroParaMiEmpresa(string nombre_tabla, long codigo_empresa, string campo_de_empresa = "CODEMPRESA")
        {
            bool result;
            long num = -1L;
            ser = new ABD();
            cnn = ser.Abrir();
            sql = "";
            // With no matching rows MAX returns NULL, while with rows it returns the company code
            // itself, e.g. company 5 gives maximo 5.
            sql = "SELECT MAX(" + campo_de_empresa + ") AS maximo FROM " + nombre_tabla + " where " + campo_de_empresa + " = " + Conversions.ToString(codigo_empresa) + " ";
            cmd = new SqlCommand(sql, cnn);
            dr = cmd.ExecuteReader();
            try
            {
                dr.Read();
                // Converting a NULL makes ToLong throw, so the catch turns no rows into false; the
                // converted value itself is never used.
                num = Conversions.ToLong(dr["maximo"]);
                result = true;
            }
            catch (Exception)
            {
                result = false;
            }
            finally
            {
                dr.Close();
                ser.Cerrar(ref cnn);
                ser.Cerrar(ref cnn);
            }
            return result;
        }

        /// <summary>
        /// Returns the largest value of nombre_campo among rows whose searched column equals the
        /// entered text for the company, or 0 when there is none.
        /// </summary>
        public long Validar_Tabla(string nombre_campo, string nombre_tabla, string campo_buscado, string variable_ingresada, string codigo_empresa)
        {
            ser = new ABD();
            cnn = ser.Abrir();
            sql = "";
            sql = "SELECT MAX(" + nombre_campo + ") AS maximo FROM " + nombre_tabla + " where " + campo_buscado + " = @valor and codempresa = " + codigo_empresa + " ";
            long result;
            cmd = new SqlCommand(sql, cnn);
            cmd.Parameters.AddWithValue("@valor", variable_ingresada ?? string.Empty);
            dr = cmd.ExecuteReader();
            try
            {
                dr.Read();
                // No rows gives a NULL maximum, the conversion throws, and the catch returns 0, so
                // 0 means both no match and a real maximum of 0.
                result = Conversions.ToLong(dr["maximo"]);
            }
            catch (Exception)
            {
                result = 0L;
            }
            finally
            {
                dr.Close();
                ser.Cerrar(ref cnn);
                ser.Cerrar(ref cnn);
            }
            return result;
        }

        /// <summary>
        /// Loads every trimmed address from CORREOSDESTINATARIOS into a new DataTable; on failure
        /// the table returned may be empty or partly filled.
        /// </summary>
        public DataTable ObtenerCorreos()
        {
            DataTable dataTable = new DataTable();
            ser = new ABD();
            cnn = ser.Abrir();
            string selectSQL = "SELECT RTRIM(Email) AS Email FROM CORREOSDESTINATARIOS";

            try
            {
                cmd = new SqlCommand(selectSQL, cnn);
                // CommandTimeout is in seconds, so this query is allowed to run for a very long
                // time before the client gives up.
                cmd.CommandTimeout = 3000000;
                dr = cmd.ExecuteReader();
                try
                {
                    dataTable.Load(dr);
                }
                catch (Exception ex)
                {
                    // Errors while loading rows are reported here and the inner finally still
                    // closes reader and connection.
                    Interaction.MsgBox("Error al cargar correos: " + ex.Message, MsgBoxStyle.OkOnly, null);
                }
                finally
                {
                    dr.Close();
                    ser.Cerrar(ref cnn);
                }
            }
            catch (Exception ex)
            {
                // Errors while creating or executing the command land here; they skip the inner
                // finally, which is only entered once ExecuteReader has returned.
                Interaction.MsgBox("Error al obtener correos: " + ex.Message, MsgBoxStyle.OkOnly, null);
            }
            return dataTable;
        }

        /// <summary>
        /// Same maximum lookup as Validar_Tabla, but with a second numeric filter column whose
        /// value is embedded as text.
        /// </summary>
        public long Validar_TablaNC(string nombre_campo, string nombre_tabla, string campo_buscado, string campo_buscado2, string variable_ingresada, long variable_ingresada2, string codigo_empresa)
        {
            ser = new ABD();
            cnn = ser.Abrir();
            sql = "";
            // e.g. campo_buscado2 CODCLIENTE and variable_ingresada2 17 add AND CODCLIENTE = 17
            // between the parameter test and the company filter.
            sql = "SELECT MAX(" + nombre_campo + ") AS maximo FROM " + nombre_tabla + " WHERE " + campo_buscado + " = @valor AND " + campo_buscado2 + " = " + Conversions.ToString(variable_ingresada2) + " AND codempresa = " + codigo_empresa;
            long result;
            cmd = new SqlCommand(sql, cnn);
            cmd.Parameters.AddWithValue("@valor", variable_ingresada ?? string.Empty);
            dr = cmd.ExecuteReader();
            try
            {
                dr.Read();
                result = Conversions.ToLong(dr["maximo"]);
            }
            catch (Exception)
            {
                result = 0L;
            }
            finally
            {
                dr.Close();
                ser.Cerrar(ref cnn);
                ser.Cerrar(ref cnn);
            }
            return result;
        }

        /// <summary>
        /// Returns the trimmed description column of the first row that matches the value within
        /// the company, or "0" when nothing is found or the read fails.
        /// </summary>
        public string Descripcion_TablaMov(string nombre_campo, string nombre_tabla, string campo_buscado, string variable_ingresada, long codigo_empresa)
        {
            ser = new ABD();
            cnn = ser.Abrir();
            sql = "";
            // The company filter is qualified with A, so nombre_tabla must supply a source aliased
            // A, such as a table name followed by " A" or a join.
            sql = "SELECT RTRIM(" + nombre_campo + ") AS DESCRIPCION FROM " + nombre_tabla + " WHERE " + campo_buscado + " = @valor AND A.CODEMPRESA = " + Conversions.ToString(codigo_empresa) + " ";
            string result;
            try
            {
                cmd = new SqlCommand(sql, cnn);
                cmd.Parameters.AddWithValue("@valor", variable_ingresada ?? string.Empty);
                dr = cmd.ExecuteReader();
                try
                {
                    // When Read returns false nothing is returned here; the finally closes the
                    // reader and control falls through to the "0" at the end.
                    if (dr.Read())
                    {
                        result = Conversions.ToString(dr["DESCRIPCION"]);
                        return result;
                    }
                }
                catch (Exception)
                {
                    result = "0";
                    return result;
                }
                finally
                {
                    dr.Close();
                    ser.Cerrar(ref cnn);
                    ser.Cerrar(ref cnn);
                }
            }
            catch (Exception ex)
            {
                Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
            }
            // Reached when no row matched or the outer catch showed an error, so "0" cannot be
            // told apart from a stored description of "0".
            result = "0";
            return result;
        }

        /// <summary>
        /// Returns the largest nombre_campo for the entered value within the company, with 0 for no
        /// match or any read error, exactly as in Validar_Tabla.
        /// </summary>
        public long Validar_Tabla2(string nombre_campo, string nombre_tabla, string campo_buscado, string variable_ingresada, string codigo_empresa)
        {
            ser = new ABD();
            cnn = ser.Abrir();
            sql = "";
            sql = "SELECT MAX(" + nombre_campo + ") AS maximo FROM " + nombre_tabla + " where " + campo_buscado + " = @valor and codempresa = " + codigo_empresa + " ";
            long result;
            cmd = new SqlCommand(sql, cnn);
            cmd.Parameters.AddWithValue("@valor", variable_ingresada ?? string.Empty);
            dr = cmd.ExecuteReader();
            try
            {
                dr.Read();
                result = Conversions.ToLong(dr["maximo"]);
            }
            catch (Exception)
            {
                result = 0L;
            }
            finally
            {
                dr.Close();
                ser.Cerrar(ref cnn);
                ser.Cerrar(ref cnn);
            }
            return result;
        }

        /// <summary>
        /// Returns the company's default currency row, the one with prioridad = 1, with number,
        /// description and symbol trimmed.
        /// </summary>
        public DataSet Moneda_Predeterminada(long codigo_empresa)
        {
            cnn = new SqlConnection();
            cnn = ser.Abrir();
            sql = "";
            // If several currency rows have prioridad = 1 all of them are returned; none gives an
            // empty table.
            sql = "SELECT  CODMONEDA, CODUSUARIO, CODEMPRESA, rtrim(NUMMONEDA) as NUMMONEDA, rtrim(DESMONEDA) as DESMONEDA, FECGRA, PRIORIDAD, rtrim(SIMBOLO) as SIMBOLO FROM MONEDA WHERE codempresa = " + Conversions.ToString(codigo_empresa) + " AND prioridad = 1";
            da = new SqlDataAdapter(sql, cnn);
            ds = new DataSet();
            da.Fill(ds);
            ser.Cerrar(ref cnn);
            ser.Cerrar(ref cnn);
            return ds;
        }

        /// <summary>
        /// Returns one row per Configuracion row of the company, with both configured currencies
        /// and the latest sell and collect rates on or before a date.
        /// </summary>
        public DataSet Moneda_Cotizacion(long codigo_empresa, long codigo_moneda, string fecha = "no hay")
        {
            cnn = new SqlConnection();
            cnn = ser.Abrir();
            // "no hay" marks a missing date; it is replaced with the current time reformatted
            // through formato, as in EstablerPrioridad.
            if (Operators.CompareString(fecha, "no hay", false) == 0)
            {
                b = Conversions.ToString(DateTime.Parse(Conversions.ToString(DateAndTime.Now), formato));
                strFecha = b;
                fecha = strFecha;
            }
            sql = "";
            // Rate 1 uses the codigo_moneda argument and rate 2 uses CONFIGURACION.moneda2; each
            // takes the row with the greatest fechamovimiento not after @fecha, e.g. rates on days
            // 1 and 10 queried for day 5 use day 1, and no earlier rate gives 0 through ISNULL.
            sql = "DECLARE @mone numeric(9), @mone2 numeric(9), @empre numeric(9), @fecha char(30) set @empre = " + Conversions.ToString(codigo_empresa) + " set @mone =  " + Conversions.ToString(codigo_moneda) + " /*(select codmoneda from moneda WHERE CODEMPRESA = @empre AND PRIORIDAD = 1)*/ set @mone2 = (SELECT moneda2 FROM CONFIGURACION WHERE CODEMPRESA = @empre) set @fecha = @fechaConsulta select C.Moneda1, (SELECT rtrim(M.DESMONEDA) FROM MONEDA M WHERE C.Moneda1 = M.CODMONEDA) AS DesMoneda1,  (SELECT rtrim(M.NUMMONEDA) FROM MONEDA M WHERE C.Moneda1 = M.CODMONEDA) AS NumMoneda1, (SELECT rtrim(M.SIMBOLO) FROM MONEDA M WHERE C.Moneda1 = M.CODMONEDA) AS SimMoneda1, C.Moneda2, (SELECT rtrim(M.DESMONEDA) FROM MONEDA M WHERE C.Moneda2 = M.CODMONEDA) as Desmoneda2, (SELECT rtrim(M.NUMMONEDA) FROM MONEDA M WHERE C.Moneda2 = M.CODMONEDA) AS NumMoneda2, (SELECT rtrim(M.SIMBOLO) FROM MONEDA M WHERE C.Moneda2 = M.CODMONEDA) AS SimMoneda2, ISNULL((select factorventa from cotizacion where fechamovimiento = (select max(fechamovimiento) as Maximo from cotizacion where codempresa = @empre and codmoneda = @mone and fechamovimiento <= @fecha)AND CODEMPRESA = @empre and codmoneda = @mone), 0) as Cotizacion1Venta, ISNULL((select factorCobro from cotizacion where fechamovimiento = (select max(fechamovimiento) as Maximo from cotizacion where codempresa = @empre and codmoneda = @mone and fechamovimiento <= @fecha)AND CODEMPRESA = @empre and codmoneda = @mone), 0) as Cotizacion1Compra, ISNULL((select factorventa from cotizacion where fechamovimiento = (select max(fechamovimiento) as Maximo from cotizacion where codempresa = @empre and codmoneda = @mone2 and fechamovimiento <= @fecha)AND CODEMPRESA = @empre and codmoneda = @mone2), 0) as Cotizacion2Venta, ISNULL((select factorCobro from cotizacion where fechamovimiento = (select max(fechamovimiento) as Maximo from cotizacion where codempresa = @empre and codmoneda = @mone2 and fechamovimiento <= @fecha) AND CODEMPRESA = @empre and codmoneda = @mone2), 0) as Cotizacion2Compra FROM Configuracion C WHERE C.CODEMPRESA = @empre ";
            da = new SqlDataAdapter(sql, cnn);
            // The date travels as a parameter and is copied into a char(30) variable, so the SQL
            // Server comparison with fechamovimiento depends on how that text converts.
            da.SelectCommand.Parameters.AddWithValue("@fechaConsulta", fecha ?? string.Empty);
            ds = new DataSet();
            da.Fill(ds);
            ser.Cerrar(ref cnn);
            ser.Cerrar(ref cnn);
            return ds;
        }

        /// <summary>
        /// Returns the trimmed description of the first row matching the value within the company,
        /// or "0" when no row matches or reading fails.
        /// </summary>
        public string Descripcion_Tabla(string nombre_campo, string nombre_tabla, string campo_buscado, string variable_ingresada, long codigo_empresa)
        {
            ser = new ABD();
            cnn = ser.Abrir();
            sql = "";
            sql = "SELECT RTRIM(" + nombre_campo + ") AS DESCRIPCION FROM " + nombre_tabla + " WHERE " + campo_buscado + " = @valor AND CODEMPRESA = " + Conversions.ToString(codigo_empresa) + " ";
            string result;
            try
            {
                cmd = new SqlCommand(sql, cnn);
                cmd.Parameters.AddWithValue("@valor", variable_ingresada ?? string.Empty);
                dr = cmd.ExecuteReader();
                try
                {
                    if (dr.Read())
                    {
                        result = Conversions.ToString(dr["DESCRIPCION"]);
                        return result;
                    }
                }
                catch (Exception)
                {
                    result = "0";
                    return result;
                }
                finally
                {
                    dr.Close();
                    ser.Cerrar(ref cnn);
                    ser.Cerrar(ref cnn);
                }
            }
            catch (Exception ex)
            {
                // Command or reader creation errors are shown with their full text and then end in
                // the same "0" result.
                Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
            }
            result = "0";
            return result;
        }

        /// <summary>
        /// Inserts one MOVIMIENTOS row inside a named transaction and returns true only after the
        /// commit succeeds.
        /// </summary>
        public bool insertarMovimiento(string tipocom, string numcom, string mensajemov, string tipomov, string DESVENDE, string nombrecli, string fecha, string ruccli, string total, string detalles, long CODSIS)
        {
            ser = new ABD();
            cnn = new SqlConnection();
            cnn = ser.Abrir();

            bool result;
            SqlCommand sqlCommand = new SqlCommand();
            sqlCommand.Connection = cnn;
            // Opening the transaction before the try means a failure here reaches the caller
            // without the message box or the cleanup below.
            SqlTransaction sqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Sistemas");
            sqlCommand.Transaction = sqlTransaction;
            try
            {
                sql = "";
                // The new key is MAX(CODMOVIMIENTO)+1 computed in the same batch, e.g. an empty
                // table gives 1 and a current maximum of 41 gives 42; FECHAREGISTRO takes the
                // server time.
                sql = "declare @CODMOVI numeric(18) \r\nset @CODMOVI = (select isnull(max(CODMOVIMIENTO),0)+1 from MOVIMIENTOS) INSERT INTO MOVIMIENTOS(CODMOVIMIENTO, CODMODULO, TIPOCOMPROBANTE, NUMEROCOMPROBANTE, MENSAJEMOVIMIENTO, TIPOMOVIMIENTO, DESCRIPCIONVENDEDOR, NOMBRECLIENTE, FECHAMOVIMIENTO,RUCCLIENTE, TOTALFORMATEADO, DETALLES, FECHAREGISTRO)  " +
                      "VALUES (@CODMOVI, " + Conversions.ToString(CODSIS) + ", @tipocom, @numcom,  @mensajemov, @tipomov, @desvende, @nombrecli,  " +
                      "@fecha, @ruccli,  " + "@total,@detalles, GETDATE())";

                sqlCommand.CommandText = sql;
                sqlCommand.Parameters.AddWithValue("@tipocom", tipocom ?? string.Empty);
                sqlCommand.Parameters.AddWithValue("@numcom", numcom ?? string.Empty);
                sqlCommand.Parameters.AddWithValue("@mensajemov", mensajemov ?? string.Empty);
                sqlCommand.Parameters.AddWithValue("@tipomov", tipomov ?? string.Empty);
                sqlCommand.Parameters.AddWithValue("@desvende", DESVENDE ?? string.Empty);
                sqlCommand.Parameters.AddWithValue("@nombrecli", nombrecli ?? string.Empty);
                sqlCommand.Parameters.AddWithValue("@fecha", fecha ?? string.Empty);
                sqlCommand.Parameters.AddWithValue("@ruccli", ruccli ?? string.Empty);
                sqlCommand.Parameters.AddWithValue("@total", total ?? string.Empty);
                sqlCommand.Parameters.AddWithValue("@detalles", detalles ?? string.Empty);
                sqlCommand.ExecuteNonQuery();
                // Runs only after the insert succeeded, so a failing insert goes straight to the
                // rollback branch.
                sqlTransaction.Commit();
                result = true;
            }
            catch (Exception ex)
            {
                try
                {
                    sqlTransaction.Rollback("Sistemas");
                }
                catch (SqlException ex3)
                {
                    // If the rollback itself fails while the transaction still has a connection,
                    // false is returned silently; the finally still releases the connection.
                    if (sqlTransaction.Connection != null)
                    {
                        result = false;
                        return result;
                    }
                    Interaction.MsgBox(ex3.ToString(), MsgBoxStyle.OkOnly, null);
                }
                // Shows the original insert error after a successful rollback, or after a rollback
                // error on a transaction that has lost its connection.
                Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
                result = false;
            }
            finally
            {
                // Runs after commit, after rollback and after the early return.
                ser.Cerrar(ref cnn);
                ser.Cerrar(ref cnn);
            }
            return result;
        }

        /// <summary>
        /// Returns the trimmed description of the first row whose searched column equals the value,
        /// or "0" when nothing matches or reading fails.
        /// </summary>
        public string Descripcion_TablaOtro(string nombre_campo, string nombre_tabla, string campo_buscado, string variable_ingresada, long codigo_empresa)
        {
            ser = new ABD();
            cnn = ser.Abrir();
            sql = "";
            // The query filters only on campo_buscado, so a matching row from any company can be
            // returned.
            sql = "SELECT RTRIM(" + nombre_campo + ") AS DESCRIPCION FROM " + nombre_tabla + " WHERE " + campo_buscado + " = @valor  ";
            string result;
            try
            {
                cmd = new SqlCommand(sql, cnn);
                cmd.Parameters.AddWithValue("@valor", variable_ingresada ?? string.Empty);
                dr = cmd.ExecuteReader();
                try
                {
                    if (dr.Read())
                    {
                        result = Conversions.ToString(dr["DESCRIPCION"]);
                        return result;
                    }
                }
                catch (Exception)
                {
                    result = "0";
                    return result;
                }
                finally
                {
                    dr.Close();
                    ser.Cerrar(ref cnn);
                    ser.Cerrar(ref cnn);
                }
            }
            catch (Exception ex)
            {
                Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
            }
            result = "0";
            return result;
        }

        /// <summary>
        /// Returns an open reader of Codigo, trimmed NumCodigo and Descripcion rows; the caller
        /// must close that reader.
        /// </summary>
        public SqlDataReader Buscar_Tabla(string nombre_campo_codigo, string nombre_campo_numcodigo, string nombre_campo_descripcion, string nombre_tabla, string sentencia_where, long codigo_empresa, int Orden = 0)
        {
            ser = new ABD();
            cnn = ser.Abrir();
            sql = "";
            // sentencia_where must end where the company code belongs, e.g. "CODEMPRESA =" with
            // company 7 gives "where CODEMPRESA = 7"; 0 orders by number and 1 by description, and
            // other values leave the query text empty.
            switch (Orden)
            {
                case 0:
                    sql = "SELECT " + nombre_campo_codigo + " as Codigo, rtrim(" + nombre_campo_numcodigo + ") as NumCodigo, " + nombre_campo_descripcion + " AS Descripcion FROM " + nombre_tabla + " where " + sentencia_where + " " + Conversions.ToString(codigo_empresa) + " ORDER BY " + nombre_campo_numcodigo + " ";
                    break;
                case 1:
                    sql = "SELECT " + nombre_campo_codigo + " as Codigo, rtrim(" + nombre_campo_numcodigo + ") as NumCodigo, " + nombre_campo_descripcion + " AS Descripcion FROM " + nombre_tabla + " where " + sentencia_where + " " + Conversions.ToString(codigo_empresa) + " ORDER BY " + nombre_campo_descripcion + " ";
                    break;
            }
            cmd = new SqlCommand(sql, cnn);
            // CloseConnection ties the connection to the reader, so closing the returned reader
            // also closes the connection opened above.
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection);
            return dr;
        }

        /// <summary>
        /// Tells whether the company has a SISTEMAS row whose description matches the given LIKE
        /// pattern with a positive code.
        /// </summary>
        public bool SistemasExiste(string Nombre_Del_Sistema_A_Buscar, long Codigo_De_Empresa)
        {
            bool result = default(bool);
            ser = new ABD();
            cnn = ser.Abrir();
            // The name is passed unchanged to LIKE, so any wildcards must be supplied by the
            // caller, e.g. "%Ventas%".
            sql = "SELECT CODSISTEMAS AS CODIGO FROM SISTEMAS WHERE Dessistemas Like(@nombre) AND CODEMPRESA = " + Conversions.ToString(Codigo_De_Empresa) + " ";
            cmd = new SqlCommand(sql, cnn);
            cmd.Parameters.AddWithValue("@nombre", Nombre_Del_Sistema_A_Buscar ?? string.Empty);
            dr = cmd.ExecuteReader();
            try
            {
                dr.Read();
                // Only the first matching row is checked, e.g. code 4 gives true; with no rows the
                // field read throws and the result stays false.
                if (Operators.ConditionalCompareObjectGreater(dr["Codigo"], 0, false))
                {
                    result = true;
                }
                else
                {
                    result = false;
                }
            }
            catch (Exception)
            {
            }
            finally
            {
                dr.Close();
                ser.Cerrar(ref cnn);
            }
            return result;
        }
    }
}
