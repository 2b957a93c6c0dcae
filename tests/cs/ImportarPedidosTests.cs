/*
 * Runs the program's ImportarPedidos and SubirImportar commands against an in-memory shop that
 * each test creates and disposes, then checks the rows written to a fresh database. The
 * constructor fills the shop with one country, one carrier and one customer with two addresses.
 * Pedido adds an order for that customer. Empresa builds the database from empresa.sql, the shop
 * settings, fixed lookup rows and the test's own statements. Fila flattens a single result row
 * into text.
 */
using System;
using System.Linq;
using Bukimedia.PrestaSharp.Entities;
using Bukimedia.PrestaSharp.Factories;
using Xunit;
using static Suite;

// TiendaOnLine's ImportarPedidos and SubirImportar: <connection> ImportarPedidos <employee> 0 0.
public class ImportarPedidosTests : IDisposable
{
    const string Fin = "Atención: Fin proceso actualización datos tienda online, revise las indicendias para más información.\n";
    readonly Shop shop = new Shop();
    /// <summary>
    /// Ids the shop gave to what the constructor adds; casa and oficina are both addresses of the
    /// customer cliente.
    /// </summary>
    readonly long carrier, cliente, casa, oficina;

    public ImportarPedidosTests()
    {
        // The shop numbers ids from the highest stored id plus one, so this first country gets id
        // 1, which the addresses below use as id_country.
        new CountryFactory(shop.Api, Shop.Key, "").Add(new country { iso_code = "ES" });
        carrier = new CarrierFactory(shop.Api, Shop.Key, "").Add(new carrier { name = "Correos", id_tax_rules_group = 3 }).id;
        cliente = new CustomerFactory(shop.Api, Shop.Key, "").Add(new customer { firstname = "Ana", lastname = "Pérez", email = "ana@dest.test" }).id;
        var addresses = new AddressFactory(shop.Api, Shop.Key, "");
        // Only casa has a VAT number and the town Chamartin; the first test expects the new
        // customer's CIF_NIF B123 and ID_POBLACIONES 2 (Chamartin), both from this address.
        casa = addresses.Add(new address { id_customer = cliente, id_country = 1, alias = "Casa", vat_number = "B123", postcode = "28001", city = "Chamartin", address1 = "Calle 1" }).id;
        oficina = addresses.Add(new address { id_customer = cliente, id_country = 1, alias = "Oficina", postcode = "28001", city = "Madrid", address1 = "Calle 2" }).id;
    }

    public void Dispose() => shop.Dispose();

    long Pedido(string payment, decimal carrierTax, params order_row[] rows)
    {
        // Every order ships to oficina with 4.13 shipping before tax, and its reference is "REF"
        // plus the payment, so imported rows can be told apart.
        var order = new order { id_customer = cliente, id_carrier = carrier, id_address_delivery = oficina, payment = payment, reference = "REF" + payment,
            date_add = "2026-12-10 10:00:00", carrier_tax_rate = carrierTax, total_shipping_tax_excl = 4.13m };
        order.associations.order_rows.AddRange(rows);
        return new OrderFactory(shop.Api, Shop.Key, "").Add(order).id;
    }

    /// <summary>
    /// The test's statements run after the fixed ones and can override them. The fixed rows link
    /// shop values to local ids: payment 'Bank wire' to FORMAPAGO 1, tax group 3 (the carrier's) to
    /// IMPUESTOS 1, and shop product 50 to ARTICULOS 1. Two towns share postcode 28001 and differ
    /// only by name.
    /// </summary>
    string Empresa(params string[] sqls) => NewDb("empresa.sql", new[] {
        shop.Settings,
        "update CONFIGURACION set ID_SITUACIONPRES_SUB2 = 5, IMPGASTOSPORTESVEN = 'a', ID_IMPUESTOS_SUB3 = 2",
        "insert into DELEGACIONES (ID_DELEGACIONES, ID_FORMAPAGO, T_PRECIO) values (3, 7, 2)",
        "update EMPLEADOS set ID_DELEGACIONES = 3",
        "update DEPARTAMENTOS set ID_SERIES_SUB2 = 4",
        "insert into PAISES (ID_PAISES, CODIGO2LETRAS) values (1, 'ES')",
        "insert into PROVINCIA (ID_PROVINCIA, ID_PAISES) values (1, 1)",
        "insert into POBLACIONES (ID_POBLACIONES, ID_PROVINCIA, POBLACION, MUNICIPIO, CODPOSTAL) values (1, 1, 'Madrid', 'Madrid', '28001')",
        "insert into POBLACIONES (ID_POBLACIONES, ID_PROVINCIA, POBLACION, MUNICIPIO, CODPOSTAL) values (2, 1, 'Chamartin', 'Madrid', '28001')",
        "insert into FORMAPAGO (ID_FORMAPAGO, TO_FORMAPAGO) values (1, 'Bank wire')",
        "insert into TRANSPORTISTAS (ID_TRANSPORTISTAS, TRANSPORTISTA) values (1, 'CORREOS')",
        "insert into IMPUESTOS (ID_IMPUESTOS, IMPUESTO, TO_ID_IMPUESTOS) values (1, 'IVA 21', 3)",
        "insert into ARTICULOS (ID_ARTICULOS, REFERENCIA, NOMBRE_ART, TO_ID_ARTICULOS, ID_IMPUESTOS, COSTE_MEDIO, COSTE_ULTIMO) values (1, 'M-1', 'Mesa', 50, 1, 0.40, 2)" }.Concat(sqls).ToArray());

    /// <summary>
    /// Single throws unless the query gives exactly one row; dates become yyyy-MM-dd and other
    /// values invariant trimmed text, so FECHA reads "2026-12-10" and 4.13m reads "4.13".
    /// </summary>
    static string Fila(string db, string sql) => string.Join(" ", Rows(db, sql).Single().Select(v => v is DateTime d ? d.ToString("yyyy-MM-dd") : Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture).Trim()));

    [Fact]
    public void NewOrdersBecomeOrdersOfANewCustomerWithItsAddressesAndASecondRunFindsNone()
    {
        Pedido("Bank wire", 21m, new order_row { product_id = 50, product_quantity = 2, product_price = 10.5m, product_name = "Mesa" },
            new order_row { product_id = 999, product_quantity = 1, product_price = 3m, product_name = "Otro" });
        // Postcode 13001 matches no POBLACIONES row, so this address is expected with town 0 and
        // province 0.
        long marsella = new AddressFactory(shop.Api, Shop.Key, "").Add(new address { id_customer = cliente, id_country = 1, alias = "Marsella", postcode = "13001", city = "Marseille", address1 = "Rue 3" }).id;
        string db = Empresa();
        Assert.Equal(Fin, Tienda(null, db, "ImportarPedidos", "1", "0", "0").Output);

        // Expected values: country 1 from ES, town 2 from casa's Chamartin, province 1, delegation
        // 3 from the employee, then payment 7 and price type 2 from delegation 3.
        Assert.Equal(cliente + " Ana Pérez B123 ana@dest.test 1 2 1 3 7 2", Fila(db, "select TO_ID_CLIENTES, NOMBRECOMERCIAL, CIF_NIF, E_MAIL, ID_PAISES, ID_POBLACIONES, ID_PROVINCIA, ID_DELEGACIONES, ID_FORMAPAGO, T_PRECIO from CLIENTES"));
        Assert.Equal(new[] { casa + " Casa 2 1 ana@dest.test", oficina + " Oficina 1 1 ana@dest.test", marsella + " Marsella 0 0 ana@dest.test" },
            Rows(db, "select TO_ID_CLIDIRECCIONES, DENOMINACION, ID_POBLACIONES, ID_PROVINCIA, E_MAIL from CLIDIRECCIONES order by 1").Select(r => string.Join(" ", r.Select(v => v.ToString().Trim()))));
        // Expected values: delegation 3, series 4 from DEPARTAMENTOS, payment 1 from 'Bank wire',
        // state 5 from CONFIGURACION. The carrier's tax group 3 matches IMPUESTOS 1
        // (ID_IMPUESTOS_SUB5). The delivery address is oficina.
        Assert.Equal("1 3 1 4 1 1 5 1 2 1 oficina REFBank wire 2026-12-10 4.13 Pendiente servir a",
            Fila(db, "select P.TO_ID_PEDIDOS, P.ID_DELEGACIONES, P.ID_DEPARTAMENTOS, P.ID_SERIES, P.ID_ALMACENES, P.ID_FORMAPAGO, P.ID_SITUACIONPRES, P.ID_IMPUESTOS_SUB5, P.ID_IMPUESTOS_SUB6, P.ID_TRANSPORTISTAS, " +
                "(select lower(DENOMINACION) from CLIDIRECCIONES D where D.ID_CLIDIRECCIONES = P.ID_CLIDIRECCIONES_SUB2), P.REFERENCIA, P.FECHA, P.IMPORTE_PORTES, P.ESTADO, P.TO_TIENDA_ONLINE from PEDIDOS P"));
        // The Mesa line takes article 1 through TO_ID_ARTICULOS 50 and its COSTE_MEDIO 0.40, not
        // COSTE_ULTIMO.
        Assert.Equal(new[] { "1 M-1 Mesa 2 10.5 1 1 0.4", "0  Otro 1 3 0 1 0" },
            Rows(db, "select ID_ARTICULOS, CODIGO_REFERENCIA, DESCRIPCION, CANTIDAD, PRECIO, ID_IMPUESTOS, ID_ALMACENES, COSTE_MEDIO from LINEAS_PEDIDOS order by ID_LINEAS_PEDIDOS")
                .Select(r => string.Join(" ", r.Select(v => Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture)))));
        // The local carrier row is expected to receive the shop carrier's id.
        Assert.Equal(carrier, Convert.ToInt64(Scalar(db, "select TO_ID_TRANSPORTISTAS from TRANSPORTISTAS")));

        // A second run imports nothing and leaves the one order in place.
        Assert.Equal("Atención: No se han encontrado pedidos nuevos para importar.\n", Tienda(null, db, "ImportarPedidos", "1", "0", "0").Output);
        Assert.Single(Rows(db, "select 1 from PEDIDOS"));
    }

    [Fact]
    public void AKnownCustomerIsUpdatedAndOnlyNewerOrdersAreImportedWithTheGeneralShippingTaxAndNoPaymentMethod()
    {
        // Orders get ids 1, 2 and 3; the database already holds order 1, so only 2 and 3 are
        // expected to be imported.
        Pedido("Bank wire", 21m);
        Pedido("Contra reembolso", 0m, new order_row { product_id = 50, product_quantity = 1, product_price = 10m, product_name = "Mesa" });
        Pedido("Bank wire", 0m);
        string db = Empresa("insert into CLIENTES (ID_CLIENTES, NOMBRECOMERCIAL, E_MAIL) values (8, 'Ana antigua', 'ana@dest.test')",
            "insert into PEDIDOS (TO_ID_PEDIDOS) values (1)",
            "update TRANSPORTISTAS set TRANSPORTISTA = 'Correos Express', TO_ID_TRANSPORTISTAS = " + carrier);
        Assert.Equal(Fin, Tienda(null, db, "ImportarPedidos", "1", "0", "0").Output);
        Assert.Equal("8 Ana Pérez " + cliente + " 2", Fila(db, "select ID_CLIENTES, NOMBRECOMERCIAL, TO_ID_CLIENTES, ID_POBLACIONES from CLIENTES"));
        // Order 2's payment matches no FORMAPAGO, giving 0. Both orders have a carrier tax rate of
        // 0, and expect tax 2, the ID_IMPUESTOS_SUB3 set in CONFIGURACION. Carrier 1 is the local
        // row already linked to the shop carrier.
        Assert.Equal(new[] { "2 8 0 2 1", "3 8 1 2 1" }, Rows(db, "select TO_ID_PEDIDOS, ID_CLIENTES, ID_FORMAPAGO, ID_IMPUESTOS_SUB5, ID_TRANSPORTISTAS from PEDIDOS where TO_ID_PEDIDOS > 1 order by 1")
            .Select(r => string.Join(" ", r)));
        // The shop carrier is expected to take the local name 'Correos Express'.
        Assert.Equal("Correos Express", new CarrierFactory(shop.Api, Shop.Key, "").Get(carrier).name);
    }

    [Fact]
    public void ANewCustomerWithoutTaxNumberIsNotTakenForALocalCustomerWithoutOne()
    {
        // Luis has no tax number and neither does Bar Pepe; the test expects a new CLIENTES row
        // linked to luis instead of a match on the empty number.
        long luis = new CustomerFactory(shop.Api, Shop.Key, "").Add(new customer { firstname = "Luis", lastname = "Gil", email = "luis@dest.test" }).id;
        new AddressFactory(shop.Api, Shop.Key, "").Add(new address { id_customer = luis, id_country = 1, alias = "Casa", postcode = "28001", city = "Madrid", address1 = "Calle 3" });
        // This order has no delivery address.
        new OrderFactory(shop.Api, Shop.Key, "").Add(new order { id_customer = luis, id_carrier = carrier, payment = "Bank wire", reference = "REFL", date_add = "2026-12-10 10:00:00" });
        string db = Empresa("insert into CLIENTES (ID_CLIENTES, NOMBRECOMERCIAL, E_MAIL) values (8, 'Bar Pepe', 'pepe@bar.test')");
        Assert.Equal(Fin, Tienda(null, db, "ImportarPedidos", "1", "0", "0").Output);
        Assert.Equal(new[] { "Bar Pepe pepe@bar.test 0", "Luis Gil luis@dest.test " + luis },
            Rows(db, "select NOMBRECOMERCIAL, E_MAIL, TO_ID_CLIENTES from CLIENTES order by NOMBRECOMERCIAL").Select(r => string.Join(" ", r)));
        Assert.Equal("Luis Gil", Fila(db, "select C.NOMBRECOMERCIAL from PEDIDOS P join CLIENTES C on C.ID_CLIENTES = P.ID_CLIENTES"));
    }

    [Fact]
    public void SubirImportarImportsTheOrdersAndThenSendsTheArticles()
    {
        // Order 1 is new and article 2 is marked for sending, so both phases of SubirImportar have
        // work to do.
        Pedido("Bank wire", 0m);
        string db = Empresa("insert into FAMILIAS (ID_FAMILIAS, FAMILIA, VISIBLEWEB) values (1, 'Muebles', 'a')",
            "insert into ARTICULOS (ID_ARTICULOS, REFERENCIA, NOMBRE_ART, ID_FAMILIAS, VISIBLEWEB, TO_ENVIARARTWEB) values (2, 'S-1', 'Silla', 1, 'a', 'a')");
        Assert.Equal(Fin + Fin, Tienda(null, db, "SubirImportar", "1", "0", "0").Output);
        Assert.Single(Rows(db, "select 1 from PEDIDOS where TO_ID_PEDIDOS = 1"));
        // The article's TO_ID_ARTICULOS holds the id of the product created in the shop.
        var silla = new ProductFactory(shop.Api, Shop.Key, "").Get(Convert.ToInt64(Scalar(db, "select TO_ID_ARTICULOS from ARTICULOS where ID_ARTICULOS = 2")));
        Assert.Equal("S-1", silla.reference);

        // With no new order, the articles that changed are still sent.
        Exec(db, "update ARTICULOS set NOMBRE_ART = 'Silla roja', TO_ENVIARARTWEB = 'a' where ID_ARTICULOS = 2");
        // With no new order, the first phase only prints its notice and the second still runs.
        Assert.Equal("Atención: No se han encontrado pedidos nuevos para importar.\n" + Fin, Tienda(null, db, "SubirImportar", "1", "0", "0").Output);
        Assert.Equal("Silla roja", new ProductFactory(shop.Api, Shop.Key, "").Get(silla.id).name.Single().Value);
    }
}
