/*
 * Drives the branch (Sucursal) and machine (PC) classes through add, change, delete and the list
 * queries, each test inside a company of its own. Every test compares what the class stored or
 * returned with rows read back through Bd. The audit rows written along the way are counted and
 * checked too. Rejected input must leave neither a data row nor an audit row. The zone list is
 * also run under the connection-leak check.
 */
using System;
using System.Data;
using System.Linq;
using SentPC;
using SentSucursal;
using Xunit;

namespace PruebasCS
{
    public class SucursalPcPruebas
    {
        public SucursalPcPruebas() { Bd.Preparar(); }

        /// <summary>
        /// Adds a zone with number "Z" and description "Centro" and no city; S2 expects that
        /// description in the branch lookup.
        /// </summary>
        private static long Zona(long emp) => Bd.Alta("ZONA", "CODZONA, NUMZONA, DESZONA, CODEMPRESA", "Z", "Centro", emp);

        [Fact]
        public void S1_AgregarModificarEliminarSucursal()
        {
            long emp = Bd.Empresa(), zona = Zona(emp);
            var s = new Sucursal();
            // The zone code goes in as text, the house number as "123" and the city as "0". The
            // checks below show a city of "0" is stored as NULL.
            Assert.True(s.Insertar("01", "Central", zona.ToString(), "Palma 1", "021 123", 3, emp, "123", "0"));
            DataRow fila = Bd.Tabla("SELECT CODSUCURSAL, CODZONA, NUMEROCASA, CODCIUDADDE FROM SUCURSAL WHERE CODEMPRESA = @p0", emp).Rows[0];
            long cod = Convert.ToInt64(fila["CODSUCURSAL"]);
            Assert.Equal(zona, Convert.ToInt64(fila["CODZONA"]));
            Assert.Equal(123m, Convert.ToDecimal(fila["NUMEROCASA"]));
            Assert.True(fila.IsNull("CODCIUDADDE"));
            // CIUDADDE rows carry no company column, so the city is made without one.
            long ciudad = Bd.Alta("CIUDADDE", "CODCIUDADDE, DESCIUDADDE", "Asuncion");
            // A null zone and a house number of "0" are passed here, and the city is now a real
            // code.
            Assert.True(s.Modificar(cod, "01", "Casa central", null, "Palma 2", "021 456", 3, emp, "0", ciudad.ToString()));
            fila = Bd.Tabla("SELECT DESSUCURSAL, CODZONA, NUMEROCASA, CODCIUDADDE FROM SUCURSAL WHERE CODSUCURSAL = @p0", cod).Rows[0];
            Assert.Equal("Casa central", fila["DESSUCURSAL"]);
            // a null zone and a house number of 0 are stored as NULL
            Assert.True(fila.IsNull("CODZONA") && fila.IsNull("NUMEROCASA"));
            Assert.Equal(ciudad, Convert.ToInt64(fila["CODCIUDADDE"]));
            Assert.True(s.Eliminar(cod, "01", "Casa central", 3, emp));
            Assert.Equal(0, Bd.Cuenta("SUCURSAL WHERE CODSUCURSAL = @p0", cod));
            var audit = Bd.Tabla("SELECT INSERTAR, MODIFICAR, ELIMINAR FROM AUDITORIA WHERE FORMULARIO = 'Sucursal' AND CODEMPRESA = @p0 ORDER BY CODAUDITORIA", emp);
            // Each of the three calls adds one audit row with exactly one flag set. Read in
            // CODAUDITORIA order and concatenated, the flags give "100", "010", "001".
            Assert.Equal(new[] { "100", "010", "001" }, audit.Rows.Cast<DataRow>().Select(r => $"{r[0]}{r[1]}{r[2]}").ToArray());
        }

        [Fact]
        public void S1_UnaZonaQueNoEsNumeroDevuelveFalseSinGuardar()
        {
            long emp = Bd.Empresa();
            // "centro" is not a number, so Insertar returns False. The counts show that neither
            // the branch nor an audit row was written.
            Assert.False(new Sucursal().Insertar("01", "Central", "centro", "", "", 3, emp, "", ""));
            Assert.Equal(0, Bd.Cuenta("SUCURSAL WHERE CODEMPRESA = @p0", emp));
            Assert.Equal(0, Bd.Cuenta("AUDITORIA WHERE CODEMPRESA = @p0", emp));
        }

        [Fact]
        public void S2_RecorrerSucursales()
        {
            long emp = Bd.Empresa(), zona = Zona(emp);
            var s = new Sucursal();
            Assert.True(s.Insertar("01", "Central", zona.ToString(), "Palma 1", "021", 3, emp, "12", "0"));
            // The second branch has no zone and a house number of "0".
            Assert.True(s.Insertar("02", "Norte", null, "Ruta 2", "021", 3, emp, "0", "0"));
            // Codes are sorted here because the order of DsRecorrerCodigo is not under test.
            long[] codigos = s.DsRecorrerCodigo(emp).Rows.Cast<DataRow>().Select(r => Convert.ToInt64(r["CODSUCURSAL"])).OrderBy(x => x).ToArray();
            Assert.Equal(2, codigos.Length);
            DataRow fila = s.DsRecorrerDescripcion(codigos[0]).Rows[0];
            // A branch without a city gives an empty DESCIUDADDE, while its zone description comes
            // from the joined ZONA row.
            Assert.Equal(new object[] { "Central", "Centro", "", 12m }, new[] { fila["DESSUCURSAL"], fila["DESZONA"], fila["DESCIUDADDE"], Convert.ToDecimal(fila["NUMEROCASA"]) });
            fila = s.DsRecorrerDescripcion(codigos[1]).Rows[0];
            // For a branch with no zone, DESZONA is a single space and CODZONA is 0.
            Assert.Equal(" ", fila["DESZONA"]);
            Assert.Equal(0m, Convert.ToDecimal(fila["CODZONA"]));
        }

        [Fact]
        public void S3_ListaDeZonas()
        {
            long emp = Bd.Empresa();
            // Builds a chain from country to department to city to zone. A second zone without a
            // city is left out of the list, which Single checks.
            long pais = Bd.Alta("PAIS", "CODPAIS, DESPAIS", "Paraguay");
            long depto = Bd.Alta("DEPARTAMENTO", "CODDEPARTAMENTO, DESDEPARTAMENTO, CODPAIS, CODEMPRESA", "Central", pais, emp);
            long ciudad = Bd.Alta("CIUDAD", "CODCIUDAD, DESCIUDAD, CODDEPARTAMENTO, CODEMPRESA", "Luque", depto, emp);
            long zona = Bd.Alta("ZONA", "CODZONA, NUMZONA, DESZONA, CODCIUDAD, CODEMPRESA", "1", "Centro", ciudad, emp);
            Bd.Alta("ZONA", "CODZONA, NUMZONA, DESZONA, CODEMPRESA", "2", "Sin ciudad", emp);
            DataRow fila = new Sucursal().Zona(emp).Rows.Cast<DataRow>().Single();
            // The description joins zone, country, department and city in that order, separated by
            // " / ".
            Assert.Equal("Centro / Paraguay / Central / Luque", fila["DESCRIPCION"]);
            Assert.Equal(zona, Convert.ToInt64(fila["CODIGO"]));
            // the list leaves no connection open
            Bd.SinConexionesAbiertas(() => { var s = new Sucursal(); s.Zona(emp); return s; });
        }

        [Fact]
        public void P1_HabilitarModificarQuitarMaquina()
        {
            long emp = Bd.Empresa();
            long suc = Bd.Alta("SUCURSAL", "CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODEMPRESA", "1", "Central", emp);
            var pc = new PC();
            Assert.True(pc.Insertar("127.0.0.10", "Caja 1", "PC-CAJA1", 3, emp, suc));
            // the same IP twice in a company breaks the key: False without a dialog, nothing added
            Assert.False(pc.Insertar("127.0.0.10", "Otra", "PC-X", 3, emp, suc));
            // Modificar takes the PC name before the description, while Insertar takes the
            // description first. So NOMBRE becomes "PC-CAJA2".
            Assert.True(pc.Modificar("127.0.0.10", "PC-CAJA2", "Caja 2", 3, emp, suc));
            Assert.Equal("PC-CAJA2", Bd.Valor("SELECT NOMBRE FROM PC WHERE IP = '127.0.0.10' AND CODEMPRESA = @p0", emp));
            var audit = Bd.Tabla("SELECT CODIGO, DESCRIPCION FROM AUDITORIA WHERE FORMULARIO = 'Habilitar Maquina' AND CODEMPRESA = @p0 ORDER BY CODAUDITORIA", emp);
            // Two rows: the successful insert and the change. The rejected insert adds none, and
            // the delete comes after this check.
            Assert.Equal(2, audit.Rows.Count);
            // CODIGO holds "Sucursal: " plus the branch description. DESCRIPCION joins "Ip:", the
            // IP, "Nombre Pc: " and the name with no separator.
            Assert.Equal("Sucursal: Central", audit.Rows[0]["CODIGO"]);
            Assert.Equal("Ip:127.0.0.10Nombre Pc: PC-CAJA2", audit.Rows[1]["DESCRIPCION"]);
            Assert.True(pc.Eliminar("127.0.0.10", emp));
            Assert.Equal(0, Bd.Cuenta("PC WHERE CODEMPRESA = @p0", emp));
        }

        [Fact]
        public void P2_RecorrerMaquinas()
        {
            long emp = Bd.Empresa();
            long suc = Bd.Alta("SUCURSAL", "CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODEMPRESA", "7", "Norte", emp);
            var pc = new PC();
            Assert.True(pc.Insertar("127.0.1.2", "Caja 2", "PC2", 3, emp, suc));
            Assert.True(pc.Insertar("127.0.1.1", "Caja 1", "PC1", 3, emp, suc));
            // The machines were added in reverse order, yet they come back sorted by IP.
            Assert.Equal(new[] { "127.0.1.1", "127.0.1.2" }, pc.DsRecorrerCodigo(emp).Tables[0].Rows.Cast<DataRow>().Select(r => (string)r["IP"]).ToArray());
            DataRow fila = pc.DsRecorrerDescripcion("127.0.1.2", emp).Tables[0].Rows[0];
            // The lookup joins the branch's description and number onto the machine row.
            Assert.Equal(new object[] { "PC2", "Caja 2", "Norte", "7" }, new[] { fila["NOMBRE"], fila["DESCRIPCION"], fila["DESSUCURSAL"], fila["NUMSUCURSAL"] });
        }
    }
}
