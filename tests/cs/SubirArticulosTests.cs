/*
 * Runs TiendaOnLine's SubirArticulos against a company database and a shop server that each test
 * builds for itself. It then reads both sides back, through PrestaSharp factories and Firebird
 * queries. Each test first seeds the shop with products or categories that the run must link to.
 * It then writes matching rows into the database with the helpers below, starts the program, and
 * compares the shop entities with the TO_ columns written back. The first test runs the program a
 * second time to check that updates reuse the ids already linked.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Bukimedia.PrestaSharp.Entities;
using language = Bukimedia.PrestaSharp.Entities.AuxEntities.language;
using Bukimedia.PrestaSharp.Factories;
using Xunit;
using static Suite;

// TiendaOnLine's SubirArticulos: <connection> SubirArticulos <employee> 0 0.
public class SubirArticulosTests : IDisposable
{
    /// <summary>
    /// xUnit creates one instance per test, so each test gets its own shop server, stopped by
    /// Dispose.
    /// </summary>
    readonly Shop shop = new Shop();
    readonly ProductFactory products;
    readonly CategoryFactory categories;

    public SubirArticulosTests()
    {
        products = new ProductFactory(shop.Api, Shop.Key, "");
        categories = new CategoryFactory(shop.Api, Shop.Key, "");
    }

    public void Dispose() => shop.Dispose();

    /// <summary>
    /// Builds one ARTICULOS insert. columnas and valores are appended as they are, so each must
    /// start with a comma and the two must line up one to one. CODIGO_BARRAS is "EAN" plus the
    /// reference, so reference R-7 gives EANR-7, which the barcode test relies on. TO_ENVIARARTWEB
    /// is always 'a'.
    /// </summary>
    static string Articulo(int id, string referencia, string nombre, string columnas = "", string valores = "", string visible = "a", int familia = 1) =>
        "insert into ARTICULOS (ID_ARTICULOS, REFERENCIA, CODIGO_BARRAS, NOMBRE_ART, VISIBLEWEB, TO_ENVIARARTWEB, ID_FAMILIAS" + columnas + ") values (" +
        id + ", '" + referencia + "', 'EAN" + referencia + "', '" + nombre + "', '" + visible + "', 'a', " + familia + valores + ")";

    /// <summary>
    /// The stock row is marked for sending with TO_ENVIARSTOCKWEB = 'a'.
    /// </summary>
    static string Stock(int articulo, int almacen, int cantidad) =>
        "insert into STOCK (ID_ARTICULOS, ID_ALMACENES, CANTIDAD, TO_ENVIARSTOCKWEB) values (" + articulo + ", " + almacen + ", " + cantidad + ", 'a')";

    /// <summary>
    /// Settings comes first so that CONFIGURACION points at this test's shop before the test's own
    /// rows are added. Family 2 has no description, subfamily 1 hangs from family 1, and the tax's
    /// TO_ID_IMPUESTOS 3 is the tax rules group the Mesa product is expected to receive.
    /// </summary>
    string Empresa(params string[] sqls) => NewDb("empresa.sql", new[] {
        shop.Settings,
        "insert into FAMILIAS (ID_FAMILIAS, FAMILIA, DESCRIPCION_FAM, VISIBLEWEB) values (1, 'Muebles', 'Muebles de casa', 'a')",
        "insert into SUBFAMILIA (ID_SUBFAMILIA, ID_FAMILIAS, SUBFAMILIA, VISIBLEWEB) values (1, 1, 'Mesas', 'a')",
        "insert into FAMILIAS (ID_FAMILIAS, FAMILIA, VISIBLEWEB) values (2, 'Jardin', 'a')",
        "insert into MARCAS (ID_MARCAS, MARCA) values (1, 'Roble Hnos')",
        "insert into MODELOS (ID_MODELOS, MODELO) values (1, 'Nogal')",
        "insert into IMPUESTOS (ID_IMPUESTOS, IMPUESTO, TO_ID_IMPUESTOS) values (1, 'IVA 21', 3)" }.Concat(sqls).ToArray());

    /// <summary>
    /// Creates an active shop category named in language 1 and returns its shop id.
    /// </summary>
    long Categoria(string nombre) => categories.Add(new category { name = { new language(1, nombre) }, active = 1 }).id;

    [Fact]
    public void FamiliesBrandsArticlesDiscountsStockAndImagesReachTheShopAndASecondRunCreatesOnlyANewSubfamily()
    {
        // JARDIN exists in the shop before the run; a later assertion expects family Jardin to be
        // linked to it.
        long jardin = Categoria("JARDIN");
        // These two shop products have the references of articles 2 and 3, so the run is expected
        // to link and update them rather than add new ones.
        long servicio = products.Add(new product { reference = "S-1" }).id;
        long viejo = products.Add(new product { reference = "V-1", active = 1 }).id;
        // Article 1 has two stock rows, 7 in warehouse 1 and 99 in warehouse 2, and only the 7 is
        // expected in the shop. Article 3 has an empty VISIBLEWEB and is already linked through
        // TO_ID_ARTICULOS, so product viejo should end up inactive.
        string db = Empresa(
            Articulo(1, "M-1", "Mesa", ", ID_SUBFAMILIA, ID_MARCAS, ID_MODELOS, ID_IMPUESTOS, PVP1, DTO1, ENVIMAGENWEB, IMAGEN, DESCRIPCION_ART", ", 1, 1, 1, 1, 100, 12.5, 'a', 'JPEGDATA', 'Mesa de nogal'"),
            Stock(1, 1, 7), Stock(1, 2, 99),
            Articulo(2, "S-1", "Montaje", ", PRODUCTO_SERVICIO", ", 'Servicio'", familia: 2),
            Stock(2, 1, 3),
            Articulo(3, "V-1", "Viejo", ", TO_ID_ARTICULOS", ", " + viejo, visible: ""));
        string salida = Tienda(null, db, "SubirArticulos", "1", "0", "0").Output;
        // The expected output is the end-of-run notice that points to the incidents.
        Assert.Equal("Atención: Fin proceso actualización datos tienda online, revise las indicendias para más información.\n", salida);

        var familias = Rows(db, "select ID_FAMILIAS, TO_ID_FAMILIAS from FAMILIAS order by 1");
        long muebles = Convert.ToInt64(familias[0][1]);
        Assert.Equal(jardin, Convert.ToInt64(familias[1][1]));
        category mueblesTO = categories.Get(muebles);
        Assert.Equal("Muebles de casa", mueblesTO.description.Single().Value);
        // The shop category for Muebles is expected to sit under category 2.
        Assert.Equal(2, mueblesTO.id_parent);
        long mesas = Convert.ToInt64(Scalar(db, "select TO_ID_SUBFAMILIA from SUBFAMILIA"));
        Assert.Equal(muebles, categories.Get(mesas).id_parent);

        var mesa = Rows(db, "select TO_ID_ARTICULOS, TO_ENVIARARTWEB, TO_F_ULTACTUALIZACION, TO_H_ULTACTUALIZACION, TO_ID_IMAGEN, ENVIMAGENWEB from ARTICULOS where ID_ARTICULOS = 1")[0];
        product mesaTO = products.Get(Convert.ToInt64(mesa[0]));
        // After the upload, the send flag is a blank, the update date is today and the update time
        // is zero.
        Assert.Equal(new object[] { " ", DateTime.Today, TimeSpan.Zero }, mesa.Skip(1).Take(3));
        // The name joins the article name and the model name with no space (Mesa + Nogal), while
        // link_rewrite uses the lower-case article name alone.
        Assert.Equal("MesaNogal", mesaTO.name.Single().Value);
        Assert.Equal("mesa", mesaTO.link_rewrite.Single().Value);
        Assert.Equal("Mesa de nogal", mesaTO.description.Single().Value);
        Assert.Equal(100m, mesaTO.price);
        Assert.Equal(3, mesaTO.id_tax_rules_group);
        // The expected category order is category 2, then the family, then the subfamily.
        Assert.Equal(new long[] { 2, muebles, mesas }, mesaTO.associations.categories.Select(c => c.id));
        var marca = new ManufacturerFactory(shop.Api, Shop.Key, "").Get(Convert.ToInt64(Scalar(db, "select TO_ID_MARCAS from MARCAS")));
        Assert.Equal("ROBLE HNOS", marca.name);
        var descuentos = new SpecificPriceFactory(shop.Api, Shop.Key, "");
        // DTO1 12.5 is expected as a reduction of 0.125, the percentage divided by 100.
        Assert.Equal(0.125m, descuentos.Get(descuentos.GetIdsByFilter(new Dictionary<string, string> { ["id_product"] = mesaTO.id.ToString() }, null).Single()).reduction);
        var imagenes = new ImageFactory(shop.Api, Shop.Key, "").GetProductImages(mesaTO.id);
        Assert.Equal(imagenes.Single().id, mesaTO.id_default_image);
        // TO_ID_IMAGEN receives the uploaded image's id, and ENVIMAGENWEB is cleared to a blank.
        Assert.Equal(new object[] { (int)imagenes.Single().id, " " }, mesa.Skip(4));

        var stock = new StockAvailableFactory(shop.Api, Shop.Key, "");
        // Filters by product id written in brackets and expects exactly one stock_available per
        // product.
        Func<long, stock_available> stockDe = p => stock.Get(stock.GetIdsByFilter(new Dictionary<string, string> { ["id_product"] = "[" + p + "]" }, null).Single());
        // Mesa gets quantity 7 with out_of_stock 2, while the service article gets 3 with
        // out_of_stock 1, so PRODUCTO_SERVICIO = 'Servicio' changes the out-of-stock setting.
        Assert.Equal(new[] { 7, 2 }, new[] { stockDe(mesaTO.id).quantity, stockDe(mesaTO.id).out_of_stock });
        Assert.Equal(new[] { 3, 1 }, new[] { stockDe(servicio).quantity, stockDe(servicio).out_of_stock });
        Assert.Equal(servicio, Convert.ToInt64(Scalar(db, "select TO_ID_ARTICULOS from ARTICULOS where ID_ARTICULOS = 2")));
        Assert.Equal(1, products.Get(servicio).active);
        Assert.Equal(0, products.Get(viejo).active);
        // Both warehouse-1 rows have their flag cleared to one blank each, which concatenates to
        // two spaces.
        Assert.Equal("  ", string.Concat(Rows(db, "select TO_ENVIARSTOCKWEB from STOCK where ID_ALMACENES = 1").Select(r => r[0])));

        // For the second run, every article is marked again with price 90, Mesa's warehouse-1
        // stock becomes 5, and a new subfamily Sillas is added under family 1.
        Exec(db, "update ARTICULOS set TO_ENVIARARTWEB = 'a', PVP1 = 90", "update STOCK set CANTIDAD = 5, TO_ENVIARSTOCKWEB = 'a' where ID_ARTICULOS = 1 and ID_ALMACENES = 1",
            "insert into SUBFAMILIA (ID_SUBFAMILIA, ID_FAMILIAS, SUBFAMILIA, VISIBLEWEB) values (2, 1, 'Sillas', 'a')");
        Tienda(null, db, "SubirArticulos", "1", "0", "0");
        // Three products and four categories mean the second run added the new subfamily's
        // category without duplicating any product.
        Assert.Equal(3, products.GetIds().Count);
        Assert.Equal(4, categories.GetIds().Count);
        Assert.Equal(muebles, categories.Get(Convert.ToInt64(Scalar(db, "select TO_ID_SUBFAMILIA from SUBFAMILIA where ID_SUBFAMILIA = 2"))).id_parent);
        // The brand still maps to a single manufacturer.
        Assert.Single(new ManufacturerFactory(shop.Api, Shop.Key, "").GetIds());
        Assert.Equal(90m, products.Get(mesaTO.id).price);
        Assert.Equal(marca.id, products.Get(mesaTO.id).id_manufacturer);
        Assert.Equal("MesaNogal", products.Get(mesaTO.id).name.Single().Value);
        // The discount stays a single specific price with the same reduction.
        Assert.Equal(0.125m, descuentos.Get(descuentos.GetIds().Single()).reduction);
        Assert.Equal(5, stockDe(mesaTO.id).quantity);
    }

    [Fact]
    public void ByBarcodeAnArticleWithoutModelOrDiscountIsLinkedAndAShorterImageArrivesWhole()
    {
        // The reference equals the article's barcode, EAN plus R-7, which VENDER_POR = 'Código'
        // makes the key for matching.
        long enlazado = products.Add(new product { reference = "EANR-7" }).id;
        var descuentos = new SpecificPriceFactory(shop.Api, Shop.Key, "");
        // The article has no DTO1, and afterwards the shop is expected to hold no specific price
        // at all.
        descuentos.Add(new specific_price { id_product = enlazado, reduction = 0.1m });
        string foto = "foto-" + Guid.NewGuid().ToString("N") + ".jpg";
        // The file named by NOMBRE_IMAGEN already holds longer text than IMAGEN's 'CORTA'. The
        // download must return exactly CORTA, so nothing of the older content may remain.
        System.IO.File.WriteAllText(System.IO.Path.Combine(System.IO.Path.GetTempPath(), foto), "UNA IMAGEN ANTERIOR MUCHO MAS LARGA");
        string db = Empresa("update CONFIGURACION set VENDER_POR = 'Código'",
            Articulo(1, "R-7", "Silla", ", ENVIMAGENWEB, IMAGEN, NOMBRE_IMAGEN", ", 'a', 'CORTA', '" + foto + "'"));
        Tienda(null, db, "SubirArticulos", "1", "0", "0");
        Assert.Equal(enlazado, Convert.ToInt64(Scalar(db, "select TO_ID_ARTICULOS from ARTICULOS")));
        Assert.Equal("Silla", products.Get(enlazado).name.Single().Value);
        Assert.Empty(descuentos.GetIds());
        using (var web = new System.Net.WebClient())
        {
            // Basic authentication uses the shop key as the user name and an empty password.
            web.Headers[System.Net.HttpRequestHeader.Authorization] = "Basic " + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Shop.Key + ":"));
            long imagen = new ImageFactory(shop.Api, Shop.Key, "").GetProductImages(enlazado).Single().id;
            Assert.Equal("CORTA", web.DownloadString(shop.Api + "/images/products/" + enlazado + "/" + imagen));
        }
    }
}
