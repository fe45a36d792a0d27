using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Linq;
using System.Threading;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PruebasCS
{
    // What the program's host does (es-PY with a 24-hour clock) and parameterised access to the
    // database behind the stand-in, for making catalog rows and reading back what a job wrote.
    public static class Bd
    {
        public static void Preparar()
        {
            var c = (CultureInfo)new CultureInfo("es-PY").Clone();
            c.DateTimeFormat.LongTimePattern = "HH:mm:ss";
            c.DateTimeFormat.ShortTimePattern = "HH:mm";
            Thread.CurrentThread.CurrentCulture = c;
            CultureInfo.DefaultThreadCurrentCulture = c;
        }

        public static DataTable Tabla(string sql, params object[] valores)
        {
            using (var cnn = new SqlConnection(ConfigurationManager.ConnectionStrings["BD"].ConnectionString))
            {
                var cmd = new SqlCommand(sql, cnn);
                for (int i = 0; i < valores.Length; i++)
                    cmd.Parameters.AddWithValue("@p" + i, valores[i] ?? DBNull.Value);
                var dt = new DataTable();
                new SqlDataAdapter(cmd).Fill(dt);
                return dt;
            }
        }

        public static object Valor(string sql, params object[] valores)
        {
            var dt = Tabla(sql, valores);
            return dt.Rows.Count == 0 ? null : dt.Rows[0][0];
        }

        public static int Cuenta(string sql, params object[] valores) => Convert.ToInt32(Valor("SELECT COUNT(*) FROM " + sql, valores));

        // Inserts a row whose first column gets a new code (highest + 1) and returns that code.
        public static long Alta(string tabla, string campos, params object[] valores)
        {
            string campo = campos.Split(',')[0].Trim();
            long cod = Convert.ToInt64(Valor("SELECT ISNULL(MAX(" + campo + "), 0) + 1 FROM " + tabla));
            var todos = new List<object> { cod };
            todos.AddRange(valores);
            Tabla("INSERT INTO " + tabla + "(" + campos + ") VALUES(" + string.Join(", ", todos.Select((v, i) => "@p" + i)) + ")", todos.ToArray());
            return cod;
        }

        // Connections this machine holds open to the server (the port of the "BD" connection string).
        public static int Conexiones()
        {
            int puerto = int.Parse(new SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings["BD"].ConnectionString).DataSource.Split(',')[1]);
            return System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections()
                .Count(t => t.RemoteEndPoint.Port == puerto && t.State == System.Net.NetworkInformation.TcpState.Established);
        }

        // Runs a job once and then three times more, and checks that those runs opened no connection: a
        // connection a run leaves open can't be pooled again. What each run returns (a reader is closed
        // first) is kept alive, so a connection it holds is not reclaimed; connections given up earlier
        // are closed before the first run.
        public static void SinConexionesAbiertas(Func<object> trabajo)
        {
            GC.Collect();
            GC.WaitForPendingFinalizers();
            SqlConnection.ClearAllPools();
            var hechos = new List<object>();
            int antes = 0;
            for (int i = 0; i < 4; i++)
            {
                if (i == 1) antes = Conexiones();
                hechos.Add(trabajo());
                (hechos[i] as IDataReader)?.Close();
            }
            Assert.True(Conexiones() <= antes, "the job left a connection open");
            GC.KeepAlive(hechos);
        }

        public static long Empresa(string nombre = "Prueba") => Alta("EMPRESA", "CODEMPRESA, NOMFANTASIA", nombre);
    }
}
