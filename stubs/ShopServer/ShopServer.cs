// A small working replacement for the online shop's web service, which can't be had here:
//   mono ShopServer.exe <port> <key>
// serves http://127.0.0.1:<port>/api/ in memory. It keeps what is added per resource and gives it
// back as XML; a request whose key (HTTP Basic user or ws_key) is not <key> answers 401, an unknown
// resource or id 404. Filters: filter[field]=[value] matches exactly without regard to case (on a
// multilingual field, any language's value), filter[id]=>[n] gives the greater ids; sort=[field_ASC]
// or [field_DESC]; display=full gives whole entities. A multilingual field sent with two values for
// one language keeps the last. A new product gets its stock row; images are uploaded (multipart),
// listed, served and deleted per product.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;

static class ShopServer
{
    static readonly Dictionary<string, string> Resources = new Dictionary<string, string>
    {
        ["orders"] = "order", ["customers"] = "customer", ["addresses"] = "address", ["countries"] = "country",
        ["carriers"] = "carrier", ["products"] = "product", ["categories"] = "category", ["manufacturers"] = "manufacturer",
        ["specific_prices"] = "specific_price", ["stock_availables"] = "stock_available",
    };
    static readonly Dictionary<string, SortedDictionary<long, XElement>> Data = Resources.Keys.ToDictionary(r => r, r => new SortedDictionary<long, XElement>());
    static readonly Dictionary<long, SortedDictionary<long, byte[]>> Images = new Dictionary<long, SortedDictionary<long, byte[]>>();
    static long lastImage;
    static string key;

    static void Main(string[] args)
    {
        key = args[1];
        var listener = new HttpListener();
        listener.Prefixes.Add("http://127.0.0.1:" + args[0] + "/");
        listener.Start();
        Console.WriteLine("Tienda en http://127.0.0.1:" + args[0] + "/api");
        while (true)
        {
            HttpListenerContext context = listener.GetContext();
            int status;
            object answer = null;
            try
            {
                status = Handle(context.Request, ref answer);
            }
            catch (Exception ex)
            {
                status = 400;
                answer = new XElement("error", ex.Message);
            }
            Console.WriteLine(context.Request.HttpMethod + " " + context.Request.RawUrl + " " + status);
            context.Response.StatusCode = status;
            if (status == 401)
                context.Response.AddHeader("WWW-Authenticate", "Basic realm=\"Tienda\"");
            byte[] body = answer as byte[] ?? Encoding.UTF8.GetBytes(answer == null ? "" : new XElement("prestashop", answer).ToString());
            context.Response.ContentType = answer is byte[] ? "image/jpeg" : "text/xml; charset=utf-8";
            context.Response.OutputStream.Write(body, 0, body.Length);
            context.Response.Close();
        }
    }

    static int Handle(HttpListenerRequest request, ref object answer)
    {
        string auth = request.Headers["Authorization"] ?? "";
        string user = auth.StartsWith("Basic ") ? Encoding.UTF8.GetString(Convert.FromBase64String(auth.Substring(6))).Split(':')[0] : request.QueryString["ws_key"];
        if (user != key)
            return 401;
        string[] path = request.Url.AbsolutePath.Trim('/').Split('/');
        if (path[0] != "api" || path.Length < 2)
            return 404;
        if (path[1] == "images" && path.Length >= 4 && path[2] == "products")
            return Image(request, long.Parse(path[3]), path.Length > 4 ? long.Parse(path[4]) : 0, ref answer);
        if (!Resources.TryGetValue(path[1], out string element))
            return 404;
        SortedDictionary<long, XElement> items = Data[path[1]];
        long id = path.Length > 2 ? long.Parse(path[2]) : 0;
        if (id != 0 && !items.ContainsKey(id))
            return 404;
        switch (request.HttpMethod)
        {
            case "GET":
                // Only display=full is understood here. The PrestaShop web service also accepts a
                // bracketed field list, which this stub treats like no display, and a limit, which
                // it ignores.
                answer = id != 0 ? new XElement(items[id]) : new XElement(path[1], List(items, request.QueryString).Select(e =>
                    request.QueryString["display"] == "full" ? new XElement(e) : new XElement(element, new XAttribute("id", (long)e.Element("id")))));
                return 200;
            case "POST":
            case "PUT":
                if (request.HttpMethod == "POST" ? id != 0 : id == 0)
                    return 405;
                // Nothing in the entity is checked, and any XML under the element is stored as
                // sent. The PrestaShop web service instead rejects an entity that lacks a required
                // field or holds an invalid value.
                XElement entity = XElement.Load(request.InputStream).Element(element);
                if (id == 0)
                    id = items.Keys.DefaultIfEmpty(0).Max() + 1;
                answer = Store(path[1], id, entity);
                if (request.HttpMethod == "POST" && element == "product")
                    Store("stock_availables", Data["stock_availables"].Keys.DefaultIfEmpty(0).Max() + 1, new XElement("stock_available",
                        new XElement("id_product", id), new XElement("id_product_attribute", 0), new XElement("quantity", 0), new XElement("out_of_stock", 2)));
                return request.HttpMethod == "POST" ? 201 : 200;
            case "DELETE":
                // Deleting a product here leaves its stock row and its images, which the
                // PrestaShop web service deletes along with the product.
                items.Remove(id);
                return id != 0 ? 200 : 405;
        }
        return 405;
    }

    static XElement Store(string resource, long id, XElement entity)
    {
        entity.SetElementValue("id", id);
        foreach (XElement field in entity.Elements().Where(f => f.Elements("language").Any()).ToList())
            field.ReplaceNodes(field.Elements("language").GroupBy(l => (string)l.Attribute("id")).Select(g => g.Last()).ToList());
        Data[resource][id] = entity;
        return new XElement(entity);
    }

    // The entities that every filter[field]=value selects, sorted by sort=[field_ASC|DESC].
    static IEnumerable<XElement> List(SortedDictionary<long, XElement> items, System.Collections.Specialized.NameValueCollection query)
    {
        IEnumerable<XElement> list = items.Values;
        foreach (string name in query.AllKeys.Where(k => k != null && k.StartsWith("filter[") && k.EndsWith("]")))
        {
            string field = name.Substring(7, name.Length - 8);
            string value = query[name];
            if (value.StartsWith(">[") && value.EndsWith("]"))
                list = list.Where(e => decimal.Parse(Text(e, field).First(), CultureInfo.InvariantCulture) > decimal.Parse(value.Substring(2, value.Length - 3), CultureInfo.InvariantCulture)).ToList();
            else
            {
                string wanted = value.StartsWith("[") && value.EndsWith("]") ? value.Substring(1, value.Length - 2) : value;
                list = list.Where(e => Text(e, field).Any(t => string.Equals(t, wanted, StringComparison.OrdinalIgnoreCase))).ToList();
            }
        }
        string sort = (query["sort"] ?? "").Trim('[', ']');
        if (sort.Contains("_"))
        {
            string field = sort.Substring(0, sort.LastIndexOf('_'));
            Func<XElement, object> by = e => decimal.TryParse(Text(e, field).FirstOrDefault(), NumberStyles.Number, CultureInfo.InvariantCulture, out decimal n) ? (object)n : Text(e, field).FirstOrDefault();
            list = sort.EndsWith("_DESC") ? list.OrderByDescending(by).ToList() : list.OrderBy(by).ToList();
        }
        return list;
    }

    // A field's value, or each language's value of a multilingual field.
    static IEnumerable<string> Text(XElement entity, string field)
    {
        XElement value = entity.Element(field);
        if (value == null)
            return new[] { "" };
        return value.Elements("language").Any() ? value.Elements("language").Select(l => l.Value) : new[] { value.Value };
    }

    static int Image(HttpListenerRequest request, long product, long image, ref object answer)
    {
        if (!Data["products"].ContainsKey(product))
            return 404;
        if (!Images.TryGetValue(product, out SortedDictionary<long, byte[]> images))
            Images[product] = images = new SortedDictionary<long, byte[]>();
        if (image != 0 && !images.ContainsKey(image))
            return 404;
        switch (request.HttpMethod)
        {
            case "GET" when image != 0:
                answer = images[image];
                return 200;
            case "GET":
                answer = new XElement("image", new XAttribute("id", product), images.Keys.Select(i => new XElement("declination", new XAttribute("id", i))));
                return 200;
            case "POST":
                var upload = new MemoryStream();
                request.InputStream.CopyTo(upload);
                images[++lastImage] = FilePart(upload.ToArray(), Encoding.ASCII.GetBytes("\r\n--" + request.ContentType.Split('=').Last().Trim('"')));
                answer = new XElement("image", new XElement("id", lastImage), new XElement("id_product", product));
                return 201;
            case "DELETE":
                images.Remove(image);
                return image != 0 ? 200 : 405;
        }
        return 405;
    }

    // The file of a multipart/form-data upload: from the end of its part's headers to the boundary.
    static byte[] FilePart(byte[] body, byte[] boundary)
    {
        int start = Find(body, Encoding.ASCII.GetBytes("\r\n\r\n"), 0) + 4;
        return body.Skip(start).Take(Find(body, boundary, start) - start).ToArray();
    }

    static int Find(byte[] data, byte[] part, int from)
    {
        for (int i = from; i <= data.Length - part.Length; i++)
            if (data.Skip(i).Take(part.Length).SequenceEqual(part))
                return i;
        return data.Length;
    }
}
