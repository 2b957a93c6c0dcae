/*
 * Starts TiendaOnLine for one function with positional arguments (connection, function name,
 * employee, shop id, extra id) against a new database and this instance's shop. It then checks the
 * printed message and the state left in the shop and in the database. Shop ids come from factories
 * called before the program runs, and the database rows are inserted pointing at them. The last
 * test passes no arguments, so the program depends on TO_Configuracion.ini in its working folder.
 */
using System;
using System.IO;
using System.Linq;
using Bukimedia.PrestaSharp.Entities;
using Bukimedia.PrestaSharp.Factories;
using Xunit;
using static Suite;

// TiendaOnLine (003) started as the ERP does: <connection> <function> <employee> <shop id> <image or combination id>.
public class TiendaTests : IDisposable
{
    readonly Shop shop = new Shop();

    public void Dispose() => shop.Dispose();

    [Fact]
    public void TestearConexionReportsTheConnectionOrWhatIsWrong()
    {
        string db = NewDb("empresa.sql", shop.Settings);
        // With correct settings, the output is exactly the success notice.
        Assert.Equal("Atención: Conexión con la tienda online realizada con éxito.\n", Tienda(null, db, "TestearConexion", "1", "0", "0").Output);
        // A wrong key is expected to give the permission message.
        Exec(db, "update CONFIGURACION set TO_CUENTA = 'OTRA'");
        Assert.Contains("No se tiene permiso para acceder a la tienda online, revise la clave de acceso.", Tienda(null, db, "TestearConexion", "1", "0", "0").Output);
        // Appending /tienda to a working URL makes it unreachable, which should give the address
        // message.
        Exec(db, shop.Settings, "update CONFIGURACION set TO_BASEURL = TO_BASEURL || '/tienda'");
        Assert.Contains("No se puede acceder a la tienda online, revise la dirección de la tienda.", Tienda(null, db, "TestearConexion", "1", "0", "0").Output);
        // An empty URL and an empty key each get a message of their own.
        Exec(db, "update CONFIGURACION set TO_BASEURL = ''");
        Assert.Equal("Atención: No ha indicado la dirección de la tienda online.\n", Tienda(null, db, "TestearConexion", "1", "0", "0").Output);
        Exec(db, shop.Settings, "update CONFIGURACION set TO_CUENTA = ''");
        Assert.Equal("Atención: No ha indicado una clave de acceso para la tienda online.\n", Tienda(null, db, "TestearConexion", "1", "0", "0").Output);
        Exec(db, shop.Settings);
        // Stopping the server makes the shop unreachable; the Dispose at the end of the test then
        // only waits on a process that has already exited.
        shop.Dispose();
        Assert.Contains("la tienda no está en servicio", Tienda(null, db, "TestearConexion", "1", "0", "0").Output);
    }

    [Fact]
    public void BorrarImagenDeletesTheShopImageAndClearsTheArticlesImage()
    {
        var products = new ProductFactory(shop.Api, Shop.Key, "");
        long id = products.Add(new product { reference = "A1" }).id;
        var images = new ImageFactory(shop.Api, Shop.Key, "");
        // The same empty temp file is uploaded twice to give two images, and the article points at
        // the second.
        string file = Path.GetTempFileName();
        images.AddProductImage(id, file);
        images.AddProductImage(id, file);
        long[] before = images.GetProductImages(id).Select(i => i.id).ToArray();
        string db = NewDb("empresa.sql", shop.Settings, "insert into ARTICULOS (REFERENCIA, TO_ID_ARTICULOS, TO_ID_IMAGEN) values ('A1', " + id + ", " + before[1] + ")");
        // The fourth argument is the shop product id and the fifth is the image id.
        Assert.Contains("Se ha borrado la imagen", Tienda(null, db, "BorrarImagen", "1", id.ToString(), before[1].ToString()).Output);
        // Only the first image is left on the product.
        Assert.Equal(new[] { before[0] }, images.GetProductImages(id).Select(i => i.id));
        // The article's image id is reset to 0.
        Assert.Equal(0, Scalar(db, "select TO_ID_IMAGEN from ARTICULOS"));
    }

    [Fact]
    public void FamiliaSubFamMostrarDeactivatesTheShopCategory()
    {
        var categories = new CategoryFactory(shop.Api, Shop.Key, "");
        long id = categories.Add(new category { active = 1 }).id;
        string db = NewDb("empresa.sql", shop.Settings);
        // The category id goes in the fourth argument, and the fifth is unused here.
        Assert.Contains("Se ha actualizado correctamente la categoría", Tienda(null, db, "FamiliaSubFamMostrar", "1", id.ToString(), "0").Output);
        Assert.Equal(0, categories.Get(id).active);
    }

    [Fact]
    public void ArticulosMostrarDeactivatesTheShopProductAndDatesTheArticle()
    {
        var products = new ProductFactory(shop.Api, Shop.Key, "");
        long id = products.Add(new product { reference = "A1", active = 1 }).id;
        string db = NewDb("empresa.sql", shop.Settings, "insert into ARTICULOS (REFERENCIA, TO_ID_ARTICULOS) values ('A1', " + id + ")");
        Tienda(null, db, "ArticulosMostrar", "1", id.ToString(), "0");
        Assert.Equal(0, products.Get(id).active);
        // The article receives today's date and a time that is not null.
        var fecha = Rows(db, "select TO_F_ULTACTUALIZACION, TO_H_ULTACTUALIZACION from ARTICULOS")[0];
        Assert.Equal(DateTime.Today, fecha[0]);
        Assert.NotEqual(DBNull.Value, fecha[1]);
    }

    [Fact]
    public void WithoutArgumentsTheIniLeadsToTheSubscriptionCheckAndWithoutItToTheLog()
    {
        // One folder is shared by both runs, so an ini file can be written between them and each
        // log can be read back.
        string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "tienda-" + Guid.NewGuid().ToString("N"))).FullName;
        var sinIni = Tienda(dir);
        // Without an ini file, nothing is printed that the test checks, and the log starts with
        // the missing-file notice.
        Assert.StartsWith("---No se ha encontrado el fichero de configuración .ini en el trayecto ", sinIni.Log);
        // The ini gives the server, the company, the port and the employee code.
        File.WriteAllText(Path.Combine(dir, "TO_Configuracion.ini"), "[Servidor]\nNombre=localhost\nEmpresa=EMPRE001\nPuerto=3050\n[OtrosDatos]\nCodigoEmpleado=1\n");
        var conIni = Tienda(dir);
        // With the ini, the run is expected to stop at the subscription check, printing a notice
        // and logging a line.
        Assert.StartsWith("Atención: La sincronización con tienda online requiere suscripción.", conIni.Output);
        Assert.Equal("---No tiene contratado el módulo de tienda online.\n", conIni.Log);
    }
}
