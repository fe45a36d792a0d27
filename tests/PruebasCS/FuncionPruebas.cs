/*
 * Runs the shared lookup helpers of Funcion.Funcion against the real database and checks each
 * result against rows read back through Bd. xUnit builds a new instance for every test, so each
 * test gets its own company and two currencies. Field initialisers run before the constructor
 * body, so that company is added before Bd.Preparar sets the culture, and the currencies after it.
 * Lists that are not scoped by company are checked with Contains, because rows from earlier runs
 * stay in the tables.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using Xunit;

namespace PruebasCS
{
    public class FuncionPruebas
    {
        private readonly Funcion.Funcion f = new Funcion.Funcion();
        private readonly long emp = Bd.Empresa();
        /// <summary>
        /// Generated CODMONEDA values of the guarani and dollar rows, filled in by the constructor.
        /// </summary>
        private readonly long gs, us;

        public FuncionPruebas()
        {
            Bd.Preparar();
            // PRIORIDAD 1 marks the guarani as the company's default row, which F2 expects; the
            // dollar gets 0.
            gs = Bd.Alta("MONEDA", "CODMONEDA, NUMMONEDA, DESMONEDA, SIMBOLO, PRIORIDAD, CODEMPRESA", "GS", "Guaranies", "G", 1, emp);
            us = Bd.Alta("MONEDA", "CODMONEDA, NUMMONEDA, DESMONEDA, SIMBOLO, PRIORIDAD, CODEMPRESA", "US", "Dolar", "$", 0, emp);
        }

        [Fact]
        public void F1_EmpresasYSucursales()
        {
            // Sorting by name should put this company first. The check on the next rows only needs
            // "AAA" at the front, because earlier runs leave their own rows with the same name.
            long otra = Bd.Empresa("AAA primera");
            // Branches are added with number "2" before "1", so the expected list shows that
            // Sucursal orders them by number and joins number and description with a space.
            Bd.Alta("SUCURSAL", "CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODEMPRESA", "2", "Norte", emp);
            Bd.Alta("SUCURSAL", "CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODEMPRESA", "1", "Central", emp);
            DataTable empresas = f.Empresa().Tables[0];
            Assert.StartsWith("AAA", (string)empresas.Rows[0]["NOMBRE"]);
            // The new company is found by its code, because several companies can share this name.
            Assert.Equal("AAA primera", empresas.Rows.Cast<DataRow>().Single(r => Convert.ToInt64(r["CODIGO"]) == otra)["NOMBRE"]);
            Assert.Equal(new[] { "1 Central", "2 Norte" }, f.Sucursal(emp).Tables[0].Rows.Cast<DataRow>().Select(r => (string)r["Nombre"]).ToArray());
        }

        [Fact]
        public void F2_FilaPredeterminadaYPrioridad()
        {
            // Single fails if no row or more than one row comes back, so only the priority row of
            // this company may match.
            DataRow fila = f.Predeterminado("CODMONEDA", "NUMMONEDA", "DESMONEDA", "MONEDA", emp).Tables[0].Rows.Cast<DataRow>().Single();
            Assert.Equal("Guaranies", fila["DESMONEDA"]);
            Assert.Equal("G", f.Moneda_Predeterminada(emp).Tables[0].Rows[0]["SIMBOLO"]);
            Assert.True(f.ExistePrioridad("MONEDA", "CODMONEDA", (int)emp));
            // User 9 clears the priority of every currency of the company. The next lines check
            // that none is left and that the guarani row was stamped with user 9 and today's date.
            Assert.True(f.EstablerPrioridad("MONEDA", 9, emp.ToString()));
            Assert.False(f.ExistePrioridad("MONEDA", "CODMONEDA", (int)emp));
            DataRow m = Bd.Tabla("SELECT CODUSUARIO, FECGRA FROM MONEDA WHERE CODMONEDA = @p0", gs).Rows[0];
            Assert.Equal(9m, Convert.ToDecimal(m["CODUSUARIO"]));
            Assert.Equal(DateTime.Today, ((DateTime)m["FECGRA"]).Date);
        }

        [Fact]
        public void F3_BusquedasDeCodigo()
        {
            // The currency is found by its description, and its number comes back in a column
            // named NUMCODIGO.
            Assert.Equal("US", f.DsRecorrerTabla("NUMMONEDA", "MONEDA", "DESMONEDA", "Dolar", emp).Tables[0].Rows[0]["NUMCODIGO"]);
            Assert.Equal(us, f.Validar_Tabla("CODMONEDA", "MONEDA", "NUMMONEDA", "US", emp.ToString()));
            Assert.Equal(gs, f.Validar_Tabla2("CODMONEDA", "MONEDA", "NUMMONEDA", "GS", emp.ToString()));
            // The extra column and value add a condition PRIORIDAD = 0, which the dollar meets;
            // with 1 below it no longer matches and 0 comes back.
            Assert.Equal(us, f.Validar_TablaNC("CODMONEDA", "MONEDA", "NUMMONEDA", "PRIORIDAD", "US", 0, emp.ToString()));
            // no match gives 0
            Assert.Equal(0, f.Validar_Tabla("CODMONEDA", "MONEDA", "NUMMONEDA", "EUR", emp.ToString()));
            Assert.Equal(0, f.Validar_TablaNC("CODMONEDA", "MONEDA", "NUMMONEDA", "PRIORIDAD", "US", 1, emp.ToString()));
            Assert.True(f.ExisteResgistroParaMiEmpresa("MONEDA", emp));
            // A company created a moment ago has no currency rows.
            Assert.False(f.ExisteResgistroParaMiEmpresa("MONEDA", Bd.Empresa()));
        }

        [Fact]
        public void F4_BusquedasDeDescripcion()
        {
            Assert.Equal("Dolar", f.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", us.ToString(), emp));
            // Outside the owning company the description comes back as the string "0", not null.
            Assert.Equal("0", f.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", us.ToString(), emp + 1000));
            // This variant takes aliased column and table expressions and searches by number
            // instead of code.
            Assert.Equal("Guaranies", f.Descripcion_TablaMov("A.DESMONEDA", "MONEDA A", "A.NUMMONEDA", "GS", emp));
            // Passing company 0 still finds the dollar, and a code of -1 below gives "0".
            Assert.Equal("Dolar", f.Descripcion_TablaOtro("DESMONEDA", "MONEDA", "CODMONEDA", us.ToString(), 0));
            Assert.Equal("0", f.Descripcion_TablaOtro("DESMONEDA", "MONEDA", "CODMONEDA", "-1", 0));
        }

        [Fact]
        public void F5_CotizacionesDeUnaFecha()
        {
            // CONFIGURACION ties the company to MONEDA1 (guarani) and MONEDA2 (dollar), the two
            // currencies whose rates Moneda_Cotizacion reports.
            Bd.Tabla("INSERT INTO CONFIGURACION(CODEMPRESA, MONEDA1, MONEDA2) VALUES(@p0, @p1, @p2)", emp, gs, us);
            string campos = "CODCOTIZACION, CODMONEDA, CODEMPRESA, FECHAMOVIMIENTO, FACTORCOBRO, FACTORVENTA";
            // Dollar rates are dated 1 and 10 December 2026, with FACTORCOBRO as purchase and
            // FACTORVENTA as sale; the guarani gets 1 on both.
            Bd.Alta("COTIZACION", campos, us, emp, new DateTime(2026, 12, 1), 7000m, 7100m);
            Bd.Alta("COTIZACION", campos, us, emp, new DateTime(2026, 12, 10), 7300m, 7400m);
            Bd.Alta("COTIZACION", campos, gs, emp, new DateTime(2026, 12, 1), 1m, 1m);
            // Under es-PY, "05/12/2026" reads as 5 December. Only the 1 December dollar rate is
            // not later than that, so sale 7100 and purchase 7000 appear in the columns for
            // currency 1 and currency 2 alike.
            DataRow fila = f.Moneda_Cotizacion(emp, us, "05/12/2026").Tables[0].Rows[0];
            Assert.Equal(new object[] { "Guaranies", "Dolar", 7100m, 7000m, 7100m, 7000m },
                         new object[] { fila["DesMoneda1"], fila["Desmoneda2"], Convert.ToDecimal(fila["Cotizacion1Venta"]), Convert.ToDecimal(fila["Cotizacion1Compra"]), Convert.ToDecimal(fila["Cotizacion2Venta"]), Convert.ToDecimal(fila["Cotizacion2Compra"]) });
            // with no date the rates of today are taken; a currency with no rate gives 0
            fila = f.Moneda_Cotizacion(emp, gs).Tables[0].Rows[0];
            // Column 1 follows the currency passed in, guarani 1, while column 2 stays on MONEDA2,
            // the dollar, at 7400.
            Assert.Equal(new[] { 1m, 7400m }, new[] { Convert.ToDecimal(fila["Cotizacion1Venta"]), Convert.ToDecimal(fila["Cotizacion2Venta"]) });
            // Even a currency with no rates returns one row, with 0 in its rate columns.
            Assert.Equal(0m, Convert.ToDecimal(f.Moneda_Cotizacion(emp, gs + 1000).Tables[0].Rows[0]["Cotizacion1Venta"]));
        }

        [Fact]
        public void F6_RegistrarMovimiento()
        {
            // The SISTEMAS code becomes the movement's CODMODULO, which the query below filters
            // on.
            long sistema = Bd.Alta("SISTEMAS", "CODSISTEMAS, DESSISTEMAS, CODEMPRESA", "Ventas", emp);
            // The date is given as a day-first string, and the total is stored as the same text
            // "1.500.000"; FECHAREGISTRO gets today.
            Assert.True(f.insertarMovimiento("Factura", "001-0001", "Venta al contado", "ALTA", "Juan", "Ana Perez", "15/12/2026", "800-1", "1.500.000", "2 items", sistema));
            DataRow fila = Bd.Tabla("SELECT NUMEROCOMPROBANTE, NOMBRECLIENTE, FECHAMOVIMIENTO, TOTALFORMATEADO, FECHAREGISTRO FROM MOVIMIENTOS WHERE CODMODULO = @p0", sistema).Rows[0];
            Assert.Equal(new object[] { "001-0001", "Ana Perez", new DateTime(2026, 12, 15), "1.500.000" }, new[] { fila[0], fila[1], fila[2], fila[3] });
            Assert.Equal(DateTime.Today, ((DateTime)fila[4]).Date);
        }

        [Fact]
        public void F7_DestinatariosDeCorreo()
        {
            // Random addresses keep rows from other runs from matching. The first address is
            // stored with two trailing spaces and must come back without them.
            string a = Guid.NewGuid().ToString("N") + "@caja.test", b = Guid.NewGuid().ToString("N") + "@caja.test";
            Bd.Tabla("INSERT INTO CORREOSDESTINATARIOS(EMAIL) VALUES(@p0), (@p1)", a + "  ", b);
            var correos = f.ObtenerCorreos().Rows.Cast<DataRow>().Select(r => (string)r["Email"]).ToList();
            Assert.Contains(a, correos);
            Assert.Contains(b, correos);
        }

        [Fact]
        public void F8_ListaDeBusquedaEnDosOrdenes()
        {
            // Drains the reader into "number description" strings and closes it.
            var leer = new Func<SqlDataReader, string[]>(dr => { var l = new List<string>(); while (dr.Read()) l.Add(dr["NumCodigo"] + " " + dr["Descripcion"]); dr.Close(); return l.ToArray(); });
            // By default the list is ordered by number, GS before US. The trailing 1 on the next
            // call orders it by description, so Dolar comes first.
            Assert.Equal(new[] { "GS Guaranies", "US Dolar" }, leer(f.Buscar_Tabla("CODMONEDA", "NUMMONEDA", "DESMONEDA", "MONEDA", "CODEMPRESA =", emp)));
            Assert.Equal(new[] { "US Dolar", "GS Guaranies" }, leer(f.Buscar_Tabla("CODMONEDA", "NUMMONEDA", "DESMONEDA", "MONEDA", "CODEMPRESA =", emp, 1)));
            // closing the reader closes its connection
            Bd.SinConexionesAbiertas(() => f.Buscar_Tabla("CODMONEDA", "NUMMONEDA", "DESMONEDA", "MONEDA", "CODEMPRESA =", emp));
        }

        [Fact]
        public void F9_SistemaRegistrado()
        {
            Bd.Alta("SISTEMAS", "CODSISTEMAS, DESSISTEMAS, CODEMPRESA", "Caja Central", emp);
            // The text is a LIKE pattern, so "Caja%" matches "Caja Central".
            Assert.True(f.SistemasExiste("Caja%", emp));
            Assert.False(f.SistemasExiste("Stock%", emp));
            Assert.False(f.SistemasExiste("Caja%", emp + 1000));
        }

        [Fact]
        public void F10_SiguientesClaves()
        {
            // Maximo returns the current highest code. A WHERE clause can ride along in the table
            // argument, and an empty set gives 0.
            Assert.Equal(Convert.ToInt64(Bd.Valor("SELECT MAX(CODMONEDA) FROM MONEDA")), f.Maximo("CODMONEDA", "MONEDA"));
            Assert.Equal(0, f.Maximo("CODMONEDA", "MONEDA WHERE 1 = 0"));
            using (var cnn = new SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings["BD"].ConnectionString))
            {
                cnn.Open();
                // MaximoMas1 runs on the caller's open connection. The dollar was the last
                // currency added, so the next code is us + 1, and an empty set gives 1.
                Assert.Equal(us + 1, f.MaximoMas1("CODMONEDA", "MONEDA", cnn));
                Assert.Equal(1, f.MaximoMas1("CODMONEDA", "MONEDA WHERE 1 = 0", cnn));
                // a failing query gives 0, which the callers turn into 1
                Assert.Equal(0, f.MaximoMas1("NO_EXISTE", "MONEDA", cnn));
            }
        }
    }
}
