/*
 * Tests TipoTarjeta, which adds card types and returns the new integer code, or 0 when it rejects
 * the input, and which also changes, deletes and lists them. Each test uses a company of its own.
 * The checks cover the generated code, how client and account codes are stored, the audit rows
 * written per call, and the joined lookup.
 */
using System;
using System.Data;
using SentTipoTarjeta;
using Xunit;

namespace PruebasCS
{
    public class TipoTarjetaPruebas
    {
        public TipoTarjetaPruebas() { Bd.Preparar(); }

        /// <summary>
        /// Sends a fixed set of values and lets a test vary only the commission, client and
        /// accounting account. The company goes in as text.
        /// </summary>
        private static int Insertar(long emp, string comision = "3", string cliente = "0", string contable = "0") =>
            new TipoTarjeta().Insertar(0, 3, emp.ToString(), "V", "Visa", "1", cliente, comision, "10", "1", "30", contable, "0", "0");

        [Fact]
        public void T1_AgregarModificarEliminarTipoTarjeta()
        {
            long emp = Bd.Empresa();
            // Codes are numbered across all companies. With a highest CODTARJETA of N before the
            // insert, the new code must be N + 1.
            long antes = Convert.ToInt64(Bd.Valor("SELECT ISNULL(MAX(CODTARJETA), 0) FROM TIPOTARJETA"));
            int cod = Insertar(emp);
            Assert.Equal(antes + 1, cod);
            DataRow fila = Bd.Tabla("SELECT DESTARJETA, CODCLIENTE, COMISION, CODTIPOTARJETADE, FECGRA FROM TIPOTARJETA WHERE CODTARJETA = @p0", cod).Rows[0];
            Assert.Equal("Visa", fila["DESTARJETA"]);
            // a client code of 0 is stored as NULL; the other codes are kept as given
            Assert.True(fila.IsNull("CODCLIENTE"));
            Assert.Equal(0m, Convert.ToDecimal(fila["CODTIPOTARJETADE"]));
            Assert.Equal(3m, Convert.ToDecimal(fila["COMISION"]));
            // FECGRA is stamped with the current date.
            Assert.Equal(DateTime.Today, ((DateTime)fila["FECGRA"]).Date);
            long cliente = Bd.Alta("CLIENTES", "CODCLIENTE, NUMCLIENTE, APELLIDO, NOMBRE", "C9", "Gomez", "Luis");
            Assert.True(new TipoTarjeta().Modificar(cod, 3, "V", "Visa Credito", emp, "1", cliente.ToString(), "2.5", "10", "1", "30", "0", "0", "0"));
            fila = Bd.Tabla("SELECT DESTARJETA, CODCLIENTE, COMISION FROM TIPOTARJETA WHERE CODTARJETA = @p0", cod).Rows[0];
            // The commission sent as "2.5" must be stored as 2.5, and the client code is now kept.
            Assert.Equal(new object[] { "Visa Credito", (decimal)cliente, 2.5m }, new object[] { fila[0], Convert.ToDecimal(fila[1]), Convert.ToDecimal(fila[2]) });
            // the accounting plan account is saved on insert and on change
            long plan = Bd.Alta("PLANCUENTAS", "CODPLANCUENTA, NUMPLANCUENTA, DESPLANCUENTA, CODEMPRESA", "1.1.2", "Tarjetas", emp);
            int otro = Insertar(emp, contable: plan.ToString());
            Assert.Equal((decimal)plan, Convert.ToDecimal(Bd.Valor("SELECT CODPLANCUENTA FROM TIPOTARJETA WHERE CODTARJETA = @p0", otro)));
            Assert.True(new TipoTarjeta().Modificar(otro, 3, "V", "Visa", emp, "1", "0", "3", "10", "1", "30", (plan + 1).ToString(), "0", "0"));
            Assert.Equal(plan + 1m, Convert.ToDecimal(Bd.Valor("SELECT CODPLANCUENTA FROM TIPOTARJETA WHERE CODTARJETA = @p0", otro)));
            Assert.True(new TipoTarjeta().Eliminar(cod.ToString(), 3, emp));
            Assert.Equal(0, Bd.Cuenta("TIPOTARJETA WHERE CODTARJETA = @p0", cod));
            // the deletion is audited with the number and description read before the delete
            Assert.Equal(5, Bd.Cuenta("AUDITORIA WHERE FORMULARIO = 'TipoTarjeta' AND CODEMPRESA = @p0", emp));
            Assert.Equal("Visa Credito", Bd.Valor("SELECT DESCRIPCION FROM AUDITORIA WHERE ELIMINAR = 1 AND CODEMPRESA = @p0", emp));
        }

        [Fact]
        public void T1_UnaComisionQueNoEsNumeroDevuelveCero()
        {
            long emp = Bd.Empresa();
            // The commission "tres" is not a number. Insertar returns 0, and neither a card type
            // nor an audit row is written.
            Assert.Equal(0, Insertar(emp, "tres"));
            Assert.Equal(0, Bd.Cuenta("TIPOTARJETA WHERE CODEMPRESA = @p0", emp));
            Assert.Equal(0, Bd.Cuenta("AUDITORIA WHERE CODEMPRESA = @p0", emp));
        }

        [Fact]
        public void T2_RecorrerTiposDeTarjeta()
        {
            long emp = Bd.Empresa();
            long cliente = Bd.Alta("CLIENTES", "CODCLIENTE, NUMCLIENTE, APELLIDO, NOMBRE", "C1", "Perez", "Ana");
            // Only the first type has a client; the second one is there so the code list has two
            // rows.
            int cod = Insertar(emp, "3", cliente.ToString());
            Insertar(emp);
            var t = new TipoTarjeta();
            Assert.Equal(2, t.DsRecorrerCodigo(emp).Tables[0].Rows.Count);
            DataRow fila = t.DsRecorrerDescripcion(cod, emp).Tables[0].Rows[0];
            // The client shows as its number and "surname, name". Unset processor and set fields
            // read "No Asignado", and an account of "0" leaves NUMPLANCUENTA empty.
            Assert.Equal(new object[] { "Visa", "C1", "Perez, Ana", "No Asignado", "No Asignado", "" },
                         new[] { fila["destarjeta"], fila["NUMCLIENTE"], fila["NOMBRECLIENTE"], fila["PROCESADORA"], fila["TARJETASET"], fila["NUMPLANCUENTA"] });
            // IVARENTA takes the "30" that the helper sends.
            Assert.Equal(30m, Convert.ToDecimal(fila["IVARENTA"]));
        }
    }
}
