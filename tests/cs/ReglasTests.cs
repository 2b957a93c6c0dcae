/*
 * Checks Program's static helpers directly. The first test covers how a date becomes text for the
 * shop ("PS") and for the database ("FB"). The second covers how empty values and defaults become
 * SQL literals for each column kind, and how quotes are escaped. Only the default case opens a
 * database, because ImportDatos_ValorDatoDefecto reads its defaults from a row of a reader.
 */
using System;
using FirebirdSql.Data.FirebirdClient;
using TiendaOnLine;
using Xunit;
using static Suite;

// The rules that TiendaOnLine's imports and updates rest on.
public class ReglasTests
{
    [Fact]
    public void ConvierteFechaHoraWritesTheShopsAndTheDatabasesFormatsWithLeadingZeros()
    {
        // Every part below ten shows the padding: 9:05:04 must come out as 09:05:04, and the FB
        // date puts the month before the day (03/07).
        var fecha = new DateTime(2026, 3, 7, 9, 5, 4);
        Assert.Equal("2026-03-07 09:05:04", Program.ConvierteFechaHora(fecha, "PS", false));
        Assert.Equal("03/07/2026", Program.ConvierteFechaHora(fecha, "FB", false));
        Assert.Equal("09:05", Program.ConvierteFechaHora(fecha, "FB", true));
        // For the shop, asking for the time alone yields empty text.
        Assert.Equal("", Program.ConvierteFechaHora(fecha, "PS", true));
        Assert.Equal("2026-12-25 18:30:59", Program.ConvierteFechaHora(new DateTime(2026, 12, 25, 18, 30, 59), "PS", false));
    }

    [Fact]
    public void EmptyValuesAndDefaultsAreWrittenAsSqlForTheirKindOfColumn()
    {
        Assert.Equal("''", Program.ImportDatos_MontaValoresInsert("C"));
        Assert.Equal("' '", Program.ImportDatos_MontaValoresInsert("L"));
        Assert.Equal("0", Program.ImportDatos_MontaValoresInsert("N"));
        Assert.Equal("null", Program.ImportDatos_MontaValoresInsert("F"));
        Assert.Equal("null", Program.ImportDatos_MontaValoresInsert("B0"));
        Assert.Equal("''", Program.ImportDatos_MontaValoresInsert("B1"));
        using (var c = new FbConnection(NewDb("comun.sql")))
        {
            c.Open();
            // The default columns carry an O_ prefix, with an _X column beside O_NID_PAISES.
            using (var defaults = new FbCommand("select ' Madrid ' as O_CPOBLACION, 34 as O_NID_PAISES, 'x' as O_NID_PAISES_X from rdb$database", c).ExecuteReader())
            {
                defaults.Read();
                // The spaces around ' Madrid ' are trimmed before the value is quoted.
                Assert.Equal("'Madrid'", Program.ImportDatos_ValorDatoDefecto(defaults, "POBLACION", "C"));
                Assert.Equal("34", Program.ImportDatos_ValorDatoDefecto(defaults, "ID_PAISES", "N"));
                // For kind B0 the expected answer is "vacío" even though O_NID_PAISES holds 34,
                // and a field with no O_ column at all (CODPOSTAL) gives the same.
                Assert.Equal("vacío", Program.ImportDatos_ValorDatoDefecto(defaults, "ID_PAISES", "B0"));
                Assert.Equal("vacío", Program.ImportDatos_ValorDatoDefecto(defaults, "CODPOSTAL", "C"));
            }
        }
        Assert.Equal("O''Donnell", Program.TextoSql("O'Donnell"));
        Assert.Equal("", Program.TextoSql(null));
    }
}
