/*
 * Synchronises a Firebird business database with a PrestaShop store through the PrestaSharp
 * client. Main reads its settings from TO_Configuracion.ini when run without arguments, or from
 * five positional arguments otherwise. It then opens the company database, reads the CONFIGURACION
 * row, probes the shop API and dispatches on a function name. The upload path sends families,
 * subfamilies, brands, products, discounts, images and stock; the import path brings in new orders
 * with their customers, addresses and lines. Local rows are inserted through stored procedures
 * whose argument lists are rebuilt from Firebird's parameter metadata, and progress and errors go
 * to the shared log writer cFicLog.
 */
using System;
using System.Data;
using System.Linq;
using System.IO;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using FirebirdSql.Data.FirebirdClient;
using Bukimedia.PrestaSharp.Factories;
using System.Collections.Concurrent;
namespace TiendaOnLine
{ 
    class Program
    {
        /// <summary>
        /// Win32 MessageBox imported from User32. Every call in this class passes 0 as the owner
        /// handle, so the dialog has no parent window and blocks the process until the user closes
        /// it. The return value is never read here.
        /// </summary>
        [DllImport("User32", EntryPoint = "MessageBox")]
        public static extern int MessageBox(int Hwnd, string text, string caption, int type);

        /// <summary>
        /// Log writer shared as a static by Main and all helpers. Main truncates or creates
        /// TiendaOnLine.log before anything else runs, so the file holds one run only. A write
        /// after Close throws ObjectDisposedException, which is why the branches that close it go
        /// on to end the process.
        /// </summary>
        public static StreamWriter cFicLog;

        /// <summary>
        /// Runs one synchronisation per process. With arguments, the positions are: 0 a complete
        /// Firebird connection string, 1 the function name, 2 the employee id, 3 a shop-side id
        /// (product or category) and 4 the image id for BorrarImagen. Each position is read without
        /// a length check, so a caller that passes arguments must pass all five. The recognised
        /// names are TestearConexion, BorrarImagen, FamiliaSubFamMostrar, ArticulosMostrar,
        /// ImportarPedidos, SubirArticulos and SubirImportar; any other name passes the connection
        /// checks and then only closes the log.
        /// </summary>
        static void Main(string[] args)
        {
            string cFbConn = "";
            string cConStr = "";
            string cFunc = "";
            string cMensaje = "";
            string cFicConfIni = "";
            // The current working directory, not the executable's folder, is where the log and the
            // ini file are looked for, so the caller's start directory decides which files are
            // used.
            string cPath = Environment.CurrentDirectory;
            string cNombreServer = "";
            string cEmpresa = "";
            string cPuerto = "";
            string cCodigoEmpleado = "";
            int nIDEmpleado=0;
            long nIDDeTienda=0;
            long nProducto_atributo_Id = 0;
            bool lMuestraMensaje = false;

            FbConnection Conexion = new FbConnection();
            FbConnection ConexionPedisol = new FbConnection();
            // An existing log is emptied before appending, so each run starts a fresh log.
            // Otherwise the file is created and its stream closed at once, so that AppendText can
            // open it.
            if (File.Exists(cPath + "\\TiendaOnLine.log"))
            {
                File.WriteAllText(cPath + "\\TiendaOnLine.log", string.Empty);
                cFicLog = File.AppendText(cPath + "\\TiendaOnLine.log");
            }
            else
            {
                FileStream fs;
                fs = File.Create(cPath + "\\TiendaOnLine.log");
                fs.Close();
                cFicLog = File.AppendText(cPath + "\\TiendaOnLine.log");
            }

            // No arguments means a run driven by the ini file; any arguments mean a call from the
            // business program with the values in fixed positions.
            if (args.Length == 0)
            {
                //Nombre del servidor donde está la base de datos, el número de puerto, el nombre del programa y el código del empleado se va a recuperar el fichero .ini de configuración
                if (File.Exists(cPath + "\\TO_Configuracion.ini"))
                {
                    cFicConfIni = cPath + "\\TO_Configuracion.ini";
                    var MyIni = new IniFile(cFicConfIni);
                    // IniFile.Read takes the key first and the section second. Server name,
                    // company database and port come from section Servidor, and the employee code
                    // from OtrosDatos.
                    cNombreServer = MyIni.Read("Nombre", "Servidor");
                    cEmpresa = MyIni.Read("Empresa", "Servidor");
                    cPuerto = MyIni.Read("Puerto", "Servidor");
                    cCodigoEmpleado = MyIni.Read("CodigoEmpleado", "OtrosDatos");
                    // The Firebird database spec is the server and the database joined by a colon,
                    // so Nombre srv and Empresa emp.fdb give srv:emp.fdb. Even with both keys
                    // empty the result is ":", which matters for the empty check further down.
                    cFbConn = cNombreServer + ":" + cEmpresa;
                    // The ini route always runs SubirArticulos. With lMuestraMensaje false, most
                    // of its errors go to the log rather than to dialogs.
                    cFunc = "SubirArticulos";
                    cMensaje = "sincronizar artículos, familias y subfamilias";
                    lMuestraMensaje = false;
                }
                else
                {
                    //Se revisará si se ha podido acceder al configuration.ini y los datos de accesos, servidor, puerto y nombre de la empresa
                    cFicLog.WriteLine("---No se ha encontrado el fichero de configuración .ini en el trayecto " + cPath + "\\TO_Configuracion.ini para la tienda online.");
                    cFicLog.Close();
                    Environment.Exit(0);
                }
            }
            else
            {
                //Se recuperan las variables que envía el programa servidor del gestor
                cFbConn = args[0];
                // Positions 1 to 4 are read and converted directly. Convert.ToInt32 and
                // Convert.ToInt64 throw FormatException on non-numeric text, and a missing
                // position throws IndexOutOfRangeException; either ends the process with an
                // unhandled exception.
                cFunc = args[1];
                nIDEmpleado = Convert.ToInt32(args[2]);
                nIDDeTienda = Convert.ToInt64(args[3]);
                // nProducto_atributo_Id is read only by BorrarImagen, where it is the image id
                // handed to DeleteProductImage.
                nProducto_atributo_Id = Convert.ToInt64(args[4]);
                cMensaje = "sincronizar artículos, familias y subfamilias";
                // When called from the business program, errors are shown in dialogs instead of
                // being logged.
                lMuestraMensaje = true;
            }

            //Se revisará si se ha podido acceder a la base de datos común
            if (args.Length == 0 || args.Length<3)
            {
                // Licence check against the common database, reached on the ini route. The
                // database name after the server is fixed in the string, the Empresa value is not
                // used, and the port comes from the ini. The pooling settings match those of the
                // company connection built below.
                cConStr = "User=SYSDBA;Password=<SYSDBA_PASSWORD>;Database=" + cNombreServer + ":RENNOLIN;DataSource=localhost;Port=" + cPuerto + ";Dialect=3;Charset=NONE;Role=;Connection lifetime=15;Pooling=true;MinPoolSize=0;MaxPoolSize=50;Packet Size=8192;ServerType=0";
                try
                {
                    // The connection is opened only if it is closed. A failure of any kind is
                    // reported by dialog or log, according to lMuestraMensaje, and the process
                    // exits with code 0, the same code a successful run returns.
                    ConexionPedisol.ConnectionString = cConStr;
                    if (ConexionPedisol.State == ConnectionState.Closed)
                    {
                        ConexionPedisol.Open();
                    }
                }
                catch (Exception ex)
                {
                    if (lMuestraMensaje)
                    {
                        MessageBox(0, "Error al intentar acceder a la base de datos común, revise la cadena de conexión.", "Atención", 0);
                    }
                    else
                    {
                        cFicLog.WriteLine("---Error al intentar acceder a la base de datos común, revise la cadena de conexión.");
                        cFicLog.Close();
                    }
                    Environment.Exit(0);
                }

                // VERSION is expected to hold one row. The result of Read is not checked, so both
                // column reads below rely on that row being there.
                FbCommand cmdVersion = new FbCommand("SELECT MODULO_TIENDAONLINE, NumMantenimiento FROM VERSION", ConexionPedisol);
                FbDataReader oSetVersion = cmdVersion.ExecuteReader();
                oSetVersion.Read();

                //Si no tiene suscripción para el software no se podrá enviar el artículo
                if (oSetVersion["NumMantenimiento"].ToString().Equals(""))
                {
                    // An empty maintenance number stops the run. This check and the module check
                    // below show a dialog whatever lMuestraMensaje says, so an ini-driven run
                    // waits on the dialog here.
                    MessageBox(0, "La sincronización con tienda online requiere suscripción. Puede consultar precios en www.tienda-gestion.example/Precios.", "Atención", 0);
                    cFicLog.WriteLine("---No tiene contratado el módulo de tienda online.");
                    cFicLog.Close();
                    ConexionPedisol.Close();
                    Conexion.Close();
                    Environment.Exit(0);
                }

                //Si no tiene contratado el módulo para enviar a la tienda online no se podrá enviar el artículo
                if (oSetVersion["MODULO_TIENDAONLINE"].ToString() != "a")
                {
                    // The module column must equal the one-letter flag "a". This database uses "a"
                    // as its yes value for flags, as in the VISIBLEWEB='a' filters elsewhere, and
                    // writes a single space to clear one.
                    MessageBox(0, "La sincronización con tienda online se ofrece como un módulo adicional en la versión profesional. Puede consultar precios del módulo y de la versión profesional en www.tienda-gestion.example/Precios.", "Atención", 0);
                    cFicLog.WriteLine("---No tiene contratado el módulo de tienda online.");
                    cFicLog.Close();
                    ConexionPedisol.Close();
                    Conexion.Close();
                    Environment.Exit(0);
                }
                // The common connection serves only these two checks and is closed before the
                // company database is opened.
                ConexionPedisol.Close();
            }

            // Each run's log section starts with the local date and time in the current culture's
            // default format.
            cFicLog.WriteLine("---" + DateTime.Now.ToString() + "---");

            //Revisar la cadena de conexión que se recibe para acceder a la base de datos ya que si no hay puerto no reconoce la base de datos
            if (cFbConn == "")
            {
                // Muestra el mensaje de que no se ha indicado el puerto y no te deja hacer la conexión con la base de datos 
                if (lMuestraMensaje)
                {
                    // On the ini route cFbConn always contains at least the ":" separator, so this
                    // branch is reached only when the first argument is an empty string. The
                    // message speaks of the port either way.
                    MessageBox(0, "No se ha indicado el puerto de conexión con la base de datos, no se puede " + cMensaje + ".", "Atención", 0);
                }
                else
                {
                    cFicLog.WriteLine("---No se ha indicado el puerto de conexión con la base de datos, no se puede " + cMensaje + ".");
                    cFicLog.Close();
                }
                Environment.Exit(0);
            }
            else
            {
                // The ini route builds its own connection string from server, database and port,
                // and refuses to go on without a port. The argument route takes args[0] as a
                // complete connection string.
                if (args.Length == 0)
                {
                    // Revisar la cadena de conexión que se recibe para acceder a la base de datos ya que si no hay puerto no reconoce la base de datos
                    if (cPuerto == "")
                    {
                        //Muestra el mensaje de que no se ha indicado el puerto y no te deja hacer la conexión con la base de datos 
                        if (lMuestraMensaje)
                        {
                            MessageBox(0, "No se ha indicado el puerto de conexión con la base de datos, no se puede " + cMensaje + ".", "Atención", 0);
                        }
                        else
                        {
                            cFicLog.WriteLine("---No se ha indicado el puerto de conexión con la base de datos, no se puede " + cMensaje + ".");
                            cFicLog.Close();
                        }
                        Environment.Exit(0);
                    }
                    // cFbConn supplies the Database value, for example srv:emp.fdb. DataSource
                    // stays localhost and Port carries the ini value.
                    cConStr = "User=SYSDBA;Password=<SYSDBA_PASSWORD>;Database=" + cFbConn + ";DataSource=localhost;Port=" + cPuerto + ";Dialect=3;Charset=NONE;Role=;Connection lifetime=15;Pooling=true;MinPoolSize=0;MaxPoolSize=50;Packet Size=8192;ServerType=0";
                }
                else
                {
                    cConStr = cFbConn;
                }
               
                try
                {
                    // From here on Conexion is the single connection that every helper receives.
                    // All readers and commands below run on it, and several readers stay open at
                    // the same time while further commands execute.
                    Conexion.ConnectionString = cConStr;
                    if (Conexion.State == ConnectionState.Closed)
                    {
                        Conexion.Open();
                    }
                }
                catch (Exception ex)
                {
                    if (lMuestraMensaje)
                    {
                        MessageBox(0, "Error al intentar acceder a la base de datos, ,revise la cadena de conexión.", "Atención", 0);
                    }
                    else
                    {
                        cFicLog.WriteLine("---Error al intentar acceder a la base de datos, ,revise la cadena de conexión.");
                        cFicLog.Close();
                    }
                    Environment.Exit(0);
                }

                //Se recuperan los datos para acceder a la tienda online: dirección, clave del web service y código de empleado.
                string BaseUrl="";
                string Account="";
                string Password="";
                int nIDDepartamento=0;
                int nIDDelegacion =0;
                int nIDSerie=0;
                long nIdTienda = 0;
                long nIdIdioma = 0;
                long nIDCategoriaHome = 0;
                // CONFIGURACION is read as a single settings row. The reader oSetContadores is
                // left open for the whole run and passed to Datos_Generales, ActualizarArticulos,
                // ActualizarStock and AltaPedidos. Those methods read columns such as
                // TO_PRECIO_VENTA, ID_ALMACENES_SUB1 or TIPOPORTESVEN from its current row, so
                // closing it early would break them.
                FbCommand cmd = new FbCommand("SELECT * FROM CONFIGURACION", Conexion);
                FbDataReader oSetContadores = cmd.ExecuteReader();
                oSetContadores.Read();
                // Datos_Generales fills, through ref, the employee, shop URL, web-service key,
                // department, branch, series, shop, language and home category values. With an ini
                // employee code it also replaces nIDEmpleado; otherwise it keeps the id from
                // args[2].
                Datos_Generales(Conexion, ref nIDEmpleado, ref BaseUrl, ref Account, ref nIDDepartamento, ref nIDDelegacion, ref nIDSerie, ref nIdTienda, 
                    ref nIdIdioma, ref nIDCategoriaHome, cCodigoEmpleado, oSetContadores);

                String cErrorMensaje = "";
                //Si no indica los datos para acceder a la tienda online se indica al usuario que revise la configuración.ini para acceder a la tienda online
                // Datos_Generales appends "/api" to the address, so an empty address reads "/api".
                if (BaseUrl.Trim()=="/api")
                {
                    if (lMuestraMensaje)
                    {
                        MessageBox(0, "No ha indicado la dirección de la tienda online.", "Atención", 0);
                    }
                    else
                    {
                        cFicLog.WriteLine("---No ha indicado la dirección de la tienda online.");
                        cFicLog.Close();
                    }
                    Conexion.Close();
                    Environment.Exit(0);
                }
                //Si no indica los datos para acceder a la tienda online se indica al usuario que revise la configuración.ini para acceder a la tienda online
                if (Account.Trim()=="")
                {
                    // Account holds the web-service key from CONFIGURACION.TO_CUENTA. A blank or
                    // whitespace-only value stops the run before any call to the shop.
                    if (lMuestraMensaje)
                    {
                        MessageBox(0, "No ha indicado una clave de acceso para la tienda online.", "Atención", 0);
                    }
                    else
                    {
                        cFicLog.WriteLine("---No ha indicado una clave de acceso para la tienda online.");
                        cFicLog.Close();
                    }
                    Conexion.Close();
                    Environment.Exit(0);
                }
                // PedidoFactory serves as the connection probe and, later, as the factory that
                // loads each imported order. GetAll fetches the full order list and discards it;
                // only a failure matters here.
                OrderFactory PedidoFactory = new OrderFactory(BaseUrl, Account, Password);
                try
                {
                    PedidoFactory.GetAll();
                }
                catch (Bukimedia.PrestaSharp.PrestaSharpException ex)
                {
                    // ResponseHttpStatusCode is an HttpStatusCode enum, and its ToString gives the
                    // member name, such as "Unauthorized" for 401 or "NotFound" for 404. A status
                    // of 0 has no enum member, so ToString yields the digits "0", which the
                    // message treats as an unreachable shop. Any other status is reported by its
                    // bare name.
                    if (ex.ResponseHttpStatusCode.ToString() == "Unauthorized")
                    {
                        cErrorMensaje = "No se tiene permiso para acceder a la tienda online, revise la clave de acceso.";
                    }
                    else if (ex.ResponseHttpStatusCode.ToString() == "NotFound")
                    {
                        cErrorMensaje = "No se puede acceder a la tienda online, revise la dirección de la tienda.";
                    }
                    else if (ex.ResponseHttpStatusCode.ToString() == "0")
                    {
                        cErrorMensaje = "No se puede acceder a la tienda online, la tienda no está en servicio, no se tiene acceso a internet o los datos de conexión no son correctos.";
                    }
                    else
                    {
                        cErrorMensaje = ex.ResponseHttpStatusCode.ToString();
                    }
                    if (lMuestraMensaje)
                    {
                        MessageBox(0, cErrorMensaje, "Atención", 0);
                    }
                    else
                    {
                        cFicLog.WriteLine("---" + cErrorMensaje);
                        cFicLog.Close();
                    }
                    Conexion.Close();
                    Environment.Exit(0);
                }

                // The catch above always exits, so cErrorMensaje is still empty here. A
                // TestearConexion call therefore ends with the success dialog right after the
                // probe, whatever lMuestraMensaje says.
                if (cErrorMensaje == "" && cFunc == "TestearConexion")
                {
                    MessageBox(0, "Conexión con la tienda online realizada con éxito.", "Atención", 0);
                    Conexion.Close();
                    Environment.Exit(0);
                }

                // BorrarImagen needs a positive shop product id in args[3]. With 0 the branch is
                // skipped and the run reaches the later function checks, none of which match, so
                // it ends at the final log close.
                if (cFunc == "BorrarImagen" && nIDDeTienda>0)
                {
                    ImageFactory ImageFact = new ImageFactory(BaseUrl, Account, Password);
                    try
                    {
                        // The shop call takes the product id from args[3] and the image id from
                        // args[4].
                        ImageFact.DeleteProductImage(nIDDeTienda, nProducto_atributo_Id);
                    }
                    catch (Bukimedia.PrestaSharp.PrestaSharpException ex)
                    {
                        // An image the shop no longer has is cleared locally all the same.
                        if (ex.ResponseHttpStatusCode != System.Net.HttpStatusCode.NotFound)
                        {
                            MessageBox(0, "Ha ocurrido un problema y no se ha podido borrar la imagen en la tienda online.", "Atención", 0);
                            cFicLog.WriteLine("---Ha ocurrido un problema y no se ha podido borrar la imagen en la tienda online, identificador de tienda:" + nIDDeTienda);
                            cFicLog.Close();
                            Conexion.Close();
                            Environment.Exit(0);
                        }
                    }
                    // The local article is matched on TO_ID_ARTICULOS, the shop's product id, and
                    // its TO_ID_IMAGEN is set to 0. This runs after a successful delete and also
                    // after a NotFound.
                    FbCommand cmdActualizar = new FbCommand("UPDATE ARTICULOS SET TO_ID_IMAGEN=0 WHERE TO_ID_ARTICULOS=" + nIDDeTienda, Conexion);
                    cmdActualizar.ExecuteNonQuery();
                    MessageBox(0, "Se ha borrado la imagen para el artículo seleccionado en la tienda online.", "Atención", 0);
                    cFicLog.WriteLine("---Se ha borrado la imagen para el artículo seleccionado en la tienda online.");
                    cFicLog.Close();
                    Conexion.Close();
                    Environment.Exit(0);
                }

                // FamiliaSubFamMostrar deactivates the category whose shop id arrived in args[3]:
                // it loads the category, sets active to 0, stamps date_upd and writes it back.
                // Success and a PrestaSharpException both end the process; other exception types
                // are not caught here.
                if (cFunc == "FamiliaSubFamMostrar" && nIDDeTienda>0)
                {
                    try
                    {
                        CategoryFactory CategoryFact = new CategoryFactory(BaseUrl, Account, Password);
                        Bukimedia.PrestaSharp.Entities.category Categoria = CategoryFact.Get(nIDDeTienda);

                        Categoria.active = 0;
                        // The "PS" form is year-month-day hour:minute:second with zero-padded
                        // parts, the form used for every shop date field in this class.
                        Categoria.date_upd = ConvierteFechaHora(DateTime.Now, "PS", false);
                        CategoryFact.Update(Categoria);

                        MessageBox(0, "Se ha actualizado correctamente la categoría en la tienda online.", "Atención", 0);
                        cFicLog.WriteLine("---Se ha actualizado correctamente la categoría en la tienda online, identificador de tienda:"+nIDDeTienda);
                        cFicLog.Close();
                        Conexion.Close();
                        Environment.Exit(0);
                    }
                    catch (Bukimedia.PrestaSharp.PrestaSharpException ex)
                    {
                        MessageBox(0, "Ha ocurrido un problema y no se ha podido actualizar la categoría en la tienda online.", "Atención", 0);
                        cFicLog.WriteLine("---Ha ocurrido un problema y no se ha podido actualizar la categoría en la tienda online, identificador de tienda:" + nIDDeTienda);
                        cFicLog.Close();
                        Conexion.Close();
                        Environment.Exit(0);
                    }
                }

                // ArticulosMostrar deactivates the product in the shop and stamps the local
                // article's last-update date and time. Unlike the other single-item functions it
                // does not exit, so the run falls through the remaining checks and ends at the
                // final log close. A PrestaSharpException is shown and logged, also without
                // exiting.
                if (cFunc == "ArticulosMostrar" && nIDDeTienda>0)
                {
                    try
                    {
                        ProductFactory ProductoFactory = new ProductFactory(BaseUrl, Account, Password);
                        Bukimedia.PrestaSharp.Entities.product ArtTienda = ProductoFactory.Get(nIDDeTienda);

                        ArtTienda.active = 0;
                        ArtTienda.date_upd = ConvierteFechaHora(DateTime.Now, "PS", false);
                        ProductoFactory.Update(ArtTienda);

                        // FB dates are month/day/year and FB times hour:minute, so 9 h 5 min
                        // becomes "09:05"; both are quoted inside the SQL literal. The row is
                        // matched by shop id, as in BorrarImagen.
                        FbCommand cmdArt = new FbCommand("UPDATE ARTICULOS SET TO_F_ULTACTUALIZACION='" + ConvierteFechaHora(DateTime.Now, "FB", false) + "',TO_H_ULTACTUALIZACION='" + ConvierteFechaHora(DateTime.Now, "FB", true) +  "' WHERE TO_ID_ARTICULOS=" + nIDDeTienda, Conexion);
                        cmdArt.ExecuteNonQuery();
                    }
                    catch (Bukimedia.PrestaSharp.PrestaSharpException ex)
                    {
                        MessageBox(0, "Ha ocurrido un problema y no se ha podido actualizar el artículo en la tienda online.", "Atención", 0);
                        cFicLog.WriteLine("---Ha ocurrido un problema y no se ha podido actualizar el artículo en la tienda online, identificador de tienda:" + nIDDeTienda);
                    }
                }

                // Order import. SubirImportar runs this block and then the article upload below;
                // ImportarPedidos stops after it.
                if (cFunc == "ImportarPedidos" || cFunc=="SubirImportar")
                {
                    String cUltPedidoWF="";
                    // The highest shop order id already stored locally marks where the import
                    // resumes. Rows without a positive shop id are left out of the search.
                    FbCommand cmdID = new FbCommand("SELECT FIRST(1) TO_ID_PEDIDOS FROM PEDIDOS WHERE TO_ID_PEDIDOS>0 ORDER BY TO_ID_PEDIDOS DESC", Conexion);
                    FbDataReader oSetID = cmdID.ExecuteReader();

                    OrderFactory OrderFact = new OrderFactory(BaseUrl, Account, Password);
                    List<long> PedidosID = new List<long>();
                    // The provider's HasRows is true for any select, so the read itself tells.
                    if (oSetID.Read())
                    {
                        // The filter asks the web service for ids greater than the last stored
                        // one: a last id of 120 gives ">[120]" and returns 121, 122 and so on,
                        // sorted by id. With no imported order yet, every shop order id is
                        // fetched.
                        cUltPedidoWF = ">[" + oSetID["TO_ID_PEDIDOS"].ToString() + "]";
                        Dictionary<string, string> filter = new Dictionary<string, string>();
                        filter.Add("id",cUltPedidoWF);
                        PedidosID = OrderFact.GetIdsByFilter(filter, "id_ASC");
                    }
                    else
                    {
                        PedidosID = OrderFact.GetIds();
                    }

                    if (PedidosID.Count() > 0)
                    {
                        // Orders are handled one at a time, in the order the id list returns them.
                        // AltaClientes finds, updates or creates the local customer and returns
                        // its id; an order whose customer id comes back as 0 is skipped. A failing
                        // insert in either helper ends the whole process, so the orders already
                        // handled stay imported and the next run resumes after the highest stored
                        // order id.
                        PedidosID.ForEach(id =>
                        {
                            long ClienteId= 0;
                            Bukimedia.PrestaSharp.Entities.order Pedido = PedidoFactory.Get(id);

                            CustomerFactory ClienteFactory = new CustomerFactory(BaseUrl, Account, Password);

                            ClienteId = AltaClientes(Conexion, Pedido.id_customer, ClienteFactory, nIDDelegacion, BaseUrl, Account, Password, lMuestraMensaje);

                            if (ClienteId>0)
                            {
                                AltaPedidos(Conexion, Pedido, ClienteId, nIDDepartamento, nIDSerie, nIDDelegacion, BaseUrl, Account, Password, oSetContadores, nIDEmpleado, lMuestraMensaje);
                            }
                        });
                        // With arguments, the end message appears once, after every order.
                        cFicLog.WriteLine("---Fin proceso importación de pedidos de la tienda online.");
                        if (args.Length>0)
                        {
                            MessageBox(0, "Fin proceso actualización datos tienda online, revise las indicendias para más información.", "Atención", 0);
                        }
                    }
                    else
                    {
                        // No new orders: the message follows lMuestraMensaje. ImportarPedidos ends
                        // here, while SubirImportar keeps the log open and goes on to the upload.
                        if (lMuestraMensaje)
                        {
                            MessageBox(0, "No se han encontrado pedidos nuevos para importar.", "Atención", 0);
                        }
                        else
                        {
                            cFicLog.WriteLine("---No se han encontrado pedidos nuevos para importar.");
                        }
                        if (cFunc == "ImportarPedidos")
                        {
                            cFicLog.Close();
                            Conexion.Close();
                            Environment.Exit(0);
                        }
                    }
                }

                // Families and subfamilies go first because ActualizarArticulos reads
                // FAM.TO_ID_FAMILIAS and SUBFAM.TO_ID_SUBFAMILIA to set a product's categories. A
                // category created in this run therefore has its shop id stored before the article
                // query runs.
                if (cFunc == "SubirArticulos" || cFunc == "SubirImportar")
                {
                    AltaFamiliasySubfamilias(Conexion, nIdTienda, nIdIdioma, BaseUrl, Account, Password, nIDCategoriaHome);
                    ActualizarArticulos(Conexion, nIdTienda, nIdIdioma, BaseUrl, Account, Password, oSetContadores, nIDCategoriaHome);
                    cFicLog.WriteLine("---Fin proceso actualización datos tienda online.");
                    // With arguments the end is confirmed in a dialog; an ini run only logs it.
                    if (args.Length > 0)
                    {
                        MessageBox(0, "Fin proceso actualización datos tienda online, revise las indicendias para más información.", "Atención", 0);
                    }
                }
            }
            // Normal end of Main. Every path that did not exit earlier closes the log here, which
            // also flushes it to disk.
            cFicLog.Close();
        }

        /// <summary>
        /// Sends local stock quantities to the shop's stock_available records. With
        /// nIDArticuloNuevo 0 it sends every visible, linked article whose stock row in the
        /// ID_ALMACENES_SUB1 warehouse is flagged TO_ENVIARSTOCKWEB. With an article id it sends
        /// that one article whatever its flag. Each row's shop stock record is looked up by
        /// product, its quantity and out_of_stock are set, and on success the local flag is
        /// cleared. Articles with no shop stock record stay flagged.
        /// </summary>
        public static void ActualizarStock(FbConnection Conexion, string BaseUrl, string Account, string Password, FbDataReader oSetContadores, long nIDArticuloNuevo)
        {
            String cIdArtTienda = "";
            long nIDStockFB = 0;
            FbCommand cmdArt;
            if (nIDArticuloNuevo==0)
            {
                // The warehouse comes from the open CONFIGURACION row. Because of the INNER JOIN,
                // an article without a stock row in that warehouse is not sent at all.
                cmdArt = new FbCommand("SELECT ART.TO_ID_ARTICULOS, ART.NOMBRE_ART, ART.PRODUCTO_SERVICIO,  COALESCE(STO.CANTIDAD,0) AS CANTIDAD, STO.ID_STOCK FROM ARTICULOS ART INNER JOIN STOCK STO ON (ART.ID_ARTICULOS=STO.ID_ARTICULOS) WHERE ART.VISIBLEWEB='a' AND STO.TO_ENVIARSTOCKWEB='a' AND ART.TO_ID_ARTICULOS>0 AND STO.ID_ALMACENES=" + oSetContadores["ID_ALMACENES_SUB1"], Conexion);
            }
            else
            {
                cmdArt = new FbCommand("SELECT ART.TO_ID_ARTICULOS, ART.NOMBRE_ART, ART.PRODUCTO_SERVICIO, COALESCE(STO.CANTIDAD,0) AS CANTIDAD, STO.ID_STOCK FROM ARTICULOS ART INNER JOIN STOCK STO ON (ART.ID_ARTICULOS=STO.ID_ARTICULOS) WHERE ART.VISIBLEWEB='a' AND ART.ID_ARTICULOS="+nIDArticuloNuevo+" AND ART.TO_ID_ARTICULOS>0 AND STO.ID_ALMACENES=" + oSetContadores["ID_ALMACENES_SUB1"], Conexion);
            }
            FbDataReader oSetArticulos = cmdArt.ExecuteReader();

            while (oSetArticulos.Read())
            {
                StockAvailableFactory StockFact = new StockAvailableFactory(BaseUrl, Account, Password);
                Dictionary<string, string> filterImg = new Dictionary<string, string>();
                long nIDStockTO = 0;
                // ID_STOCK identifies the local stock row whose send flag is cleared after the
                // shop update.
                nIDStockFB = Convert.ToInt64(oSetArticulos["ID_STOCK"]);
                // A value in brackets is an exact-match filter in the shop's web service, so
                // product 57 gives "[57]". TrimEnd removes trailing blanks from the column text
                // first.
                cIdArtTienda = "[" + oSetArticulos["TO_ID_ARTICULOS"].ToString().TrimEnd() + "]";

                filterImg.Add("id_product", cIdArtTienda);
                List<long> StockIDWF = StockFact.GetIdsByFilter(filterImg, "id_product_ASC");

                if (StockIDWF.Count() > 0)
                {
                    // ForEach visits every id, and the lambda's return ends only that one call.
                    // nIDStockTO therefore ends up holding the last id of the sorted list: ids 8
                    // and 9 leave 9.
                    StockIDWF.ForEach(id =>
                        {
                            nIDStockTO = id;
                            return;
                        });
                    if (nIDStockTO > 0)
                    {
                        var StockArticulo = StockFact.Get(nIDStockTO);
                        // If CANTIDAD holds a fraction, Convert.ToInt32 rounds it to the nearest
                        // whole number with ties to even, so 2.5 becomes 2 and 3.5 becomes 4.
                        StockArticulo.quantity = Convert.ToInt32(oSetArticulos["CANTIDAD"]);
                        // Service and composite articles get one out_of_stock value and every
                        // other kind gets the other. The text is trimmed before the comparison,
                        // and the values are written as they stand.
                        if (oSetArticulos["PRODUCTO_SERVICIO"].ToString().Trim() == "Servicio" || oSetArticulos["PRODUCTO_SERVICIO"].ToString().Trim() == "Compuesto")
                        {
                            StockArticulo.out_of_stock = 1;
                        }
                        else
                        {
                            StockArticulo.out_of_stock = 2;
                        }

                        // The local flag is cleared only after Update returns. If Update throws,
                        // the exception leaves this method and the flag stays set.
                        StockFact.Update(StockArticulo);
                        cFicLog.WriteLine("---Stock actualizado para el artículo: " + oSetArticulos["NOMBRE_ART"].ToString());
                        FbCommand cmdArtStock = new FbCommand("UPDATE STOCK SET TO_ENVIARSTOCKWEB=' ' WHERE ID_STOCK=" + nIDStockFB, Conexion);
                        cmdArtStock.ExecuteNonQuery();
                    }
                }
            }
            oSetArticulos.Close();
        }

        /// <summary>
        /// Uploads one article's image from the current row of the caller's reader, which must hold
        /// ID_ARTICULOS, TO_ID_ARTICULOS, IMAGEN, NOMBRE_IMAGEN and NOMBRE_ART. The blob is written
        /// to a file in the user's temp folder and sent with AddProductImage. The shop product's
        /// default image is then set to the last image the shop lists for it, and the local row
        /// records that image id and clears its send flag. A row with a null IMAGEN does nothing
        /// here.
        /// </summary>
        public static void SubirImagen(FbConnection Conexion, string BaseUrl, string Account, string Password, FbDataReader oSetArticulo)
        {
            String cArchivo="";
            bool lImgTiendaOnline = true;
            long nIDDefaultImage = 0;
            if (oSetArticulo["NOMBRE_IMAGEN"].ToString().Equals(""))
            {
                // Without a stored file name, the temp file is named after the shop product id, so
                // product 57 gives Img_01_art_57.jpg. Otherwise the stored name is used as given.
                cArchivo = Path.GetTempPath()+"Img_01_art_" + oSetArticulo["TO_ID_ARTICULOS"].ToString().TrimEnd()+ ".jpg";
            }
            else
            {
                cArchivo = Path.GetTempPath() + oSetArticulo["NOMBRE_IMAGEN"].ToString().TrimEnd();
            }

            //Se graba la imagen
            if (oSetArticulo["IMAGEN"] != DBNull.Value)
            {
                byte[] MyData = (byte[])oSetArticulo["IMAGEN"];
                // Create truncates a file left there, so no old trailing bytes stay after a shorter image.
                FileStream fs = new FileStream(cArchivo, FileMode.Create, FileAccess.Write);
                fs.Write(MyData, 0, MyData.Length);
                fs.Close();

                ImageFactory ImageFact = new ImageFactory(BaseUrl, Account, Password);
                try
                {
                    // A failed upload only clears lImgTiendaOnline. The image list is still
                    // fetched, but the product, the local row and the temp file are then left
                    // untouched.
                    ImageFact.AddProductImage(Convert.ToInt64(oSetArticulo["TO_ID_ARTICULOS"]), cArchivo);
                }
                catch (Bukimedia.PrestaSharp.PrestaSharpException ex)
                {
                    lImgTiendaOnline = false;
                }

                List<Bukimedia.PrestaSharp.Entities.FilterEntities.declination> MyImg = ImageFact.GetProductImages(Convert.ToInt64(oSetArticulo["TO_ID_ARTICULOS"]));
                if (lImgTiendaOnline)
                {
                    if (MyImg.Count() > 0)
                    {
                        // The loop keeps the last image returned, which becomes the product's
                        // default. With an empty list nIDDefaultImage stays 0, and 0 is what gets
                        // written locally.
                        foreach (var img in MyImg)
                        {
                            nIDDefaultImage = img.id;
                        }
                    }

                    try
                    {
                        // A PrestaSharpException while setting the default image is swallowed, so
                        // the local row below is updated even when the shop product was not.
                        ProductFactory ArticuloFactory = new ProductFactory(BaseUrl, Account, Password);
                        Bukimedia.PrestaSharp.Entities.product Articulo = ArticuloFactory.Get(Convert.ToInt64(oSetArticulo["TO_ID_ARTICULOS"]));
                        Articulo.date_upd = ConvierteFechaHora(DateTime.Now, "PS", false);
                        Articulo.id_default_image = nIDDefaultImage;
                        ArticuloFactory.Update(Articulo);
                    }
                    catch (Bukimedia.PrestaSharp.PrestaSharpException ex)
                    {
                    }

                    //Se actualiza el artículo con la referencia de la imagen
                    FbCommand cmdArtImgCargada = new FbCommand("UPDATE ARTICULOS SET ENVIMAGENWEB=' ', TO_ID_IMAGEN=" + nIDDefaultImage + " WHERE ID_ARTICULOS=" + oSetArticulo["ID_ARTICULOS"], Conexion);
                    cmdArtImgCargada.ExecuteNonQuery();

                    // The temp file is deleted only on this success path.
                    File.Delete(cArchivo);

                    cFicLog.WriteLine("---Imagen actualizada para el artículo: " + oSetArticulo["NOMBRE_ART"].ToString());

                }
            }
        }

        /// <summary>
        /// Sends every article flagged TO_ENVIARARTWEB to the shop, then uploads flagged images,
        /// then sends flagged stock. An article without a shop id is first looked up by reference:
        /// a match is linked and then updated like a known article, and no match leads to a new
        /// product. A known article is refreshed from the local row, or only deactivated when it is
        /// no longer visible. Created and updated articles also have their discount replaced, their
        /// stock sent and their send flag cleared.
        /// </summary>
        public static void ActualizarArticulos(FbConnection Conexion, long nIdTienda, long nIdIdioma, string BaseUrl, string Account, string Password, FbDataReader oSetContadores, long nIDCategoriaHome)
        {
            String cReferencia="", cIdArticulo = "", cValorPVP = "", cDTO = "";
            bool lExisteArticulo = false;
            long nIDArticuloTO = 0;
            List<Bukimedia.PrestaSharp.Entities.AuxEntities.category> Categorias = new List<Bukimedia.PrestaSharp.Entities.AuxEntities.category>();
            long nIDArticuloFB = 0;

            // TO_PRECIO_VENTA selects which of the five price and discount columns are sent, so a
            // setting of "3" selects PVP3 and DTO3. A value outside 1 to 5 names a column the
            // query does not return.
            cValorPVP = "PVP" + oSetContadores["TO_PRECIO_VENTA"].ToString().TrimEnd();
            cDTO = "DTO" + oSetContadores["TO_PRECIO_VENTA"].ToString().TrimEnd();

            // All flagged articles are read, visible or not, so that hidden ones reach the
            // deactivation branch. Families, subfamilies, brands, taxes and models come through
            // outer joins and may be null.
            FbCommand cmdArt = new FbCommand("SELECT ART.ID_ARTICULOS, ART.TO_ID_ARTICULOS, ART.REFERENCIA, ART.CODIGO_BARRAS, ART.ALTO, ART.ANCHO, ART.LARGO, ART.PESO, " +
                "ART.PVP1, ART.PVP2, ART.PVP3, ART.PVP4, ART.PVP5, ART.NOMBRE_ART, ART.DESCRIPCION_ART, ART.IMAGEN, ART.EMPLE_MODI_H, ART.ID_MARCAS," +
                "ART.DTO1, ART.DTO2, ART.DTO3, ART.DTO4, ART.DTO5, ART.VISIBLEWEB, ART.PRODUCTO_SERVICIO, ART.DESTACADOWEB, FAM.TO_ID_FAMILIAS, SUBFAM.TO_ID_SUBFAMILIA, " +
                "MAR.TO_ID_MARCAS, IMP.TO_ID_IMPUESTOS, MODE.ID_MODELOS, MODE.MODELO " +
                "FROM ARTICULOS ART LEFT JOIN FAMILIAS FAM ON  (ART.ID_FAMILIAS = FAM.ID_FAMILIAS) " +
                "LEFT OUTER JOIN IMPUESTOS IMP ON  (ART.ID_IMPUESTOS = IMP.ID_IMPUESTOS) " +
                "LEFT OUTER JOIN SUBFAMILIA SUBFAM ON  (ART.ID_SUBFAMILIA = SUBFAM.ID_SUBFAMILIA) " +
                "LEFT OUTER JOIN MARCAS MAR ON  (ART.ID_MARCAS = MAR.ID_MARCAS) " +
                "LEFT OUTER JOIN MODELOS MODE ON  (ART.ID_MODELOS=MODE.ID_MODELOS) " +
                "WHERE ART.TO_ENVIARARTWEB='a'", Conexion);
            FbDataReader oSetArticulos = cmdArt.ExecuteReader();

            ProductFactory ArticuloFactory = new ProductFactory(BaseUrl, Account, Password);
            // One language object is reused for every link_rewrite, with its Value overwritten per
            // article. The name and description entries get new language objects each time.
            Bukimedia.PrestaSharp.Entities.AuxEntities.language Idioma = new Bukimedia.PrestaSharp.Entities.AuxEntities.language();

            //Se carga el idioma que está utilizando la tienda online
            Idioma.id = nIdIdioma;

            FbCommand cmdArt1 = null;

            // VENDER_POR decides which local column serves as the shop reference: "Código" uses
            // the barcode, and anything else uses REFERENCIA. The same column is used both for the
            // lookup and for the value written to the shop.
            if (oSetContadores["VENDER_POR"].ToString().TrimEnd() == "Código")
            {
                cReferencia = "CODIGO_BARRAS";
            }
            else
            {
                cReferencia = "REFERENCIA";
            }
            while (oSetArticulos.Read())
            {
                lExisteArticulo = false;
                nIDArticuloFB = Convert.ToInt64(oSetArticulos["ID_ARTICULOS"]);
                // Bracketed reference for an exact-match filter, so REFERENCIA "A-100  " becomes
                // "[A-100]".
                cIdArticulo = "[" + oSetArticulos[cReferencia].ToString().TrimEnd() + "]";

                // A TO_ID_ARTICULOS of 0 or less means the article is not linked yet. The column
                // is converted without a null check, so it must hold a number.
                if(Convert.ToInt64(oSetArticulos["TO_ID_ARTICULOS"]) <= 0)
                { 
                    Dictionary<string, string> filterArt = new Dictionary<string, string>();
                    filterArt.Add("reference", cIdArticulo);
                    List<long> ArtTO = ArticuloFactory.GetIdsByFilter(filterArt, "reference_ASC");
                    nIDArticuloTO = 0;

                    //Si está dado de alta el artículo se comprueba que tenga el número de referencia del mismo en la tabla de articulos.
                    if(ArtTO.Count()>0)
                    {
                        // As elsewhere, ForEach runs to the end and leaves the last matching id.
                        ArtTO.ForEach(id =>
                        {
                            nIDArticuloTO = id;
                            return;
                        });

                        // A match is linked by storing its shop id. lExisteArticulo then sends the
                        // article through the update block below, so no second product with the
                        // same reference is created.
                        if (nIDArticuloTO>0)
                        {
                            lExisteArticulo = true;
                            cmdArt1 = new FbCommand("UPDATE ARTICULOS SET TO_ID_ARTICULOS="+nIDArticuloTO+" WHERE ID_ARTICULOS="+ nIDArticuloFB, Conexion);
                            cmdArt1.ExecuteNonQuery();
                        }
                    }
                    else
                    {
                        //Si no está dado de alta se procede a realizar la inserción y se guarda el id de la tienda online en el artículo.
                        Bukimedia.PrestaSharp.Entities.product NuevoProducto = new Bukimedia.PrestaSharp.Entities.product();

                        // New product: the reference comes from the chosen column, the flags and
                        // visibility are fixed values, and date_add is the current local time in
                        // the PS form.
                        NuevoProducto.reference = oSetArticulos[cReferencia].ToString().TrimEnd();
                        NuevoProducto.active = 1;

                        NuevoProducto.minimal_quantity = 1;
                        NuevoProducto.show_price = 1;
                        NuevoProducto.available_for_order = 1;
                        NuevoProducto.visibility = "both";
                        NuevoProducto.advanced_stock_management = 0;
                        NuevoProducto.date_add = ConvierteFechaHora(DateTime.Now, "PS", false);
                        NuevoProducto.is_virtual = 0;
                        // DESTACADOWEB 'a' maps to the shop's on_sale flag; any other value clears
                        // it.
                        if(oSetArticulos["DESTACADOWEB"].ToString().Trim()=="a")
                        {
                            NuevoProducto.on_sale = 1;
                        }
                        else
                        {
                            NuevoProducto.on_sale = 0;
                        }

                        //Se da de alta o se actualiza la marca del artículo en la tienda online
                        AltaMarcas(Conexion, nIdTienda, nIdIdioma, BaseUrl, Account, Password, Convert.ToInt64(oSetArticulos["ID_MARCAS"]));

                        //Si tiene establecido se cargará el id de la marca.
                        if (oSetArticulos["TO_ID_MARCAS"] != DBNull.Value && Convert.ToInt64(oSetArticulos["TO_ID_MARCAS"])>0)
                        {
                            // Brand and tax group are set only when the joined shop id is
                            // positive. A null or 0 leaves the field as the new product entity has
                            // it.
                            NuevoProducto.id_manufacturer = Convert.ToInt64(oSetArticulos["TO_ID_MARCAS"]);
                        }

                        //Si tiene establecido se cargará el id de la agrupación de impuestos
                        if (oSetArticulos["TO_ID_IMPUESTOS"] != DBNull.Value && Convert.ToInt64(oSetArticulos["TO_ID_IMPUESTOS"])>0)
                        {
                            NuevoProducto.id_tax_rules_group = Convert.ToInt64(oSetArticulos["TO_ID_IMPUESTOS"]);
                        }

                        // Unlike the brand and tax ids, the family's shop id is converted without
                        // a DBNull test. Each sent article must therefore belong to a family that
                        // is already linked.
                        NuevoProducto.id_category_default = Convert.ToInt64(oSetArticulos["TO_ID_FAMILIAS"]);
                        NuevoProducto.id_shop_default = nIdTienda;
                        NuevoProducto.width = Convert.ToDecimal(oSetArticulos["ANCHO"]);
                        NuevoProducto.height = Convert.ToDecimal(oSetArticulos["ALTO"]);
                        NuevoProducto.weight = Convert.ToDecimal(oSetArticulos["PESO"]);

                        //Se envía el PVP que haya configurado el usuario en el programa
                        NuevoProducto.price = Convert.ToDecimal(oSetArticulos[cValorPVP]);

                        // The shop name is the article name with the model appended and no
                        // separator, so "Silla" and "Pro" give "SillaPro". Trailing blanks are
                        // trimmed from both parts.
                        if (oSetArticulos["MODELO"].ToString().Equals(""))
                        {
                            NuevoProducto.name.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetArticulos["NOMBRE_ART"].ToString().TrimEnd()));
                        }
                        else
                        {
                            NuevoProducto.name.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetArticulos["NOMBRE_ART"].ToString().TrimEnd() + oSetArticulos["MODELO"].ToString().TrimEnd()));
                        }

                        // The link_rewrite value is built from the article name alone, without the
                        // model.
                        Idioma.Value = oSetArticulos["NOMBRE_ART"].ToString().TrimEnd();
                        NuevoProducto.AddLinkRewrite(Idioma);                        

                        if (!oSetArticulos["DESCRIPCION_ART"].ToString().Equals(""))
                        {
                            NuevoProducto.description.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetArticulos["DESCRIPCION_ART"].ToString().TrimEnd()));
                        }

                        //Se carga la categoría por defecto en prestashop
                        NuevoProducto.associations.categories.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.category(nIDCategoriaHome));

                        //Se carga el id de la familia y, si está seleccionado, también el de subfamilia
                        NuevoProducto.associations.categories.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.category(Convert.ToInt64(oSetArticulos["TO_ID_FAMILIAS"])));

                        // A product is thus placed in up to three categories: home, family and,
                        // when it is linked, subfamily.
                        if (oSetArticulos["TO_ID_SUBFAMILIA"] != DBNull.Value && Convert.ToInt64(oSetArticulos["TO_ID_SUBFAMILIA"]) > 0)
                        {
                            NuevoProducto.associations.categories.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.category(Convert.ToInt64(oSetArticulos["TO_ID_SUBFAMILIA"])));
                        }
                        try
                        {
                            // A NullReferenceException from Add is ignored. Whether the product
                            // now exists is decided by the second reference query below, not by
                            // anything Add returns.
                            ArticuloFactory.Add(NuevoProducto);
                        }
                        catch (System.NullReferenceException NE)
                        {
                        }
                        ArtTO = ArticuloFactory.GetIdsByFilter(filterArt, "reference_ASC");
                        nIDArticuloTO = 0;

                        if (ArtTO.Count() > 0)
                        {
                            // Here too the last listed id wins when several products share the
                            // reference.
                            ArtTO.ForEach(id =>
                            {
                                nIDArticuloTO = id;
                            });
                        }
                        // Only a product found in the shop gets its discount, is linked and loses
                        // its send flag. Otherwise it is tried again on the next run.
                        if (nIDArticuloTO > 0)
                        {
                            // The discount comes from the DTO column that matches the price level,
                            // and its text goes through Convert.ToDecimal with the current
                            // culture.
                            AltaDescuentos(Conexion, BaseUrl, Account, Password, nIDArticuloTO, Convert.ToDecimal(oSetArticulos[cDTO].ToString()));
                            // TO_H_ULTACTUALIZACION takes the article's EMPLE_MODI_H value rather
                            // than the current time, while the date written is today's.
                            cmdArt1 = new FbCommand("UPDATE ARTICULOS SET TO_ID_ARTICULOS=" + nIDArticuloTO + ", TO_ENVIARARTWEB=' ',TO_F_ULTACTUALIZACION='" + ConvierteFechaHora(DateTime.Now, "FB", false) + "',TO_H_ULTACTUALIZACION='" + oSetArticulos["EMPLE_MODI_H"].ToString() + "' WHERE ID_ARTICULOS=" + nIDArticuloFB, Conexion);
                            cmdArt1.ExecuteNonQuery();
                        }
                        // The log line shows the discount both as converted and as raw text.
                        cFicLog.WriteLine("---Alta artículo " + cReferencia + ": " + oSetArticulos[cReferencia].ToString().TrimEnd()+ " nombre: " + oSetArticulos["NOMBRE_ART"].ToString() + "_Descuento decimal_" + Convert.ToDecimal(oSetArticulos[cDTO].ToString()) + "_decimales_" + oSetArticulos[cDTO].ToString());
                        // Stock for this one article is sent straight away, through the
                        // single-article query.
                        ActualizarStock(Conexion, BaseUrl, Account, Password, oSetContadores, nIDArticuloFB);
                    }                    
                }
                else
                {
                    //Si el código no ha cambiado se marca la variable a true para para recuperar el código de articulo que el que está almacenado en la tienda
                    lExisteArticulo = true;
                    // The stored link is used without checking that the shop product still exists;
                    // the Get below fails if it does not.
                    nIDArticuloTO = Convert.ToInt64(oSetArticulos["TO_ID_ARTICULOS"]);
                }

                if (lExisteArticulo && nIDArticuloTO > 0)
                {
                    // The shop product is loaded and changed in place, so any field not set below
                    // keeps its shop value.
                    Bukimedia.PrestaSharp.Entities.product ArtTiendaWF = ArticuloFactory.Get(nIDArticuloTO);
                    if (oSetArticulos["VISIBLEWEB"].ToString()=="a")
                    {
                        // A visible article gets the same set of fields as a new one, including a
                        // fresh date_add.
                        ArtTiendaWF.reference = oSetArticulos[cReferencia].ToString().TrimEnd();
                        ArtTiendaWF.active = 1;

                        ArtTiendaWF.minimal_quantity = 1;
                        ArtTiendaWF.show_price = 1;
                        ArtTiendaWF.available_for_order = 1;
                        ArtTiendaWF.visibility = "both";
                        ArtTiendaWF.advanced_stock_management = 0;
                        ArtTiendaWF.date_add = ConvierteFechaHora(DateTime.Now, "PS", false);
                        ArtTiendaWF.is_virtual = 0;
                        if (oSetArticulos["DESTACADOWEB"].ToString().Trim() == "a")
                        {
                            ArtTiendaWF.on_sale = 1;
                        }
                        else
                        {
                            ArtTiendaWF.on_sale = 0;
                        }

                        //Si tiene establecido se cargará el id de la marca.
                        if (oSetArticulos["TO_ID_MARCAS"] != DBNull.Value && Convert.ToInt64(oSetArticulos["TO_ID_MARCAS"]) > 0)
                        {
                            ArtTiendaWF.id_manufacturer = Convert.ToInt64(oSetArticulos["TO_ID_MARCAS"]);
                        }

                        //Si tiene establecido se cargará el id de la agrupación de impuestos
                        if (oSetArticulos["TO_ID_IMPUESTOS"] != DBNull.Value && Convert.ToInt64(oSetArticulos["TO_ID_IMPUESTOS"]) > 0)
                        {
                            ArtTiendaWF.id_tax_rules_group = Convert.ToInt64(oSetArticulos["TO_ID_IMPUESTOS"]);
                        }

                        ArtTiendaWF.id_category_default = Convert.ToInt64(oSetArticulos["TO_ID_FAMILIAS"]);
                        ArtTiendaWF.id_shop_default = nIdTienda;
                        ArtTiendaWF.width = Convert.ToDecimal(oSetArticulos["ANCHO"]);
                        ArtTiendaWF.height = Convert.ToDecimal(oSetArticulos["ALTO"]);
                        ArtTiendaWF.weight = Convert.ToDecimal(oSetArticulos["PESO"]);

                        //Se envía el PVP que haya configurado el usuario en el programa
                        ArtTiendaWF.price = Convert.ToDecimal(oSetArticulos[cValorPVP]);

                        if (oSetArticulos["MODELO"].ToString().Equals(""))
                        {
                            // name and description are lists of language entries. Add appends a
                            // new entry to the list the shop returned; it does not replace the
                            // existing entry for that language.
                            ArtTiendaWF.name.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetArticulos["NOMBRE_ART"].ToString().TrimEnd()));
                        }
                        else
                        {
                            ArtTiendaWF.name.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetArticulos["NOMBRE_ART"].ToString().TrimEnd() + oSetArticulos["MODELO"].ToString().TrimEnd()));
                        }

                        Idioma.Value = oSetArticulos["NOMBRE_ART"].ToString().TrimEnd();

                        ArtTiendaWF.AddLinkRewrite(Idioma);

                        if (!oSetArticulos["DESCRIPCION_ART"].ToString().Equals(""))
                        {
                            ArtTiendaWF.description.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetArticulos["DESCRIPCION_ART"].ToString().TrimEnd()));
                        }

                        // Categorias refers to the same list as associations.categories, so the
                        // existence test also sees entries added during this update.
                        Categorias = ArtTiendaWF.associations.categories;

                        //Se comprueba que la categoría no se encuentre en el buscard e categoría por defecto y no se haya añadido
                        if (!Categorias.Exists(x => x.id == Convert.ToInt64(oSetArticulos["TO_ID_FAMILIAS"])))
                        {
                            ArtTiendaWF.associations.categories.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.category(Convert.ToInt64(oSetArticulos["TO_ID_FAMILIAS"])));
                        }

                        //Se carga el id de la subfamilia si tiene
                        if (oSetArticulos["TO_ID_SUBFAMILIA"] != DBNull.Value && Convert.ToInt64(oSetArticulos["TO_ID_SUBFAMILIA"]) > 0)
                        {
                            ArtTiendaWF.associations.categories.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.category(Convert.ToInt64(oSetArticulos["TO_ID_SUBFAMILIA"])));
                        }
                    }
                    else
                    {
                        // An article that is no longer visible is only deactivated. It still has
                        // its discount replaced, its flag cleared and its stock sent below.
                        ArtTiendaWF.active = 0;
                    }
                    
                    // A PrestaSharpException from Update is not caught in this method. It
                    // propagates out, and the article's send flag stays set.
                    ArticuloFactory.Update(ArtTiendaWF);
                    AltaDescuentos(Conexion, BaseUrl, Account, Password, nIDArticuloTO, Convert.ToDecimal(oSetArticulos[cDTO].ToString()));
                    // The send flag is cleared last, after the shop update and the discount.
                    cmdArt1 = new FbCommand("UPDATE ARTICULOS SET TO_F_ULTACTUALIZACION='" + ConvierteFechaHora(DateTime.Now, "FB", false) + "', TO_ENVIARARTWEB=' ',TO_H_ULTACTUALIZACION='" + oSetArticulos["EMPLE_MODI_H"].ToString() + "' WHERE ID_ARTICULOS=" + nIDArticuloFB, Conexion);
                    cmdArt1.ExecuteNonQuery();
                    cFicLog.WriteLine("---Actualizado artículo " + cReferencia + ": " + oSetArticulos[cReferencia].ToString().TrimEnd() + " nombre: " + oSetArticulos["NOMBRE_ART"].ToString());
                    ActualizarStock(Conexion, BaseUrl, Account, Password, oSetContadores, nIDArticuloFB);
                }
            }

            //Generamos la consulta para saber qué artículos tenemos que enviar la imagen a la tienda online
            cmdArt = new FbCommand("SELECT ART.ID_ARTICULOS, ART.TO_ID_ARTICULOS, ART.IMAGEN, ART.NOMBRE_IMAGEN, ART.ENVIMAGENWEB, ART.NOMBRE_ART FROM ARTICULOS ART " +
                "WHERE ART.VISIBLEWEB='a' AND ART.ENVIMAGENWEB='a' AND ART.TO_ID_ARTICULOS>0", Conexion);
            // The article reader is closed before the image query runs on the same connection.
            oSetArticulos.Close();
            oSetArticulos = cmdArt.ExecuteReader();

            while (oSetArticulos.Read())
            {
                nIDArticuloFB = Convert.ToInt64(oSetArticulos["ID_ARTICULOS"]);
                SubirImagen(Conexion, BaseUrl, Account, Password, oSetArticulos);
                // ENVIMAGENWEB is cleared whether or not SubirImagen uploaded anything, for
                // example for a row whose IMAGEN is null.
                FbCommand cmdArtImagen = new FbCommand("UPDATE ARTICULOS SET ENVIMAGENWEB=' ' WHERE ID_ARTICULOS=" + nIDArticuloFB, Conexion);
                cmdArtImagen.ExecuteNonQuery();
                cFicLog.WriteLine("---Nueva imagen para el artículo: " + oSetArticulos["NOMBRE_ART"].ToString());
            }
            // A final pass sends every stock row still flagged, whatever the send flag of its
            // article.
            ActualizarStock(Conexion, BaseUrl, Account, Password, oSetContadores, 0);
            oSetArticulos.Close();
        }

        /// <summary>
        /// Mirrors each web-visible local family as a shop category under the home category, and
        /// its visible subfamilies as categories under that family. Unlinked rows are matched by
        /// upper-cased name among all shop categories, created when nothing matches, and linked by
        /// writing the shop id back. Families that were already linked or were found by name are
        /// then refreshed, and linked subfamilies are refreshed when lAltaSubFamilia is set.
        /// PrestaSharp errors during the refreshes are ignored.
        /// </summary>
        public static void AltaFamiliasySubfamilias(FbConnection Conexion, long nIdTienda, long nIdIdioma, string BaseUrl, string Account, string Password, long nIDCategoriaHome)
        {
            String cFamilia="", cSubFamilia="";
            bool lExisteFamilia=false, lAltaSubFamilia=false;
            long nIDFamFB = 0, nIDFamiliaTO = 0, nIDSubFamilia=0, nIDSubFamiliaTO=0;

            FbCommand cmdFam = new FbCommand("SELECT * FROM FAMILIAS WHERE VISIBLEWEB='a'", Conexion);
            FbDataReader oSetFam = cmdFam.ExecuteReader();

            CategoryFactory CategoryFactory = new CategoryFactory(BaseUrl, Account, Password);
            Bukimedia.PrestaSharp.Entities.AuxEntities.language idioma = new Bukimedia.PrestaSharp.Entities.AuxEntities.language();

            //Se carga el idioma que está utilizando la tienda online
            idioma.id = nIdIdioma;
            while (oSetFam.Read())
            {                
                lExisteFamilia = false;
                lAltaSubFamilia = false;
                nIDFamFB = Convert.ToInt64(oSetFam["ID_FAMILIAS"]);

                // A value of 0 or less means the family has no shop category yet.
                if(Convert.ToInt64(oSetFam["TO_ID_FAMILIAS"]) <= 0)
                { 
                    // The name filter is exact but upper-cased, so family "Sillas" is searched as
                    // "[SILLAS]", while a new category is created with the name as stored.
                    cFamilia = "[" + oSetFam["FAMILIA"].ToString().TrimEnd().ToUpperInvariant()+ "]";
                    Dictionary<string, string> FamName = new Dictionary<string, string>();
                    FamName.Add("name",cFamilia);

                    List<long> CategoriaIdTO = CategoryFactory.GetIdsByFilter(FamName, "name_ASC");
                    nIDFamiliaTO = 0;

                    //Si está dado de alta la familia se comprueba el id de la familia para poder modificarla
                    if(CategoriaIdTO.Count()>0)
                    {
                        CategoriaIdTO.ForEach(id =>
                        {
                            nIDFamiliaTO = id;
                            return;
                        });

                        if (nIDFamiliaTO > 0)
                        {
                            // A family found by name is linked here and refreshed in the update
                            // block below. lAltaSubFamilia stays false unless one of its
                            // subfamilies is also found by name.
                            lExisteFamilia = true;
                            FbCommand cmdFamEstTO = new FbCommand("UPDATE FAMILIAS SET TO_ID_FAMILIAS="+nIDFamiliaTO+" WHERE ID_FAMILIAS="+ nIDFamFB, Conexion);
                            cmdFamEstTO.ExecuteNonQuery();
                        }                        
                    }
                    else
                    {
                        //Si la familia no está dada de alta se da de alta una nueva
                        Bukimedia.PrestaSharp.Entities.category categoria = new Bukimedia.PrestaSharp.Entities.category();
                        // A new family becomes a category with name, meta fields and description
                        // in the configured language. An empty DESCRIPCION_FAM falls back to the
                        // family name.
                        categoria.name.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetFam["FAMILIA"].ToString().TrimEnd()));

                        idioma.Value = oSetFam["FAMILIA"].ToString().TrimEnd();
                        categoria.AddLinkRewrite(idioma);

                        categoria.meta_description.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetFam["FAMILIA"].ToString().TrimEnd()));
                        categoria.meta_title.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetFam["FAMILIA"].ToString().TrimEnd()));

                        if (oSetFam["DESCRIPCION_FAM"].ToString().Equals(""))
                        {
                            categoria.description.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetFam["FAMILIA"].ToString().TrimEnd()));
                        }
                        else
                        {
                            categoria.description.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetFam["DESCRIPCION_FAM"].ToString().TrimEnd()));
                        }
                        categoria.id_shop_default = nIdTienda;
                        categoria.active = 1;
                        // New families hang directly under the configured home category.
                        categoria.id_parent = nIDCategoriaHome;
                        categoria.date_add = ConvierteFechaHora(DateTime.Now, "PS", false);
                        categoria.date_upd = ConvierteFechaHora(DateTime.Now, "PS", false);

                        try
                        {
                            // As with products, a NullReferenceException from Add is ignored, and
                            // the id is recovered by searching for the name again.
                            CategoryFactory.Add(categoria);
                        }
                        catch (System.NullReferenceException RE)
                        {
                        }
                        CategoriaIdTO = CategoryFactory.GetIdsByFilter(FamName, "name_ASC");
                        nIDFamiliaTO = 0;
                        if (CategoriaIdTO.Count() > 0)
                        {
                            CategoriaIdTO.ForEach(id =>
                            {
                                nIDFamiliaTO = id;
                            });
                        }
                        if (nIDFamiliaTO > 0)
                        {
                            FbCommand cmdFamEstTO = new FbCommand("UPDATE FAMILIAS SET TO_ID_FAMILIAS=" + nIDFamiliaTO + " WHERE ID_FAMILIAS=" + nIDFamFB, Conexion);
                            cmdFamEstTO.ExecuteNonQuery();
                        }                        
                        // The creation is logged even when the follow-up search found no id. In
                        // that case the family stays unlinked and is searched again on the next
                        // run.
                        cFicLog.WriteLine("---Se ha dado de alta la familia:" + oSetFam["FAMILIA"].ToString().TrimEnd().ToUpperInvariant());
                    }
                }
                else
                {
                    lExisteFamilia = true;
                    lAltaSubFamilia = true;
                    // An already linked family is refreshed below, and so are its linked
                    // subfamilies.
                    nIDFamiliaTO = Convert.ToInt64(oSetFam["TO_ID_FAMILIAS"]);
                }

                // Subfamilies without a shop id are linked or created here, for a new family and
                // for one already linked alike. The lAltaSubFamilia block below refreshes them.
                if (nIDFamiliaTO > 0)
                {
                    //Se realiza un recorrido de las subfamilias para ver si están en estado para realizar su publicación
                    FbCommand cmdSubFam = new FbCommand("SELECT * FROM SUBFAMILIA WHERE VISIBLEWEB='a' AND ID_FAMILIAS=" + nIDFamFB, Conexion);
                    // Subfamilies are selected by the local family id, and each new one is
                    // parented to nIDFamiliaTO, the family's shop id.
                    FbDataReader oSetSubFam = cmdSubFam.ExecuteReader();

                    while (oSetSubFam.Read())
                    {
                        if(Convert.ToInt64(oSetSubFam["TO_ID_SUBFAMILIA"]) <= 0)
                        {
                            // The subfamily search is by name only, not by parent, so any shop
                            // category with that upper-cased name matches, including a family with
                            // the same name.
                            cSubFamilia = "[" + oSetSubFam["SUBFAMILIA"].ToString().TrimEnd().ToUpperInvariant() + "]";
                            nIDSubFamilia = Convert.ToInt64(oSetSubFam["ID_SUBFAMILIA"]);

                            Dictionary<string, string> Subfam = new Dictionary<string, string>();
                            Subfam.Add("name", cSubFamilia);

                            List<long> SubFamTO = CategoryFactory.GetIdsByFilter(Subfam, "name_ASC");
                            nIDSubFamiliaTO = 0;

                            if (SubFamTO.Count() > 0)
                            {
                                SubFamTO.ForEach(id =>
                                {
                                    nIDSubFamiliaTO = id;
                                    return;
                                });
                                if (nIDSubFamiliaTO > 0)
                                {
                                    // Finding a subfamily by name sets lAltaSubFamilia, so even a
                                    // family created in this run gets its linked subfamilies
                                    // refreshed below.
                                    lAltaSubFamilia = true;
                                    FbCommand cmdFamEstTO = new FbCommand("UPDATE SUBFAMILIA SET TO_ID_SUBFAMILIA=" + nIDSubFamiliaTO + " WHERE ID_SUBFAMILIA=" + nIDSubFamilia, Conexion);
                                    cmdFamEstTO.ExecuteNonQuery();
                                }                                    
                            }
                            else
                            {
                                // New subfamily category. Unlike a new family it sets
                                // meta_keywords but no id_shop_default or date_upd, and it falls
                                // back to its own name when DESCRIP_LARGA is empty.
                                Bukimedia.PrestaSharp.Entities.category SubCat = new Bukimedia.PrestaSharp.Entities.category();
                                idioma.Value = oSetSubFam["SUBFAMILIA"].ToString().TrimEnd();
                                SubCat.AddLinkRewrite(idioma);
                                SubCat.name.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetSubFam["SUBFAMILIA"].ToString().TrimEnd()));
                                SubCat.meta_description.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetSubFam["SUBFAMILIA"].ToString().TrimEnd()));
                                SubCat.meta_keywords.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetSubFam["SUBFAMILIA"].ToString().TrimEnd()));
                                SubCat.meta_title.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetSubFam["SUBFAMILIA"].ToString().TrimEnd()));
                                SubCat.id_parent = nIDFamiliaTO;
                                SubCat.active = 1;
                                SubCat.date_add = ConvierteFechaHora(DateTime.Now, "PS", false);

                                if (oSetSubFam["DESCRIP_LARGA"].ToString().Equals(""))
                                {
                                    SubCat.description.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetSubFam["SUBFAMILIA"].ToString().TrimEnd()));
                                }
                                else
                                {
                                    SubCat.description.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetSubFam["DESCRIP_LARGA"].ToString().TrimEnd()));

                                }
                                try
                                {
                                    CategoryFactory.Add(SubCat);
                                }
                                catch (System.NullReferenceException RE)
                                {
                                }

                                SubFamTO = CategoryFactory.GetIdsByFilter(Subfam, "name_ASC");
                                nIDSubFamiliaTO = 0;
                                if (SubFamTO.Count() > 0)
                                {
                                    SubFamTO.ForEach(id =>
                                    {
                                        nIDSubFamiliaTO = id;
                                        return;
                                    });                                        
                                }
                                if (nIDSubFamiliaTO > 0)
                                {
                                    FbCommand cmdFamEstTO = new FbCommand("UPDATE SUBFAMILIA SET TO_ID_SUBFAMILIA=" + nIDSubFamiliaTO + " WHERE ID_SUBFAMILIA=" + nIDSubFamilia, Conexion);
                                    cmdFamEstTO.ExecuteNonQuery();
                                }
                                // This is logged even when no id was recovered; an unlinked
                                // subfamily is searched again on the next run.
                                cFicLog.WriteLine("---Se ha dado de alta la subfamilia:" + oSetSubFam["SUBFAMILIA"].ToString().TrimEnd().ToUpperInvariant());
                            }
                        }
                    }
                    oSetSubFam.Close();
                }

                // Refreshes the family category with the current name, meta fields and
                // description, and reactivates it. A PrestaSharpException is swallowed, so one
                // failing category does not stop the others.
                if (lExisteFamilia && nIDFamiliaTO > 0)
                {
                    try
                    {
                        Bukimedia.PrestaSharp.Entities.category CategoriaTO = CategoryFactory.Get(nIDFamiliaTO);
                        CategoriaTO.name.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetFam["FAMILIA"].ToString().TrimEnd()));

                        idioma.Value = oSetFam["FAMILIA"].ToString().TrimEnd();
                        CategoriaTO.AddLinkRewrite(idioma);
                        CategoriaTO.meta_title.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetFam["FAMILIA"].ToString().TrimEnd()));
                        CategoriaTO.meta_keywords.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetFam["FAMILIA"].ToString().TrimEnd()));
                        CategoriaTO.meta_description.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetFam["FAMILIA"].ToString().TrimEnd()));

                        if (oSetFam["DESCRIPCION_FAM"].ToString().Equals(""))
                        {
                            CategoriaTO.description.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetFam["FAMILIA"].ToString().TrimEnd()));
                        }
                        else
                        {
                            CategoriaTO.description.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetFam["DESCRIPCION_FAM"].ToString().TrimEnd()));
                        }
                        CategoriaTO.active = 1;
                        CategoriaTO.date_upd= ConvierteFechaHora(DateTime.Now, "PS", false);
                        CategoryFactory.Update(CategoriaTO);
                    }
                    catch (Bukimedia.PrestaSharp.PrestaSharpException ex)
                    {
                    }                    
                }

                // Set when the family was already linked, or when one of its subfamilies was found
                // by name above.
                if (lAltaSubFamilia)
                {
                    FbCommand cmdSubFam = new FbCommand("SELECT * FROM SUBFAMILIA WHERE VISIBLEWEB='a' AND ID_FAMILIAS=" + nIDFamFB, Conexion);
                    // The subfamilies are queried again so that the ids linked in the pass above
                    // are seen.
                    FbDataReader oSetSubFam = cmdSubFam.ExecuteReader();

                    while (oSetSubFam.Read())
                    {
                        // Only subfamilies that have a shop id are refreshed here.
                        if (Convert.ToInt64(oSetSubFam["TO_ID_SUBFAMILIA"]) > 0)
                        {
                            try
                            {
                                // Each linked subfamily is reloaded, renamed, described and
                                // reactivated. A failure on one is ignored and the loop moves on
                                // to the next.
                                Bukimedia.PrestaSharp.Entities.category CategSubFamTO= CategoryFactory.Get(Convert.ToInt64(oSetSubFam["TO_ID_SUBFAMILIA"]));
                                CategSubFamTO.name.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetSubFam["SUBFAMILIA"].ToString().TrimEnd()));

                                idioma.Value = oSetSubFam["SUBFAMILIA"].ToString().TrimEnd();
                                CategSubFamTO.AddLinkRewrite(idioma);
                                CategSubFamTO.meta_description.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetSubFam["SUBFAMILIA"].ToString().TrimEnd()));
                                CategSubFamTO.meta_keywords.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetSubFam["SUBFAMILIA"].ToString().TrimEnd()));
                                CategSubFamTO.meta_title.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetSubFam["SUBFAMILIA"].ToString().TrimEnd()));

                                if (oSetSubFam["DESCRIP_LARGA"].ToString().Equals(""))
                                { 
                                    CategSubFamTO.description.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetSubFam["SUBFAMILIA"].ToString().TrimEnd()));
                                }
                                else
                                {
                                    CategSubFamTO.description.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetSubFam["DESCRIP_LARGA"].ToString().TrimEnd()));
                                }
                                CategSubFamTO.active = 1;
                                CategSubFamTO.date_upd= ConvierteFechaHora(DateTime.Now, "PS", false);
                                CategoryFactory.Update(CategSubFamTO);
                            }
                            catch (Bukimedia.PrestaSharp.PrestaSharpException ex)
                            {
                            }
                        }
                    }
                }
            }
            oSetFam.Close();
        }

        /// <summary>
        /// Creates, links or refreshes the shop manufacturer for one local brand id. If MARCAS has
        /// no row with that id, the loop body never runs and nothing happens. An unlinked brand is
        /// searched by its upper-cased name, linked if found and created otherwise. A brand that is
        /// already linked or was found by name is then rewritten from the local row.
        /// </summary>
        public static void AltaMarcas(FbConnection Conexion, long nIdTienda, long nIdIdioma, string BaseUrl, string Account, string Password, long nIdMarca)
        {
            String cMarca = "";
            long nIDMarcasFB = 0;
            long nIDMarcaTO = 0;
            bool lExisteMarca = false;

            // Firebird folds unquoted identifiers to upper case, so the mixed-case spellings in
            // this method's SQL, such as MarcaS and TO_ID_MarcaS, name the same table and columns
            // as MARCAS and TO_ID_MARCAS.
            FbCommand cmdMarcas = new FbCommand("SELECT * FROM MARCAS WHERE ID_MARCAS="+nIdMarca, Conexion);
            FbDataReader oSetMarcas = cmdMarcas.ExecuteReader();

            ManufacturerFactory ManufacturerFactory = new ManufacturerFactory(BaseUrl, Account, Password);
            Bukimedia.PrestaSharp.Entities.AuxEntities.language idioma = new Bukimedia.PrestaSharp.Entities.AuxEntities.language();
            while (oSetMarcas.Read())
            {
                lExisteMarca = false;
                nIDMarcasFB = Convert.ToInt64(oSetMarcas["ID_MarcaS"]);

                if(Convert.ToInt64(oSetMarcas["TO_ID_MarcaS"]) <= 0)
                { 
                    // Brands are matched and stored by upper-cased name, so "Roble" is searched as
                    // "[ROBLE]" and created as ROBLE.
                    cMarca = "[" + oSetMarcas["Marca"].ToString().TrimEnd().ToUpperInvariant()+ "]";
                    Dictionary<string, string> MarcaName = new Dictionary<string, string>();
                    MarcaName.Add("name", cMarca);

                    List<long> MarcaIdTO= ManufacturerFactory.GetIdsByFilter(MarcaName, "name_ASC");
                    nIDMarcaTO = 0;

                    //Si está dada de alta la marca se comprueba el id de la marca para poder modificarla
                    if(MarcaIdTO.Count()>0)
                    {
                        MarcaIdTO.ForEach(id =>
                        {
                            nIDMarcaTO = id;
                            return;
                        });

                        if (nIDMarcaTO > 0)
                        {
                            lExisteMarca = true;
                            FbCommand cmdMarcasEstTO = new FbCommand("UPDATE MARCAS SET TO_ID_MarcaS="+nIDMarcaTO+" WHERE ID_MARCAS="+nIDMarcasFB, Conexion);
                            cmdMarcasEstTO.ExecuteNonQuery();
                        }                        
                    }
                    else
                    {
                        //Si la marca no está dada de alta se da de alta una nueva
                        Bukimedia.PrestaSharp.Entities.manufacturer Marca = new Bukimedia.PrestaSharp.Entities.manufacturer();

                        // name is a plain string on the manufacturer entity. The short
                        // description, meta fields and long description are language lists built
                        // from the same upper-cased text.
                        idioma.id = nIdIdioma;
                        idioma.Value = oSetMarcas["Marca"].ToString().TrimEnd().ToUpperInvariant();
                        Marca.name = oSetMarcas["Marca"].ToString().TrimEnd().ToUpperInvariant();
                        Marca.short_description.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetMarcas["Marca"].ToString().TrimEnd().ToUpperInvariant()));

                        Marca.meta_title.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetMarcas["Marca"].ToString().TrimEnd().ToUpperInvariant()));
                        Marca.meta_description.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetMarcas["Marca"].ToString().TrimEnd().ToUpperInvariant()));
                        Marca.meta_keywords.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetMarcas["Marca"].ToString().TrimEnd().ToUpperInvariant()));

                        if (!oSetMarcas["DESCRIP_LARGA"].ToString().Equals(""))
                        {
                            Marca.description.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetMarcas["DESCRIP_LARGA"].ToString().TrimEnd().ToUpperInvariant()));
                        }
                        Marca.active = 1;
                        Marca.date_add = ConvierteFechaHora(DateTime.Now, "PS", false);

                        try
                        {
                            ManufacturerFactory.Add(Marca);
                        }
                        catch (System.NullReferenceException RE)
                        {
                        }

                        MarcaIdTO = ManufacturerFactory.GetIdsByFilter(MarcaName, "name_ASC");
                        nIDMarcaTO = 0;
                        if (MarcaIdTO.Count() > 0)
                        {
                            MarcaIdTO.ForEach(id =>
                            {
                                nIDMarcaTO = id;
                                return;
                            });
                        }
                        if (nIDMarcaTO > 0)
                        {
                            FbCommand cmdMarcasEstTO = new FbCommand("UPDATE MarcaS SET TO_ID_MarcaS=" + nIDMarcaTO + " WHERE ID_MarcaS=" + nIDMarcasFB, Conexion);
                            cmdMarcasEstTO.ExecuteNonQuery();
                        }                        
                        // The log shows the brand name as stored locally, without upper-casing.
                        cFicLog.WriteLine("---Alta marca: " + oSetMarcas["Marca"].ToString());
                    }
                }
                else
                {
                    lExisteMarca = true;
                    nIDMarcaTO = Convert.ToInt64(oSetMarcas["TO_ID_MarcaS"]);
                }

                if (lExisteMarca && nIDMarcaTO > 0)
                {
                    // The linked manufacturer is reloaded and its fields are rewritten. As in the
                    // other refreshes, the language entries are appended to the lists the shop
                    // returned.
                    Bukimedia.PrestaSharp.Entities.manufacturer MarcaTO = ManufacturerFactory.Get(nIDMarcaTO);
                    idioma.id = nIdIdioma;
                    idioma.Value = oSetMarcas["Marca"].ToString().TrimEnd().ToUpperInvariant();
                    MarcaTO.name = oSetMarcas["Marca"].ToString().TrimEnd().ToUpperInvariant();
                    MarcaTO.short_description.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetMarcas["Marca"].ToString().TrimEnd().ToUpperInvariant()));

                    MarcaTO.meta_title.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetMarcas["Marca"].ToString().TrimEnd().ToUpperInvariant()));
                    MarcaTO.meta_description.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetMarcas["Marca"].ToString().TrimEnd().ToUpperInvariant()));
                    MarcaTO.meta_keywords.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetMarcas["Marca"].ToString().TrimEnd().ToUpperInvariant()));

                    if (!oSetMarcas["DESCRIP_LARGA"].ToString().Equals(""))
                    {
                        MarcaTO.description.Add(new Bukimedia.PrestaSharp.Entities.AuxEntities.language(nIdIdioma, oSetMarcas["DESCRIP_LARGA"].ToString().TrimEnd().ToUpperInvariant()));
                    }
                    MarcaTO.active = 1;
                    MarcaTO.date_upd = ConvierteFechaHora(DateTime.Now, "PS", false);
                    ManufacturerFactory.Update(MarcaTO);
                }
            }
            oSetMarcas.Close();
        }

        /// <summary>
        /// Replaces the product's percentage discount in the shop. Every specific price of the
        /// product is deleted first. When nDto, rounded to a whole number, is above zero, one new
        /// percentage reduction is then created. The new record is found again by re-querying the
        /// product's specific prices and comparing the reduction, and its id is returned; the
        /// result is 0 when nothing was created or nothing matched.
        /// </summary>
        public static long AltaDescuentos(FbConnection Conexion, string BaseUrl, string Account, string Password, long nIDArticulo, decimal nDto)
        {

            Bukimedia.PrestaSharp.Entities.specific_price Descuentos;
            long nIDDescTO = 0;
            bool lAltaDesc=true;

            SpecificPriceFactory SpecPriceFact = new SpecificPriceFactory(BaseUrl, Account, Password);
            SpecificPriceFactory OtraDescFactory = new SpecificPriceFactory(BaseUrl, Account, Password);

            Dictionary<string, string> filter = new Dictionary<string, string>();
            // The product filter is the bare id without brackets, unlike the bracketed exact-match
            // filters used elsewhere.
            filter.Add("id_product", nIDArticulo.ToString().Trim());

            List<long> DescuentosIDWF = SpecPriceFact.GetIdsByFilter(filter, "id_product_ASC");
            nIDDescTO = 0;

            // Every specific price of the product is deleted, including any not created by this
            // method.
            DescuentosIDWF.ForEach(id =>
            {
                lAltaDesc = true;
                OtraDescFactory.Delete(id);
            });

            //Solamente se hará el alta del descuento con valor distinto de 0 ya que si el descuento es de 0 no se tiene que realizar el alta
            if (lAltaDesc && Convert.ToInt64(nDto) > 0)
            {
                // Convert.ToInt64 rounds nDto to the nearest whole number with ties to even, so
                // 0.4 and 0.5 create nothing while 0.6 counts as a discount. The reduction is
                // stored as a fraction rounded to six decimals, so 12.5 gives 0.125.
                Descuentos = new Bukimedia.PrestaSharp.Entities.specific_price();
                Descuentos.id_product = nIDArticulo;
                Descuentos.reduction = decimal.Round(nDto / 100,6);
                Descuentos.price = -1;
                Descuentos.from_quantity = 1;
                Descuentos.reduction_type = "percentage";
                Descuentos.reduction_tax = 1;
                Descuentos.from = "0000-00-00 00:00:00";
                Descuentos.to = "0000-00-00 00:00:00";
                Descuentos.id_cart = 0;
                Descuentos.id_shop = 0;
                Descuentos.id_shop_group = 0;
                Descuentos.id_country = 0;
                Descuentos.id_group = 0;
                Descuentos.id_currency = 0;
                Descuentos.id_specific_price_rule = 0;
                Descuentos.id_customer = 0;
                Descuentos.id_product_attribute = 0;

                try
                {
                    // A NullReferenceException from Add is ignored; the search below finds the
                    // record instead.
                    SpecPriceFact.Add(Descuentos);
                }
                catch (System.NullReferenceException RE)
                {
                }


                DescuentosIDWF = SpecPriceFact.GetIdsByFilter(filter, "id_product_ASC");
                if (DescuentosIDWF.Count() > 0)
                {
                    DescuentosIDWF.ForEach(id =>
                    {
                        Descuentos = OtraDescFactory.Get(id);
                        // Any of the product's prices with the same reduction is accepted, and if
                        // several match, the last listed id is returned.
                        if (Descuentos.reduction == decimal.Round(nDto / 100, 6))
                        {
                            nIDDescTO = id;
                        }
                    });
                }
            }
            return nIDDescTO;
        }

        //Alta tranportista
        public static long AltaTransportistas(FbConnection Conexion, string BaseUrl, string Account, string Password, long nIdTransportistaTO)
        {
            // Maps a shop carrier id to a local carrier and returns the local id, or 0 when none
            // is found. For a carrier already linked through TO_ID_TRANSPORTISTAS, the local name
            // is pushed to the shop carrier and the carrier is reactivated. An unlinked carrier is
            // loaded from the shop, its upper-cased name is compared with UPPER(TRANSPORTISTA),
            // and each matching local row is linked to it; the shop carrier is then left
            // unchanged.
            long nTransportistaFB = 0;
            bool lAltaTransportista = false;
            bool lActualizarTransportista=true;
            String cNombreTransportista = "";
            string cTransportista;
            //Del transportista de tienda online buscamos el ID que tiene en la tabla de transportistas, si no lo tiene se busca por nombre y se guarda la relación
            FbCommand cmdTransportista = new FbCommand("SELECT * FROM TRANSPORTISTAS WHERE TO_ID_TRANSPORTISTAS="+nIdTransportistaTO, Conexion);
            FbDataReader oSetTransportista = cmdTransportista.ExecuteReader();

            CarrierFactory carrierFact = new CarrierFactory(BaseUrl, Account, Password);

            while (oSetTransportista.Read())
            {
                // If several local rows share the same shop id, the last one's id and name are
                // kept.
                lActualizarTransportista = false;
                lAltaTransportista = true;
                nTransportistaFB = Convert.ToInt64(oSetTransportista["ID_TRANSPORTISTAS"]);
                cNombreTransportista = oSetTransportista["TRANSPORTISTA"].ToString();
            }

            if(lActualizarTransportista)
            {
                Bukimedia.PrestaSharp.Entities.carrier Transportista = carrierFact.Get(nIdTransportistaTO);
                // Trim, then ToUpper with the current culture, so " Envío rápido " becomes "ENVÍO
                // RÁPIDO" before the comparison with UPPER(TRANSPORTISTA).
                cTransportista = Transportista.name.Trim().ToUpper();

                FbCommand cmdTransportistabyName = new FbCommand("SELECT * FROM TRANSPORTISTAS WHERE UPPER(TRANSPORTISTA)='" + TextoSql(cTransportista) + "'", Conexion);
                FbDataReader oSettransNombre = cmdTransportistabyName.ExecuteReader();
                // lAltaTransportista is cleared so that a carrier linked by name is not written
                // back to the shop in this call.
                lAltaTransportista = false;
                while (oSettransNombre.Read())
                {
                    lActualizarTransportista = false;
                    nTransportistaFB = Convert.ToInt64(oSettransNombre["ID_TRANSPORTISTAS"]);

                    FbCommand cmdTransportistaTO = new FbCommand("UPDATE TRANSPORTISTAS SET TO_ID_TRANSPORTISTAS=" + nIdTransportistaTO + " WHERE ID_TRANSPORTISTAS=" + nTransportistaFB, Conexion);
                    cmdTransportistaTO.ExecuteNonQuery();
                }
            }
            
            if (lAltaTransportista)
            {
                Bukimedia.PrestaSharp.Entities.carrier Transportista = carrierFact.Get(nIdTransportistaTO);
                // The local name, with trailing blanks removed, overwrites the shop carrier's
                // name.
                Transportista.name = cNombreTransportista.TrimEnd();
                Transportista.active = 1;
                carrierFact.Update(Transportista);
            }
            oSetTransportista.Close();
            return nTransportistaFB;
        }

        //Pasar la fecha a las variables string que se utilizarán en los sql y en la tienda online
        public static string ConvierteFechaHora(DateTime Fecha,string cTipoFecha, bool lHora)
        {
            // Builds the text by hand, adding one leading "0" to day, month, hour, minute and
            // second when they are below 10. With lHora true, "FB" gives hour:minute (9 h 5 min
            // gives "09:05") and any other type gives an empty string. With lHora false, "PS"
            // gives year-month-day hour:minute:second, and any other type, "FB" included, gives
            // month/day/year. The year is never padded.
            string cRetorno="";
            string cDia="";
            string cMes="";
            string cHora="";
            string cMinuto="";
            string cSegundo="";


            if (Fecha.Day<10)
            { 
                cDia = "0";
            }

            if (Fecha.Month<10)
            { 
                cMes = "0";
            }

            if (Fecha.Hour < 10)
            {
                cHora = "0";
            }

            if (Fecha.Minute < 10)
            {
                cMinuto = "0";
            }

            if (Fecha.Second < 10)
            {
                cSegundo = "0";
            }

            if (lHora)
            {
                if (cTipoFecha == "FB")
                {
                    cRetorno = cHora + Fecha.Hour.ToString() + ":" + cMinuto + Fecha.Minute.ToString();
                }
            }
            else
            {
                if (cTipoFecha == "PS")
                {
                    // The left operand is already a string, so the char literals '-', ' ' and ':'
                    // are joined as text, not added as numbers.
                    cRetorno = Fecha.Year.ToString() + '-' + cMes + Fecha.Month.ToString() + '-' + cDia + Fecha.Day.ToString() + ' ' + cHora + Fecha.Hour.ToString() + ':' + cMinuto + Fecha.Minute.ToString() + ':' + cSegundo +Fecha.Second.ToString();
                }
                else
                {
                    cRetorno = cMes + Fecha.Month.ToString() + '/' + cDia + Fecha.Day.ToString() + '/' + Fecha.Year.ToString();
                }
                   
            }
            return cRetorno;
        }

        /// <summary>
        /// Creates one local order, with its lines, from a shop order. It resolves the carrier, the
        /// carrier's tax, the delivery address and the payment method to local ids, fills every
        /// input parameter of PEDIDOS_INSERT in declaration order, executes it and takes the new
        /// order id from the first value returned. Each order row then becomes a
        /// LINEAS_PEDIDOS_INSERT call, using the article's defaults when the product is linked
        /// locally and the customer's tax otherwise. Any insert failure is logged, the log and the
        /// connection are closed, and the process ends.
        /// </summary>
        public static void AltaPedidos(FbConnection Conexion, Bukimedia.PrestaSharp.Entities.order Pedido, long nIDClienteFB, long nIDDepartamento, long nIDSerie, int nIDDelegacion, string BaseUrl, string Account, string Password, FbDataReader oSetContadores, long nIDEmpleado, bool lMensaje)
        {
            long nIDPedidoFB = 0;
            string cCampo = "";
            String cParamInsert = "";
            String cValor = "";
            String cValores = "";
            int nLong = 0;
            long nIDformaPagoFB = 0;
            long nIDTransportistaFB = 0;
            long nIDClidireccionesFB = 0;
            CarrierFactory carrierFact;

            // This runs for every order, so a carrier seen for the first time is linked by name
            // here.
            nIDTransportistaFB = AltaTransportistas(Conexion, BaseUrl, Account, Password, Convert.ToInt64(Pedido.id_carrier));
            long nIDImpTransp=0;

            // The carrier's tax is looked up only when the order has a carrier and a positive
            // carrier tax rate. The shop tax rules group is mapped through
            // IMPUESTOS.TO_ID_IMPUESTOS, and if several rows match, the last wins. If no mapping
            // is found, nIDImpTransp stays 0 and the configured tax is used below.
            if (Pedido.id_carrier > 0 &&  Pedido.carrier_tax_rate > 0)
            {
                carrierFact = new CarrierFactory(BaseUrl, Account, Password);
                Bukimedia.PrestaSharp.Entities.carrier Carrier = carrierFact.Get(Convert.ToInt64(Pedido.id_carrier));

                FbCommand cmdArt1 = new FbCommand("SELECT ID_IMPUESTOS FROM IMPUESTOS WHERE TO_ID_IMPUESTOS=" + Convert.ToInt64(Carrier.id_tax_rules_group), Conexion);
                FbDataReader oSetArti = cmdArt1.ExecuteReader();
                while (oSetArti.Read())
                {
                    nIDImpTransp = Convert.ToInt64(oSetArti["ID_IMPUESTOS"]);
                }
                oSetArti.Close();
            }

            // Only an address already linked through TO_ID_CLIDIRECCIONES is found; otherwise
            // nIDClidireccionesFB stays 0.
            if (Pedido.id_address_delivery > 0)
            {
                FbCommand cmdDir = new FbCommand("SELECT ID_CLIDIRECCIONES, CIF_NIF, CODIGO_POSTAL, DIRECCION, E_MAIL, FAX, MOVIL, TELEFONOS, ID_PAISES, ID_POBLACIONES, ID_PROVINCIA " +
                    "FROM CLIDIRECCIONES WHERE TO_ID_CLIDIRECCIONES=" + Convert.ToInt64(Pedido.id_address_delivery), Conexion);
                FbDataReader oSetDirec = cmdDir.ExecuteReader();

                while (oSetDirec.Read())
                {
                    nIDClidireccionesFB = Convert.ToInt64(oSetDirec["ID_CLIDIRECCIONES"]);
                }
                oSetDirec.Close();
            }

            //Se recuperan los campos de la tabla Pedidos directamente de los procedures y así no serán necesarios actualizaciones que sí se tengan que revisar macros
            FbDataReader Resultado = RecuperarDetalleInsert(Conexion,"PEDIDOS");

            //Se comprueba el id de forma de pago en la base de datos
            FbCommand cmdArt = new FbCommand("SELECT ID_FORMAPAGO FROM FORMAPAGO WHERE TO_FORMAPAGO='" + TextoSql(Pedido.payment.Trim()) + "'", Conexion);
            // The payment method is matched on the shop's payment name, trimmed and with quotes
            // doubled.
            FbDataReader oSetForPago = cmdArt.ExecuteReader();
            // The query runs twice. The first pass only learns whether a row exists; the second is
            // read once, and the column is read only when that flag says a row is there, because
            // reading a column after a failed Read throws.
            bool lActualizarFPagoFB = false;
            while (oSetForPago.Read())
            {
                lActualizarFPagoFB = true;
            }
            oSetForPago.Close();
            oSetForPago = cmdArt.ExecuteReader();
            oSetForPago.Read();
            if (lActualizarFPagoFB)
            {
                nIDformaPagoFB = Convert.ToInt64(oSetForPago["ID_FORMAPAGO"]);
            }
            oSetForPago.Close();            

            // Parameters arrive in declaration order and exactly one value is appended for each,
            // so the positional EXECUTE PROCEDURE call below lines up with the procedure's
            // signature. Known columns get order or configuration data; every other parameter gets
            // the type placeholder from ImportDatos_MontaValoresInsert.
            while (Resultado.Read())
            {
                cValor = "";
                int nNumCarac = Resultado["NOMINPUT"].ToString().Trim().Length;
                // NOMINPUT is the trimmed procedure parameter name, and the first three characters
                // are dropped to get the column name, so a parameter "IN_FECHA" gives "FECHA". A
                // name shorter than three characters makes Substring throw.
                cCampo = Resultado["NOMINPUT"].ToString().Trim().Substring(3, nNumCarac - 3);
                switch (cCampo)
                {
                    case "ID_DELEGACIONES":
                        cValor = nIDDelegacion.ToString();
                        break;
                    case "ID_FORMAPAGO":
                        cValor = nIDformaPagoFB.ToString();
                        break;
                    case "ID_DEPARTAMENTOS":
                        cValor = nIDDepartamento.ToString();
                        break;
                    case "ID_ALMACENES":
                        cValor = oSetContadores["ID_ALMACENES_SUB1"].ToString();
                        break;
                    case "TO_ID_PEDIDOS":
                        cValor = Pedido.id.ToString();
                        break;
                    case "TO_TIENDA_ONLINE":
                        cValor = "'" + "a" + "'";
                        break;
                    case "ID_SERIES":
                        cValor = nIDSerie.ToString();
                        break;
                    case "ID_SITUACIONPRES":
                        cValor = oSetContadores["ID_SITUACIONPRES_SUB2"].ToString();
                        break;
                    // Shipping tax: the carrier's mapped tax if one was found, otherwise the
                    // configured ID_IMPUESTOS_SUB3 when IMPGASTOSPORTESVEN is 'a', otherwise 0.
                    // ID_IMPUESTOS_SUB6 below uses only the configured rule.
                    case "ID_IMPUESTOS_SUB5":
                        if (nIDImpTransp==0)
                        { 
                            if(oSetContadores["IMPGASTOSPORTESVEN"].ToString()=="a")
                            {
                                cValor = oSetContadores["ID_IMPUESTOS_SUB3"].ToString();
                            }
                            else
                            {
                                cValor = "0";
                            }
                        }
                        else
                        {
                            cValor = nIDImpTransp.ToString();
                        }
                        break;
                    case "ID_IMPUESTOS_SUB6":
                        if (oSetContadores["IMPGASTOSPORTESVEN"].ToString() == "a")
                        {
                            cValor = oSetContadores["ID_IMPUESTOS_SUB3"].ToString();
                        }
                        else
                        {
                            cValor = "0";
                        }
                        break;
                    case "ID_CLIENTES":
                        cValor = nIDClienteFB.ToString();
                        break;
                    case "REFERENCIA":
                        // Text taken from the shop is passed through TextoSql, which doubles any
                        // quote inside it, and then wrapped in quotes.
                        cValor = "'" + TextoSql(Pedido.reference) + "'";
                        break;
                    case "FECHA":
                        // date_add is parsed with the current culture and written in the FB
                        // month/day/year form.
                        cValor = "'" + ConvierteFechaHora(DateTime.Parse(Pedido.date_add),"FB",false) + "'";
                        break;
                    case "TIPOPORTES":
                        cValor = "'" + oSetContadores["TIPOPORTESVEN"].ToString() + "'";
                        break;
                    case "TIPOGASTOS":
                        cValor = "'" + oSetContadores["TIPOGASTOSVEN"].ToString() + "'";
                        break;
                    case "OBSERVACIONES":
                        cValor = "'" + oSetContadores["TEXTO_PRES_OBS"].ToString() + "'";
                        break;
                    case "OBSER_FORMAPAGO":
                        cValor = "'" + oSetContadores["TEXTO_PRES_FP"].ToString() + "'";
                        break;
                    case "IMPRIME_OBSER":
                        cValor = "'" + oSetContadores["IMPTEXTOPRESOBS"].ToString() + "'";
                        break;
                    case "IMPRIME_T_FORMAPAGO":
                        cValor = "'" + oSetContadores["IMPTEXTOPRESFP"].ToString() + "'";
                        break;
                    case "ID_EMPLEADOS_SUB8":
                        cValor = nIDEmpleado.ToString();
                        break;
                    case "EMPLE_ALTA_F":
                        cValor = "'" + ConvierteFechaHora(DateTime.Now, "FB", false) + "'";
                        break;
                    case "EMPLE_ALTA_H":
                        cValor = "'" + ConvierteFechaHora(DateTime.Now, "FB", true) + "'";
                        break;
                    case "T_PRECIO":
                        cValor = oSetContadores["TO_PRECIO_VENTA"].ToString();
                        break;
                    case "ESTADO":
                        cValor = "'" + "Pendiente servir" + "'";
                        break;
                    case "ID_TRANSPORTISTAS":
                        cValor = nIDTransportistaFB.ToString();
                        break;
                    case "IMPORTE_PORTES":
                        // Decimals are printed with the current culture and any comma is then
                        // replaced with a dot, so 4,50 under a comma culture becomes 4.50 in the
                        // SQL.
                        cValor = Convert.ToDecimal(Pedido.total_shipping_tax_excl).ToString().Replace(",", ".");
                        break;
                    case "ID_CLIDIRECCIONES_SUB2":
                        if (Pedido.id_address_delivery>0)
                        {
                            cValor = nIDClidireccionesFB.ToString();
                        }
                        else
                        {
                            cValor = "0";
                        }
                        break;
                    default:
                        cValor = ImportDatos_MontaValoresInsert(Resultado["TipoColumna"].ToString());
                        break;
                }
                cValores = cValores + cValor+",";
            }
            
            // Drops the trailing comma. If the procedure had no input parameters the string would
            // be empty and Substring would throw, so PEDIDOS_INSERT must have at least one.
            cParamInsert = cValores.Substring(0, cValores.Length - 1);

            string cEjePedido="";

            cEjePedido = "EXECUTE PROCEDURE PEDIDOS_INSERT (" + cParamInsert + ")";

            FbCommand FB = new FbCommand();
            FB.CommandType = CommandType.StoredProcedure;
            FB.CommandText = cEjePedido;

            FB.Connection = Conexion;
            try
            {
                // ExecuteScalar returns the first column of the first row, and Convert.ToInt64
                // turns a null result into 0.
                nIDPedidoFB =Convert.ToInt64(FB.ExecuteScalar());                
            }
            catch (Exception ex)
            {
                // The failure ends the process. The log is closed first, so nothing more can be
                // written, and any orders created earlier in the run are kept.
                cFicLog.WriteLine("---Error al intentar crear el pedido " + Pedido.reference.ToString() + " en la base de datos. " + ex.Message);
                cFicLog.Close();
                if(lMensaje)
                { 
                    MessageBox(0, "Ha ocurrido un error al intentar crear el pedido " + Pedido.reference.ToString() + ", para más información consulte el fichero de incidencias.", "Atención", 0);
                }
                Resultado.Close();
                Conexion.Close();
                Environment.Exit(0);
            }
            Resultado.Close();

            //Actualizar el campo ID_FORMAPAGO una vez creado  el pedido
            FbCommand cmdArtUp = new FbCommand("UPDATE PEDIDOS SET ID_FORMAPAGO=" + nIDformaPagoFB + " WHERE ID_PEDIDOS=" + nIDPedidoFB, Conexion);
            // ID_FORMAPAGO is written directly to the new row once the insert has returned its id.
            cmdArtUp.ExecuteNonQuery();
            FbCommand cmdArtProc = new FbCommand();
            cmdArtProc.CommandType = CommandType.StoredProcedure;
            // BUSCA_IMPUESTO returns the customer's tax. It is read once and used for every line
            // whose product is not linked locally, and its reader stays open through the whole
            // line loop.
            cmdArtProc.CommandText = "EXECUTE PROCEDURE BUSCA_IMPUESTO(" + nIDClienteFB + ",0,0,0)";
            cmdArtProc.Connection = Conexion;
            FbDataReader oSetImp = cmdArtProc.ExecuteReader();
            oSetImp.Read();

            //Se procede a añadir las líneas de pedido
            List<Bukimedia.PrestaSharp.Entities.order_row> Lineas = Pedido.associations.order_rows;
            if (Lineas.Count() > 0)
            {
                foreach (var linea in Lineas)
                {
                    long nIDArticuloFB = 0;
                    // lActualizarFPagoFB is reused for each line as the "article found locally"
                    // flag, set by the same two-pass query pattern as the payment method.
                    lActualizarFPagoFB = false;
                    FbCommand cmdArt1 = new FbCommand("SELECT ART.ID_ARTICULOS, ART.COSTE_MEDIO, ART.COSTE_ULTIMO FROM ARTICULOS ART WHERE ART.TO_ID_ARTICULOS=" + Convert.ToInt64(linea.product_id), Conexion);
                    FbDataReader oSetArti = cmdArt1.ExecuteReader();

                    while (oSetArti.Read())
                    {
                        lActualizarFPagoFB = true;
                    }
                    oSetArti.Close();
                    oSetArti = cmdArt1.ExecuteReader();
                    oSetArti.Read();
                    if (lActualizarFPagoFB)
                    {
                        //Se recupera el id de artículo y el precio del coste medio/último.
                        nIDArticuloFB = Convert.ToInt64(oSetArti["ID_ARTICULOS"].ToString());
                    }
                    // ARTICULOS_BUSCA_DATOS supplies the line defaults for this article, customer
                    // and order. For a product that is not linked locally, the article id passed
                    // is 0.
                    FbDataReader DatosPorDefecto = Datos_Defecto(Conexion, "ARTICULOS", nIDDelegacion, nIDArticuloFB, nIDClienteFB, nIDPedidoFB);
                    cParamInsert = "";
                    cValores = "";
                    Resultado = RecuperarDetalleInsert(Conexion, "LINEAS_PEDIDOS");
                    while (Resultado.Read())
                    {
                        cValor = "";
                        nLong = Resultado["NOMINPUT"].ToString().Trim().Length;
                        // Same metadata-driven build as the order header, now for
                        // LINEAS_PEDIDOS_INSERT; the parameter list is read again for every line.
                        cCampo = Resultado["NOMINPUT"].ToString().Trim().Substring(3, nLong - 3);
                        switch (cCampo)
                        {
                            case "ID_PEDIDOS":
                                cValor = nIDPedidoFB.ToString();
                                break;
                            case "CANTIDAD":
                                // Quantity and price come from the shop's order row, and the price
                                // text gets the same comma-to-dot swap as above.
                                long nCantidad = Convert.ToInt64(linea.product_quantity);
                                cValor = nCantidad.ToString();
                                break;
                            case "PRECIO":
                                decimal nPrecio = Convert.ToDecimal(linea.product_price);
                                cValor = nPrecio.ToString().Replace(",", ".");
                                break;
                            case "DESCRIPCION":
                                cValor ="'"+ TextoSql(linea.product_name.ToString().Trim())+"'";
                                break;
                            case "CODIGO_REFERENCIA":
                                // A line with no local article gets an empty reference, article id
                                // 0, the customer's tax from BUSCA_IMPUESTO, an empty
                                // special-price note and cost 0.
                                if (lActualizarFPagoFB)
                                {
                                    cValor = "'" + DatosPorDefecto["O_CODIGO_REFERENCIA"].ToString().Trim() + "'";
                                }
                                else
                                {
                                    cValor = "''";
                                }
                                break;
                            case "ID_ARTICULOS":
                                if (lActualizarFPagoFB)
                                {
                                    cValor = nIDArticuloFB.ToString();
                                }
                                else
                                {
                                    cValor = "0";
                                }
                                break;
                            case "ID_IMPUESTOS":
                                if (lActualizarFPagoFB)
                                {
                                    cValor = DatosPorDefecto["O_NIDIMPUESTO"].ToString().Trim();
                                }
                                else
                                {
                                    cValor = oSetImp["O_NIDIMPUESTO"].ToString().Trim();
                                }                                
                                break;
                            case "ID_ALMACENES":
                                cValor = oSetContadores["ID_ALMACENES_SUB1"].ToString();
                                break;
                            case "OBS_PVPESPCIAL":
                                if(lActualizarFPagoFB)
                                { 
                                    cValor = "'" + DatosPorDefecto["O_OBSPVPESPCIAL"] +"'";
                                }
                                else
                                {
                                    cValor = "''";
                                }
                                break;
                            case "COSTE_MEDIO":
                                if (lActualizarFPagoFB)
                                {
                                    // Without an average cost (0) the last cost is used.
                                    if(Convert.ToDecimal(oSetArti["COSTE_MEDIO"])!=0)
                                    {
                                        decimal nCostePrecio = Convert.ToDecimal(oSetArti["COSTE_MEDIO"]);
                                        cValor = nCostePrecio.ToString().Replace(",", ".");
                                    }
                                    else
                                    {
                                        decimal nCostePrecio = Convert.ToDecimal(oSetArti["COSTE_ULTIMO"]);
                                        cValor = nCostePrecio.ToString().Replace(",", ".");
                                    }
                                }
                                else
                                {
                                    cValor = "0";
                                }
                                break;
                            default:
                                cValor = ImportDatos_MontaValoresInsert(Resultado["TipoColumna"].ToString());
                                break;
                        }
                        cValores = cValores + cValor + ",";
                    }

                    cParamInsert = cValores.Substring(0, cValores.Length - 1);

                    cEjePedido = "EXECUTE PROCEDURE LINEAS_PEDIDOS_INSERT (" + cParamInsert + ")";

                    FbCommand FBL = new FbCommand();
                    FBL.CommandType = CommandType.StoredProcedure;
                    FBL.CommandText = cEjePedido;

                    FBL.Connection = Conexion;

                    try
                    {
                        Convert.ToInt64(FBL.ExecuteScalar());
                    }
                    catch (Exception ex)
                    {
                        // A failing line ends the process after the order header has been
                        // inserted, so the order exists locally with only the lines before this
                        // one. Because the next run resumes after the highest stored shop order
                        // id, this order is not fetched again.
                        cFicLog.WriteLine("---Error al intentar crear la línea del pedido del artículo " + linea.product_name.ToString().Trim() + " en la base de datos. " + ex.Message);
                        cFicLog.Close();
                        if (lMensaje)
                        {
                            MessageBox(0, "Ha ocurrido un error al intentar crear la línea del pedido del artículo  " + linea.product_name.ToString().Trim() + ", para más información consulte el fichero de incidencias.", "Atención", 0);
                        }
                        Resultado.Close();
                        Conexion.Close();
                        Environment.Exit(0);
                    }
                    // The line's readers are opened for every line and closed here.
                    Resultado.Close();
                    oSetArti.Close();
                    DatosPorDefecto.Close();
                }
            }
            oSetImp.Close();
            cFicLog.WriteLine("---Alta del pedido con referencia : '" + Pedido.reference + "' forma pago " + Pedido.payment + " id forma pago fb " + nIDformaPagoFB.ToString());
        }

        /// <summary>
        /// Finds or creates the local customer for a shop customer id and returns its local id. The
        /// shop customer's first address, taken in ascending id order, supplies the tax number,
        /// phones, postcode, city and country, which are mapped to local country, town and province
        /// ids. A local customer that matches by shop id, email or tax number is updated in place.
        /// Otherwise one is inserted through CLIENTES_INSERT, and each of the shop customer's
        /// addresses is inserted or updated in CLIDIRECCIONES. Insert failures end the process.
        /// </summary>
        public static long AltaClientes(FbConnection Conexion, long? nIDCliente, CustomerFactory ClienteFactory, int nIDDelegacion, string BaseUrl, string Account, string Password, bool lMensaje)
        {

            //Comprobará si el cliente está dado de acolta, si lo está se actualizará el id del cliente de  tienda online, si no lo está se dará de alta el nuevo cliente y se realizará el proceso del mismo
            String cCampo = "";
            String cParamInsert = "";
            String cValor = "";
            String cValores = "";
            string cIdCli = "";
            string cTIF = "";
            string cTelefono = "";
            string cMovil = "";
            string cCP = "";
            string cPais = "";
            string cCity = "";
            string cAddress1 = "";
            string cAddress2 = "";
            long nIdCliFB = 0;

            long nIDPais = 0;
            long nIDPaisFB = 0;
            long nIDProvinciaFB = 0;
            long nIDPoblacionFB = 0;
            FbCommand cmdPais; 
            FbDataReader oSetPais; 
            FbCommand cmdPoblaciones;
            FbDataReader oSetPoblaciones;
            FbCommand cmd;
            long nIDCliDireccionFB = 0;

            // nIDCliente is a nullable long, and Convert.ToInt64 turns a null into 0.
            Bukimedia.PrestaSharp.Entities.customer Cliente = ClienteFactory.Get(Convert.ToInt64(nIDCliente));
            FbDataReader oSetDatosDefecto;
            FbCommand cmdCliDirec;
            FbDataReader oSetCliDirecciones;
            long nIdDireccion = 0;
                                               
            int nLongCampo;
            var DirFactory = new AddressFactory(BaseUrl, Account, Password);
            // "vacío" is the marker that ImportDatos_ValorDatoDefecto returns when no default
            // column matches. It is only compared, never inserted.
            String valorDato = "vacío";
            // Exact-match filter on the customer id, so 57 gives "[57]".
            cIdCli = "[" + nIDCliente+ "]";
            Dictionary<string, string> filter = new Dictionary<string, string>();
            filter.Add("id_customer", cIdCli);

            List<long> DireccTO = DirFactory.GetIdsByFilter(filter, "id_ASC");

            if (DireccTO.Count() > 0)
            {
                //Se toman los datos de la primera dirección del cliente
                DireccTO.ForEach(id =>
                {
                    // The guard keeps the first id of the ascending list, so the address with the
                    // lowest id supplies the customer's data.
                    if (nIdDireccion == 0)
                    {
                        nIdDireccion = id;
                    }
                });
                if (nIdDireccion > 0)
                {
                    // Without any address these fields stay empty and nIDPais stays 0.
                    Bukimedia.PrestaSharp.Entities.address Direccion = DirFactory.Get(nIdDireccion);
                    cTIF = Direccion.vat_number;                    
                    cTelefono = Direccion.phone;
                    cMovil = Direccion.phone_mobile;
                    nIDPais = Convert.ToInt64(Direccion.id_country);                    
                    cCP = Direccion.postcode;
                    cAddress1 = Direccion.address1;
                    cAddress2 = Direccion.address2;
                    cCity = Direccion.city;
                }
            }

            CountryFactory PaisFact = new CountryFactory(BaseUrl, Account, Password);
            Bukimedia.PrestaSharp.Entities.country Pais = PaisFact.Get(nIDPais);
            // The country's ISO code is matched against the local CODIGO2LETRAS column.
            cPais = Pais.iso_code.Trim();

            //Se recupera el id de FB del país teniendo en cosnideración todos los campos del país(Código de dos letras, nombre del país y demás)
            cmdPais = new FbCommand("SELECT ID_PAISES FROM PAISES WHERE CODIGO2LETRAS='" + TextoSql(cPais) + "'", Conexion);
            oSetPais = cmdPais.ExecuteReader();

            // Read is true when the query returned a row. With no matching ISO code,
            // nIDPaisFB stays 0 and the town search below finds nothing.
            if (oSetPais.Read())
            { 
                nIDPaisFB = Convert.ToInt64(oSetPais["ID_PAISES"]);
            }

            //Se tiene que recuperar las poblaciones teniedo en cuenta que dependiendo del país recibido se cargará con los códigos de pobalciones de un país o otro filtrando por 
            //código postal la población en caso de que la cantidad de resultados sea superior a 1 se recuperará aquella que tenga el mismo nombre.
            //En caso de no encontrarla se cargará la cargará la primera de la lista
            long ni = 0;
            // Towns are filtered by the mapped country and by the postcode.
            cmdPoblaciones = new FbCommand("SELECT POB.ID_POBLACIONES, POB.ID_PROVINCIA, POB.POBLACION, POB.MUNICIPIO FROM POBLACIONES POB " +
                "LEFT JOIN PROVINCIA PROV ON (POB.ID_PROVINCIA=PROV.ID_PROVINCIA) " +
                "WHERE PROV.ID_PAISES=" + nIDPaisFB+
                " AND POB.CODPOSTAL='" + TextoSql(cCP.Trim())+"'", Conexion);
            oSetPoblaciones = cmdPoblaciones.ExecuteReader();
            while (oSetPoblaciones.Read())
            {
                // The first town for the postcode is the fallback, and the loop stops at the first
                // town whose MUNICIPIO or POBLACION equals the city. With rows A then B for the
                // postcode, city B picks B and city C keeps A; with no rows, town and province
                // stay 0.
                if(ni==0)
                { 
                    nIDPoblacionFB = Convert.ToInt64(oSetPoblaciones["ID_POBLACIONES"]);
                    nIDProvinciaFB = Convert.ToInt64(oSetPoblaciones["ID_PROVINCIA"]);
                    ni++;
                }
                if (oSetPoblaciones["MUNICIPIO"].ToString().Trim()==cCity.Trim() || oSetPoblaciones["POBLACION"].ToString().Trim() == cCity.Trim())
                {
                    nIDPoblacionFB = Convert.ToInt64(oSetPoblaciones["ID_POBLACIONES"]);
                    nIDProvinciaFB =Convert.ToInt64(oSetPoblaciones["ID_PROVINCIA"]);
                    break;
                }
            }

            // A customer counts as already known if the shop id, the email or the tax number
            // matches. When several match, the highest local id wins. An empty email or tax number
            // matches no one.
            cmd = new FbCommand("SELECT FIRST(1) ID_CLIENTES, TO_ID_CLIENTES, E_MAIL FROM CLIENTES WHERE TO_ID_CLIENTES=" + Convert.ToInt64(nIDCliente) + " OR (E_MAIL<>'' AND E_MAIL='" + TextoSql(Cliente.email) + "') OR (CIF_NIF<>'' AND CIF_NIF='" + TextoSql(cTIF) + "') ORDER BY ID_CLIENTES DESC", Conexion);
            // Same two-pass pattern: the first loop learns whether a match exists, and the second
            // reader is then positioned on it.
            FbDataReader oSetCli = cmd.ExecuteReader();
            bool lActualizarCliFB = false;
            while (oSetCli.Read())
            {
                lActualizarCliFB = true;
            }
            oSetCli.Close();
            oSetCli = cmd.ExecuteReader();
            oSetCli.Read();
            if (lActualizarCliFB)
            {
                nIdCliFB = Convert.ToInt64(oSetCli["ID_CLIENTES"]);
                if(nIdCliFB>0)
                {


                    // An existing customer is overwritten with the shop's name, email and website
                    // and with the first address's data, and is linked to the shop customer id.
                    // Its addresses are not touched in this branch.
                    FbCommand cmdFB = new FbCommand("UPDATE CLIENTES SET NOMBRECOMERCIAL='" + TextoSql(Cliente.firstname + " " + Cliente.lastname) + "', NOMBREFISCAL='" + TextoSql(Cliente.firstname + " " + Cliente.lastname) +  "', TO_ID_CLIENTES=" + Cliente.id.ToString() + ", E_MAIL='" + TextoSql(Cliente.email) +"', WEB='"+TextoSql(Cliente.website)+
                        "', CIF_NIF='"+TextoSql(cTIF)+"', DIRECCION='"+TextoSql(cAddress1 +" "+cAddress2)+"', MOVIL='"+TextoSql(cMovil)+"', TELEFONOS='"+TextoSql(cTelefono)+"', ID_PAISES="+nIDPaisFB.ToString()
                        +", ID_POBLACIONES="+nIDPoblacionFB.ToString()+", ID_PROVINCIA="+ nIDProvinciaFB.ToString() + " WHERE ID_CLIENTES=" + nIdCliFB, Conexion);
                    cmdFB.ExecuteNonQuery();
                    cFicLog.WriteLine("---Se han actualizado los datos del cliente "+Cliente.firstname + " " + Cliente.lastname);                    
                }
            }
            else
            {
                FbDataReader Resultado = RecuperarDetalleInsert(Conexion, "CLIENTES");
                // Defaults come from CLIENTES_DATOSPORDEFECTO for the given branch, and the
                // returned reader is already positioned on its first row.
                oSetDatosDefecto = Datos_Defecto(Conexion, "CLIENTES", nIDDelegacion, 0, 0, 0);

                while (Resultado.Read())
                {
                    valorDato = "vacío";
                    cValor = "";
                    nLongCampo = Resultado["NOMINPUT"].ToString().Trim().Length;
                    cCampo = Resultado["NOMINPUT"].ToString().Trim().Substring(3, nLongCampo - 3);
                    // Each parameter first takes a default from the defaults row when a column
                    // matches its name. The switch then overrides the customer fields, and only a
                    // parameter with neither a case nor a default gets the type placeholder.
                    valorDato = ImportDatos_ValorDatoDefecto(oSetDatosDefecto, cCampo, Resultado["TipoColumna"].ToString());
                    if (!valorDato.Equals("vacío"))
                    {
                        cValor = valorDato;
                    }

                    switch (cCampo)
                    {
                        case "NOMBRECOMERCIAL":
                            cValor = "'" + TextoSql(Cliente.firstname + " " + Cliente.lastname) + "'";
                            break;
                        case "NOMBREFISCAL":
                            cValor = "'" + TextoSql(Cliente.firstname + " " + Cliente.lastname) + "'";
                            break;
                        case "TO_ID_CLIENTES":
                            cValor = Cliente.id.ToString();
                            break;
                        case "E_MAIL":
                            cValor = "'" + TextoSql(Cliente.email) + "'";
                            break;
                        case "WEB":
                            cValor ="'"+ TextoSql(Cliente.website)+"'";
                            break;
                        case "CIF_NIF":
                            cValor = "'" + TextoSql(cTIF)+"'";
                            break;
                        case "DIRECCION":
                            cValor = "'" + TextoSql(cAddress1 + " " + cAddress2)+ "'";
                            break;
                        case "MOVIL":
                            cValor = "'" + TextoSql(cMovil)+"'";
                            break;
                        case "TELEFONOS":
                            cValor = "'" + TextoSql(cTelefono)+"'";
                            break;
                        case "ID_PAISES":
                            cValor = nIDPaisFB.ToString();
                            break;
                        case "ID_POBLACIONES":
                            cValor = nIDPoblacionFB.ToString();
                            break;
                        case "ID_PROVINCIA":
                            cValor = nIDProvinciaFB.ToString();
                            break;
                        default:
                            if (valorDato.Equals("vacío"))
                            {
                                cValor = ImportDatos_MontaValoresInsert(Resultado["TipoColumna"].ToString());
                            }
                            break;
                    }
                    cValores = cValores + cValor + ",";
                }
                cParamInsert = cValores.Substring(0, cValores.Length - 1);
                string cEjeCliente = "EXECUTE PROCEDURE CLIENTES_INSERT (" + cParamInsert + ")";

                FbCommand FB = new FbCommand();
                FB.CommandType = CommandType.StoredProcedure;
                FB.CommandText = cEjeCliente;

                FB.Connection = Conexion;
                try
                {
                    // The new customer's local id is the first value the procedure returns.
                    nIdCliFB = Convert.ToInt64(FB.ExecuteScalar());
                }
                catch (Exception ex)
                {
                    cFicLog.WriteLine("---Error al intentar crear el cliente " + Cliente.firstname + " " + Cliente.lastname + " en la base de datos. " + ex.Message);
                    cFicLog.Close();

                    if (lMensaje)
                    {
                        MessageBox(0, "Ha ocurrido un error al intentar crear el cliente " + Cliente.firstname + " " + Cliente.lastname + ", para más información consulte el fichero de incidencias.", "Atención", 0);
                    }

                    oSetPais.Close();
                    oSetPoblaciones.Close();
                    Conexion.Close();
                    Environment.Exit(0);                    
                }

                //Si se ha dado de alta el cliente se realiza el reocrrido de todas las direcciones del cliente para asociarlas también
                if (nIdCliFB>0 && DireccTO.Count()>0)
                {
                    // Only a newly inserted customer has its addresses imported here. Each shop
                    // address is matched on TO_ID_CLIDIRECCIONES and then inserted or updated.
                    DireccTO.ForEach(id =>
                    {
                        // The lambda shares these outer variables across iterations, so they are
                        // reset for each address to keep one address's ids from carrying over to
                        // the next.
                        nIDCliDireccionFB = 0;
                        nIDPaisFB = 0;
                        nIDProvinciaFB = 0;
                        nIDPoblacionFB = 0;
                        Bukimedia.PrestaSharp.Entities.address WFDirec = DirFactory.Get(id);

                        //Se comprueba si la dirección de la tienda online ya está relacionada con una dirección del cliente en la base de datos
                        string cSqlCliDir = "SELECT ID_CLIDIRECCIONES FROM CLIDIRECCIONES WHERE TO_ID_CLIDIRECCIONES=" + id;
                        cmdCliDirec = new FbCommand(cSqlCliDir, Conexion);
                        oSetCliDirecciones = cmdCliDirec.ExecuteReader();

                        //Se recuepra el id de la dirección de FB ya que si existe se actualiza y si no se realiza la inserción
                        bool lAltaCliDireccion = true;
                        while (oSetCliDirecciones.Read())
                        {
                            nIDCliDireccionFB = Convert.ToInt64(oSetCliDirecciones["ID_CLIDIRECCIONES"]);
                            lAltaCliDireccion = false;
                        }

                        cFicLog.WriteLine("---Id Direccion TO " + id + " lAltaCliDireccion " + lAltaCliDireccion+" "+Cliente.firstname + " " + Cliente.lastname + " en la base de datos. ");
                        
                        //Se recuperan los datos del país de la dirección de envío, y se recoge el ID de FB del país
                        nIDPais = Convert.ToInt64(WFDirec.id_country);

                        // Country and town are resolved again from this address's own country and
                        // postcode, with the same first-or-matching-city rule.
                        Pais = PaisFact.Get(nIDPais);
                        cPais = Pais.iso_code.Trim();

                        //Se recupera el id de FB del país teniendo en cosnideración todos los campos del país(Código de dos letras, nombre del país y demás)
                        cmdPais = new FbCommand("SELECT ID_PAISES FROM PAISES WHERE CODIGO2LETRAS='" + TextoSql(cPais) + "'", Conexion);
                        oSetPais.Close();
                        oSetPais = cmdPais.ExecuteReader();

                        if (oSetPais.Read())
                        {
                            nIDPaisFB = Convert.ToInt64(oSetPais["ID_PAISES"]);
                        }

                        //Se tiene que recuperar las poblaciones teniedo en cuenta que dependiendo del país recibido se cargará con los códigos de pobalciones de un país o otro filtrando por 
                        //código postal la población en caso de que la cantidad de resultados sea superior a 1 se recuperará aquella que tenga el mismo nombre.
                        //En caso de no encontrarla se cargará la cargará la primera de la lista
                        ni = 0;
                         cmdPoblaciones= new FbCommand("SELECT POB.ID_POBLACIONES, POB.ID_PROVINCIA, POB.POBLACION, POB.MUNICIPIO FROM POBLACIONES POB " +
                            "LEFT JOIN PROVINCIA PROV ON (POB.ID_PROVINCIA=PROV.ID_PROVINCIA) " +
                            "WHERE PROV.ID_PAISES=" + nIDPaisFB +
                            " AND POB.CODPOSTAL='" + TextoSql(WFDirec.postcode.Trim()) + "'", Conexion);

                        oSetPoblaciones.Close();
                        oSetPoblaciones = cmdPoblaciones.ExecuteReader();
                        while (oSetPoblaciones.Read())
                        {
                            if (ni == 0)
                            {
                                nIDPoblacionFB = Convert.ToInt64(oSetPoblaciones["ID_POBLACIONES"]);
                                nIDProvinciaFB = Convert.ToInt64(oSetPoblaciones["ID_PROVINCIA"]);
                                ni++;
                            }
                            // The match compares against this address's own city.
                            if (oSetPoblaciones["MUNICIPIO"].ToString().Trim() == WFDirec.city.Trim() || oSetPoblaciones["POBLACION"].ToString().Trim() == WFDirec.city.Trim())
                            {
                                nIDPoblacionFB = Convert.ToInt64(oSetPoblaciones["ID_POBLACIONES"]);
                                nIDProvinciaFB = Convert.ToInt64(oSetPoblaciones["ID_PROVINCIA"]);
                                break;
                            }
                        }
                        if (lAltaCliDireccion)
                        {
                            //Se recuperan los campos de la tabla Clidirecciones directamente de los procedures y así no serán necesarios actualizaciones que sí se tengan que revisar macros
                            FbDataReader ResultadoCliDir = RecuperarDetalleInsert(Conexion, "CLIDIRECCIONES");

                            //Se recuperan los datos por defecto de la dirección para el cliente dado de alta
                            oSetDatosDefecto = Datos_Defecto(Conexion, "CLIDIRECCIONES", 0, nIdCliFB, 0, 0);

                            // For CLIDIRECCIONES, Datos_Defecto reads its nIdArticulo parameter,
                            // so the new customer id goes in that slot and the call becomes
                            // CLIDIRECCIONES_DATOSPORDEFECTO with the customer id.
                            cParamInsert = "";
                            // Same build as the customer insert: one value per parameter, in
                            // declaration order.
                            while (ResultadoCliDir.Read())
                            {
                                valorDato = "vacío";
                                cValor = "";
                                //Separamos el campo para saber a qué campo hacemos referencia
                                nLongCampo = ResultadoCliDir["NOMINPUT"].ToString().Trim().Length;
                                cCampo = ResultadoCliDir["NOMINPUT"].ToString().Trim().Substring(3, nLongCampo - 3);

                                //Se recupera el valor por defecto en caso de que el mismo exista
                                valorDato = ImportDatos_ValorDatoDefecto(oSetDatosDefecto, cCampo, ResultadoCliDir["TipoColumna"].ToString());

                                if (!valorDato.Equals("vacío"))
                                {
                                    cValor = valorDato;
                                }

                                switch (cCampo)
                                {
                                    case "DENOMINACION":
                                        cValor = "'" + TextoSql(WFDirec.alias) + "'";
                                        break;
                                    case "ID_CLIENTES":
                                        cValor = nIdCliFB.ToString();
                                        break;
                                    case "TO_ID_CLIDIRECCIONES":
                                        cValor = id.ToString();
                                        break;
                                    case "CIF_NIF":
                                        cValor = "'" + TextoSql(WFDirec.vat_number) + "'";
                                        break;
                                    case "DIRECCION":
                                        cValor = "'" + TextoSql(WFDirec.address1 + " " + WFDirec.address2) + "'";
                                        break;
                                    case "MOVIL":
                                        cValor = "'" + TextoSql(WFDirec.phone_mobile) + "'";
                                        break;
                                    case "TELEFONOS":
                                        cValor = "'" + TextoSql(WFDirec.phone) + "'";
                                        break;
                                    case "ID_PAISES":
                                        cValor = nIDPaisFB.ToString();
                                        break;
                                    case "ID_POBLACIONES":
                                        cValor = nIDPoblacionFB.ToString();
                                        break;
                                    case "ID_PROVINCIA":
                                        cValor = nIDProvinciaFB.ToString();
                                        break;
                                        //La observación de la dirección reúne la empresa, el nombre, los apellidos y el DNI de la dirección
                                    case "OBSERVACIONES":
                                        cValor = "'" + TextoSql(WFDirec.company + " " + WFDirec.firstname + " " + WFDirec.lastname + " " + WFDirec.dni) + "'";
                                        break;
                                    default:
                                        //Si no hay valor por defecto se carga dependiendo del tipo de dato con 0, null o vacío
                                        if (valorDato.Equals("vacío"))
                                        {
                                            cValor = ImportDatos_MontaValoresInsert(ResultadoCliDir["TipoColumna"].ToString());
                                        }
                                        break;
                                }
                                cParamInsert = cParamInsert + cValor + ",";
                            }
                            //Se quita la última coma con el subtring y se ejecuta el procedimiento de inserción
                            cParamInsert = cParamInsert.Substring(0, cParamInsert.Length - 1);

                            string cEjeCliDir = "EXECUTE PROCEDURE CLIDIRECCIONES_INSERT (" + cParamInsert + ")";

                            FbCommand FBDir = new FbCommand();
                            FBDir.CommandType = CommandType.StoredProcedure;
                            FBDir.CommandText = cEjeCliDir;
                            FBDir.Connection = Conexion;
                            try
                            {
                                nIDCliDireccionFB = Convert.ToInt64(FBDir.ExecuteScalar());
                            }
                            catch (Exception ex)
                            {
                                cFicLog.WriteLine("---Error al intentar crear la dirección del cliente " + Cliente.firstname + " " + Cliente.lastname + " en la base de datos. " + ex.Message);
                                cFicLog.Close();
                                if (lMensaje)
                                {
                                    MessageBox(0, "Ha ocurrido un error al intentar crear la dirección del cliente " + Cliente.firstname + " " + Cliente.lastname + ", para más información consulte el fichero de incidencias.", "Atención", 0);
                                }
                                oSetPais.Close();
                                oSetPoblaciones.Close();
                                Conexion.Close();
                                Environment.Exit(0);
                            }
                        }
                        else
                        {
                            // A linked address is updated in place, with email and website taken
                            // from the customer.
                            if (nIDCliDireccionFB > 0)
                            {
                                //Si la relación ya existe se actualizan los datos de la dirección
                                FbCommand cmdFBUpdateDir = new FbCommand("UPDATE CLIDIRECCIONES SET DENOMINACION='" + TextoSql(WFDirec.alias) + "', E_MAIL='" + TextoSql(Cliente.email) + "', WEB='" + TextoSql(Cliente.website) +
                                    "', CIF_NIF='" + TextoSql(WFDirec.vat_number) + "', DIRECCION='" + TextoSql(WFDirec.address1 + " " + WFDirec.address2) + "', MOVIL='" + TextoSql(WFDirec.phone_mobile) + "', TELEFONOS='" + TextoSql(WFDirec.phone) + "', ID_PAISES=" + nIDPaisFB.ToString()
                                    + ", ID_POBLACIONES=" + nIDPoblacionFB.ToString() + ", ID_PROVINCIA=" + nIDProvinciaFB.ToString() + " WHERE ID_CLIDIRECCIONES=" + nIDCliDireccionFB, Conexion);
                                cmdFBUpdateDir.ExecuteNonQuery();
                                cFicLog.WriteLine("---Se han actualizado los datos de la dirección del cliente " + Cliente.firstname + " " + Cliente.lastname);
                            }
                        }
                    });
                }
                oSetPais.Close();
                oSetPoblaciones.Close();
            }
            return nIdCliFB;
        }

        
        /// <summary>
        /// Returns column pairings for a table name. For CLIENTES the list has one entry pairing an
        /// empty local column with the shop field firstname; for any other name it is empty.
        /// </summary>
        public static List<DatosCampos> CorrespondenciasCampos(string cTabla)
        {
            List<DatosCampos> CamposCorrespondientes = new List<DatosCampos>();
            if (cTabla=="CLIENTES")
            {
                CamposCorrespondientes.Add(new DatosCampos
                {
                    CamposFB = "",
                    CamposTO = "firstname"
                });
            }
            return CamposCorrespondientes;
        }
        /// <summary>
        /// Returns an open reader over the parameters of the stored procedure named after the table
        /// plus _INSERT (PEDIDOS gives PEDIDOS_INSERT), ordered by parameter number. Each row
        /// carries NOMINPUT, the trimmed parameter name, and TipoColumna, a type code that the CASE
        /// derives from the field type: N, F, T, L, C, or B followed by the blob sub-type. The
        /// caller reads it to the end and closes it. The table name is placed directly into the SQL
        /// text.
        /// </summary>
        public static FbDataReader RecuperarDetalleInsert(FbConnection Conexion, string cTabla)
        {
            FbCommand cmd = new FbCommand("SELECT " +
                "rdb$procedure_parameters.rdb$procedure_name, TRIM(rdb$procedure_parameters.rdb$parameter_name) as NOMINPUT, " +
                "rdb$procedures.rdb$procedure_inputs as NINPUTS, TRIM(rdb$fields.rdb$field_name) as NOMCAMPO, ABS(rdb$fields.rdb$FIELD_SCALE) AS ESCALA, " +
                "CASE rdb$fields.rdb$field_type WHEN   7 THEN 'N' WHEN   8 THEN 'N' WHEN  10 THEN 'N' WHEN  12 THEN 'F' WHEN  13 THEN 'T' WHEN  14 THEN " +
                " CASE rdb$fields.rdb$field_name     WHEN 'D_BOOLEAN' THEN 'L' ELSE 'C' END WHEN  16 THEN 'N' WHEN  35 THEN 'F' WHEN  37 THEN 'C' WHEN  40 THEN 'C' " +
                "WHEN 261 THEN 'B' || rdb$fields.RDB$FIELD_SUB_TYPE ELSE 'C' END AS TipoColumna " +
                "FROM rdb$procedure_parameters INNER JOIN rdb$procedures  ON rdb$procedures.rdb$procedure_name = rdb$procedure_parameters.rdb$procedure_name " +
                "INNER JOIN rdb$fields  ON rdb$fields.rdb$field_name = rdb$procedure_parameters.rdb$field_source " +
                "WHERE rdb$procedure_parameters.RDB$PARAMETER_TYPE = 0 AND rdb$procedures.RDB$PROCEDURE_NAME='" + cTabla + "_INSERT' " +
                "ORDER BY rdb$procedure_parameters.rdb$parameter_number", Conexion);
            FbDataReader Resultado = cmd.ExecuteReader();
            return Resultado;
        }
        
        /// <summary>
        /// Función que recupera los datos generales que utilizaremos para realizar los procesos de importación de pedido o de exportación de articulos
        /// </summary>

        public static void Datos_Generales(FbConnection Conexion, ref int nIDEmpleado, ref string BaseUrl, ref string Account, ref int nIDDepartamento,
            ref int nIDDelegacion, ref int nIDSerie, ref long nIDTiendaOnline, ref long nIDIdioma, ref long nIDCategoriaHome, string cCodEmpleado, FbDataReader oSetContadores)
        {

            // Resolves the employee from the ini code when one is given, or from the id already in
            // nIDEmpleado. It then derives the department, the branch and the department's series,
            // and copies the shop URL, key, shop, language and home category from the open
            // CONFIGURACION row. An unknown employee code ends the process after a dialog; the id
            // path reads its row without checking that one exists.
            FbDataReader oSetEmplTemp;
            FbCommand cmdTemp;

            //Si recibimos como parámetro desde el txt de configuración el código de empleado se comprueba que el código recibido sea correcto y se asigna el id de empleado
            if (!cCodEmpleado.Equals(""))
            {
                cmdTemp = new FbCommand("SELECT ID_DELEGACIONES, ID_DEPARTAMENTOS, ID_EMPLEADOS FROM EMPLEADOS WHERE CODIGO_EMPLE = '" + TextoSql(cCodEmpleado.TrimEnd()) + "'", Conexion);
                oSetEmplTemp = cmdTemp.ExecuteReader();
                if(oSetEmplTemp.Read())
                { 
                    nIDEmpleado = Convert.ToInt32(oSetEmplTemp["ID_EMPLEADOS"]);
                }
                else
                {                    
                    // The dialog appends the SQL text and the reader's HasRows value to the
                    // message, and it is shown whatever mode Main uses for other errors.
                    MessageBox(0, "No se ha localizado el código de empleado indicado en el fichero 'TO_Configuracion.ini' para trabajar con la tienda online." + "_" + cmdTemp.CommandText+ "_" + oSetEmplTemp.HasRows, "Atención", 0);
                    Conexion.Close();
                    Environment.Exit(0);
                }

            }
            else
            {
                cmdTemp = new FbCommand("SELECT ID_DELEGACIONES, ID_DEPARTAMENTOS FROM EMPLEADOS WHERE ID_EMPLEADOS = " + nIDEmpleado, Conexion);
                oSetEmplTemp = cmdTemp.ExecuteReader();
                oSetEmplTemp.Read();
            }

            //Se recupera la serie del departamento del empleado
            FbCommand cmdP = new FbCommand("SELECT ID_SERIES_SUB2 FROM DEPARTAMENTOS WHERE ID_DEPARTAMENTOS = " + Convert.ToInt32(oSetEmplTemp["ID_DEPARTAMENTOS"]), Conexion);
            // The series is the department's ID_SERIES_SUB2, read from its single department row.
            FbDataReader oSetDept = cmdP.ExecuteReader();
            oSetDept.Read();

            //Se recupera el base URL que es el api de prestashop
            BaseUrl = oSetContadores["TO_BASEURL"].ToString() + "/api";

            //Se recupera la key de acceso a la tienda online
            Account = oSetContadores["TO_CUENTA"].ToString();

            //Se recupera el departamento del empleado
            nIDDepartamento = Convert.ToInt32(oSetEmplTemp["ID_DEPARTAMENTOS"]);

            //Se recupera la delegación del empleado
            nIDDelegacion = Convert.ToInt32(oSetEmplTemp["ID_DELEGACIONES"]);

            //Se recupera la serie del departamento
            nIDSerie = Convert.ToInt32(oSetDept["ID_SERIES_SUB2"]);

            //Se recupera el id de tienda online del programa
            nIDTiendaOnline = Convert.ToInt32(oSetContadores["TO_ID_TIENDA"]);

            //Se recupera el id de idioma de la tienda online del programa
            nIDIdioma = Convert.ToInt32(oSetContadores["TO_ID_IDIOMA"]);

            //Se recupera id categoría home de la tienda online del programa
            nIDCategoriaHome= Convert.ToInt32(oSetContadores["TO_ID_CATEGORIA_HOME"]);
            // TO_ID_TIENDA, TO_ID_IDIOMA and TO_ID_CATEGORIA_HOME pass through Convert.ToInt32
            // before widening to long, so a value above Int32.MaxValue throws OverflowException.
            // Both local readers are closed here, while oSetContadores stays open for the caller.
            oSetDept.Close();
            oSetEmplTemp.Close();
        }

        //Datos por defecto del cliente
        public static FbDataReader Datos_Defecto(FbConnection Conexion, string cTabla, int nIDDelegacion, long nIdArticulo, long nIdCliente, long nIdPedido)
        {
            // Runs the defaults procedure for a table and returns its reader, already on the first
            // row, for the caller to close. ARTICULOS calls ARTICULOS_BUSCA_DATOS with the
            // article, customer and order ids. CLIDIRECCIONES passes nIdArticulo as its only
            // argument, and AltaClientes fills that parameter with a customer id. Any other table
            // passes the branch, so CLIENTES with branch 3 gives CLIENTES_DATOSPORDEFECTO(3). The
            // result of Read is not checked, so with an empty result the column reads that follow
            // throw.
            string cParamEvalDato;
            if (cTabla=="ARTICULOS")
            {
                cParamEvalDato = "ARTICULOS_BUSCA_DATOS(" + nIdArticulo + "," + nIdCliente+ ",0,0,'PEDIDOS'," + nIdPedido + ")";
            }

            else if (cTabla=="CLIDIRECCIONES")
            {
                cParamEvalDato = cTabla.TrimEnd() + "_DATOSPORDEFECTO(" + nIdArticulo + ")";
            }
            else
            { 
                cParamEvalDato = cTabla.TrimEnd() + "_DATOSPORDEFECTO(" + nIDDelegacion + ")";
            }

            FbCommand cmdP = new FbCommand();
            cmdP.CommandType = CommandType.StoredProcedure;
            cmdP.CommandText = cParamEvalDato;

            cmdP.Connection = Conexion;
            FbDataReader oSetResul = cmdP.ExecuteReader();
            oSetResul.Read();

            return oSetResul;
        }

        /// <summary>
        /// Maps a type code from RecuperarDetalleInsert to a neutral SQL literal for a parameter
        /// that has no value. C, B1 and unlisted codes such as T give the empty string '', L gives
        /// a single space, N gives 0, and F and B0 give null.
        /// </summary>
        public static String ImportDatos_MontaValoresInsert(string cTipColumna)
        {
            String cValor = "";

            switch (cTipColumna)
            {
                case "C":
                    cValor = "''";
                    break;
                case "L":
                    cValor = "' '";
                    break;
                case "N":
                    cValor = "0";
                    break;
                case "F":
                    cValor = "null";
                    break;
                case "B0":
                    cValor = "null";
                    break;
                case "B1":
                    cValor = "''";
                    break;
                default:
                    cValor = "''";
                    break;
            }

            return cValor;
        }

        /// <summary>
        /// Looks for a default in the defaults row. The first column, in column order, whose
        /// trimmed name contains cNomCampo as a substring is used, so MOVIL matches a column named
        /// O_MOVIL. C, L, B1 and F values are quoted and N values go in bare. Any other type, or no
        /// matching column, returns the "vacío" marker. An F column with an empty default therefore
        /// yields '' rather than the null that ImportDatos_MontaValoresInsert would give, and a T
        /// column always falls back to the placeholder.
        /// </summary>
        public static String ImportDatos_ValorDatoDefecto(FbDataReader oSetResul, String cNomCampo, String cTipo)
        {
            String valorDato = "vacío";
            String cNomCampoFor = "";
            String cValFor = "";
            bool lEncontrado = false;
            int nFila = 0;

            for (nFila = 0; nFila <= oSetResul.FieldCount - 1; nFila++)
            {
                cNomCampoFor = oSetResul.GetName(nFila).Trim();
                if (cNomCampoFor.Contains(cNomCampo))
                {
                    //Valor de la columna
                    cValFor = oSetResul[nFila].ToString().Trim();
                    lEncontrado = true;
                    break;
                }
            }

            //Si lo encuentra carga el valor por defecto y modifica el texto a incluir en el SQL
            if (lEncontrado)
            {
                if (cTipo == "C" || cTipo == "L" || cTipo == "B1" || cTipo == "F")
                {
                    valorDato = "'" + cValFor + "'";
                }
                else if (cTipo == "N")
                {
                    valorDato = cValFor;
                }
            }

            return valorDato;
        }

        //Duplica las comillas simples para incluir el texto como literal en una sentencia SQL
        public static string TextoSql(object oTexto)
        {
            // Convert.ToString turns null into an empty string, and each quote is doubled, so it's
            // becomes it''s, ready to go between quotes in a statement.
            return Convert.ToString(oTexto).Replace("'", "''");
        }
    }
}
