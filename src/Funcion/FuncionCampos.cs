using BD;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;

namespace Funcion
{
    public partial class Funcion
    {
        private ABD ser = new ABD();
        private SqlConnection cnn;
        private string sql;
        private SqlDataAdapter da;
        private DataSet ds;
        private SqlCommand cmd;
        private SqlDataReader dr;
        private string b;
        private string strFecha;
        private CultureInfo formato = new CultureInfo("es-PY", true);

        // Highest value of the column, 0 when the table is empty, read on its own connection.
        public long Maximo(string campo, string tabla)
        {
            SqlConnection conexion = ser.Abrir();
            try
            {
                SqlCommand comando = new SqlCommand("SELECT ISNULL(MAX(" + campo + "), 0) AS MAXIMO FROM " + tabla, conexion);
                return Conversions.ToLong(comando.ExecuteScalar());
            }
            finally
            {
                ser.Cerrar(ref conexion);
            }
        }

        // Highest value plus one (1 on an empty table), read on the caller's open connection before
        // its transaction begins; 0 when the query fails.
        public long MaximoMas1(string campo, string tabla, SqlConnection cnn)
        {
            try
            {
                SqlCommand comando = new SqlCommand("SELECT ISNULL(MAX(" + campo + "), 0) + 1 AS MAXIMO FROM " + tabla, cnn);
                return Conversions.ToLong(comando.ExecuteScalar());
            }
            catch (Exception)
            {
                return 0L;
            }
        }
    }
}
