// A small working replacement for the Bukimedia.PrestaSharp shop client, which no registry serves:
// only what TiendaOnLine calls. Each factory speaks to the shop's web service at BaseUrl over HTTP,
// with Account as the key (HTTP Basic user), and sends and reads the entities as XML:
// <prestashop><product><id>1</id><name><language id="1">Mesa</language></name>...</product></prestashop>.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;
using Bukimedia.PrestaSharp.Entities;
using Bukimedia.PrestaSharp.Entities.AuxEntities;

namespace Bukimedia.PrestaSharp
{
    public class PrestaSharpException : Exception
    {
        public HttpStatusCode ResponseHttpStatusCode { get; }

        public PrestaSharpException(string message, HttpStatusCode status, Exception inner) : base(message, inner)
        {
            ResponseHttpStatusCode = status;
        }
    }

    // Entities to and from XML: scalar fields as elements, multilingual fields as <language id="n">
    // children, lists as one element a member, other classes as nested elements.
    internal static class Xml
    {
        public static XElement Write(object entity, string name)
        {
            var element = new XElement(name);
            foreach (var field in entity.GetType().GetFields())
            {
                object value = field.GetValue(entity);
                if (value is List<language> languages)
                    element.Add(new XElement(field.Name, languages.Select(l => new XElement("language", new XAttribute("id", l.id), l.Value))));
                else if (value is IList list)
                    element.Add(new XElement(field.Name, list.Cast<object>().Select(item => Write(item, item.GetType().Name))));
                else if (value != null && field.FieldType.IsClass && field.FieldType != typeof(string))
                    element.Add(Write(value, field.Name));
                else
                    element.Add(new XElement(field.Name, Convert.ToString(value, CultureInfo.InvariantCulture)));
            }
            return element;
        }

        public static object Read(XElement element, Type type)
        {
            object entity = Activator.CreateInstance(type);
            foreach (var field in type.GetFields())
            {
                XElement child = element.Element(field.Name);
                if (child == null)
                    continue;
                if (field.FieldType == typeof(List<language>))
                    field.SetValue(entity, child.Elements("language").Select(l => new language((long)l.Attribute("id"), l.Value)).ToList());
                else if (typeof(IList).IsAssignableFrom(field.FieldType))
                {
                    var list = (IList)Activator.CreateInstance(field.FieldType);
                    Type itemType = field.FieldType.GetGenericArguments()[0];
                    foreach (XElement item in child.Elements())
                        list.Add(Read(item, itemType));
                    field.SetValue(entity, list);
                }
                else if (field.FieldType.IsClass && field.FieldType != typeof(string))
                    field.SetValue(entity, Read(child, field.FieldType));
                else if (field.FieldType == typeof(string))
                    field.SetValue(entity, child.Value);
                else if (child.Value != "")
                    field.SetValue(entity, Convert.ChangeType(child.Value, field.FieldType, CultureInfo.InvariantCulture));
            }
            return entity;
        }

        // The link text of a name: lower case, with every run of other characters as one hyphen.
        public static void AddLinkRewrite(List<language> links, language name)
        {
            string text = new string(name.Value.Normalize(NormalizationForm.FormD).Where(c => CharUnicodeInfo.GetUnicodeCategory(c) != UnicodeCategory.NonSpacingMark).ToArray()).ToLowerInvariant();
            var link = new StringBuilder();
            foreach (char c in text)
                link.Append(char.IsLetterOrDigit(c) ? c.ToString() : link.Length > 0 && link[link.Length - 1] != '-' ? "-" : "");
            links.RemoveAll(l => l.id == name.id);
            links.Add(new language(name.id, link.ToString().TrimEnd('-')));
        }
    }
}

namespace Bukimedia.PrestaSharp.Factories
{
    public abstract class RestFactory
    {
        protected readonly string BaseUrl, Account, Password;

        protected RestFactory(string baseUrl, string account, string password)
        {
            BaseUrl = baseUrl.TrimEnd('/');
            Account = account;
            Password = password;
        }

        protected XElement Send(string method, string path, XElement body = null, string file = null)
        {
            using (var client = new WebClient { Encoding = Encoding.UTF8 })
            {
                client.Headers[HttpRequestHeader.Authorization] = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(Account + ":" + Password));
                try
                {
                    string answer;
                    if (file != null)
                        answer = Encoding.UTF8.GetString(client.UploadFile(BaseUrl + path, method, file));
                    else if (body != null)
                        answer = client.UploadString(BaseUrl + path, method, new XElement("prestashop", body).ToString());
                    else if (method == "GET")
                        answer = client.DownloadString(BaseUrl + path);
                    else
                        answer = client.UploadString(BaseUrl + path, method, "");
                    return answer.Trim() == "" ? null : XElement.Parse(answer);
                }
                catch (WebException ex)
                {
                    var status = ex.Response is HttpWebResponse response ? response.StatusCode : 0;
                    throw new PrestaSharpException("La tienda online respondió: " + ex.Message, status, ex);
                }
            }
        }
    }

    public class RestFactory<T> : RestFactory where T : new()
    {
        private readonly string resource, element;

        protected RestFactory(string baseUrl, string account, string password, string resource) : base(baseUrl, account, password)
        {
            this.resource = resource;
            element = typeof(T).Name;
        }

        public T Get(long id) => (T)Xml.Read(Send("GET", "/" + resource + "/" + id).Element(element), typeof(T));

        public List<T> GetAll() => Send("GET", "/" + resource + "?display=full").Element(resource).Elements(element).Select(e => (T)Xml.Read(e, typeof(T))).ToList();

        public List<long> GetIds() => GetIdsByFilter(new Dictionary<string, string>(), null);

        // Filter values in square brackets match exactly; ">[n]" gives the greater ids. The sort is
        // field_ASC or field_DESC.
        public List<long> GetIdsByFilter(Dictionary<string, string> filter, string sort)
        {
            var query = filter.Select(f => "filter[" + f.Key + "]=" + Uri.EscapeDataString(f.Value)).ToList();
            if (sort != null)
                query.Add("sort=" + Uri.EscapeDataString("[" + sort + "]"));
            return Send("GET", "/" + resource + "?" + string.Join("&", query)).Element(resource).Elements(element).Select(e => (long)e.Attribute("id")).ToList();
        }

        public T Add(T entity) => (T)Xml.Read(Send("POST", "/" + resource, Xml.Write(entity, element)).Element(element), typeof(T));

        public void Update(T entity) => Send("PUT", "/" + resource + "/" + typeof(T).GetField("id").GetValue(entity), Xml.Write(entity, element));

        public void Delete(long id) => Send("DELETE", "/" + resource + "/" + id);
    }

    public class OrderFactory : RestFactory<order> { public OrderFactory(string b, string a, string p) : base(b, a, p, "orders") { } }
    public class CustomerFactory : RestFactory<customer> { public CustomerFactory(string b, string a, string p) : base(b, a, p, "customers") { } }
    public class AddressFactory : RestFactory<address> { public AddressFactory(string b, string a, string p) : base(b, a, p, "addresses") { } }
    public class CountryFactory : RestFactory<country> { public CountryFactory(string b, string a, string p) : base(b, a, p, "countries") { } }
    public class CarrierFactory : RestFactory<carrier> { public CarrierFactory(string b, string a, string p) : base(b, a, p, "carriers") { } }
    public class ProductFactory : RestFactory<product> { public ProductFactory(string b, string a, string p) : base(b, a, p, "products") { } }
    public class CategoryFactory : RestFactory<Entities.category> { public CategoryFactory(string b, string a, string p) : base(b, a, p, "categories") { } }
    public class ManufacturerFactory : RestFactory<manufacturer> { public ManufacturerFactory(string b, string a, string p) : base(b, a, p, "manufacturers") { } }
    public class SpecificPriceFactory : RestFactory<specific_price> { public SpecificPriceFactory(string b, string a, string p) : base(b, a, p, "specific_prices") { } }
    public class StockAvailableFactory : RestFactory<stock_available> { public StockAvailableFactory(string b, string a, string p) : base(b, a, p, "stock_availables") { } }

    // A product's images: uploaded as a file, listed as declinations, deleted by id.
    public class ImageFactory : RestFactory
    {
        public ImageFactory(string baseUrl, string account, string password) : base(baseUrl, account, password) { }

        public void AddProductImage(long productId, string file) => Send("POST", "/images/products/" + productId, file: file);

        public List<Entities.FilterEntities.declination> GetProductImages(long productId) =>
            Send("GET", "/images/products/" + productId).Element("image").Elements("declination").Select(d => new Entities.FilterEntities.declination { id = (long)d.Attribute("id") }).ToList();

        public void DeleteProductImage(long productId, long imageId) => Send("DELETE", "/images/products/" + productId + "/" + imageId);
    }
}

namespace Bukimedia.PrestaSharp.Entities.AuxEntities
{
    public class language
    {
        public long id;
        public string Value;
        public language() { }
        public language(long id, string value) { this.id = id; Value = value; }
    }

    public class category
    {
        public long id;
        public category() { }
        public category(long id) { this.id = id; }
    }
}

namespace Bukimedia.PrestaSharp.Entities.FilterEntities
{
    public class declination
    {
        public long id;
    }
}

namespace Bukimedia.PrestaSharp.Entities
{
    public class order_row
    {
        public long id, product_id, product_quantity;
        public string product_name = "";
        public decimal product_price;
    }

    /// <summary>
    /// Like product, this holds only a part of the library's order fields.
    /// </summary>
    public class order
    {
        public long id, id_customer, id_carrier, id_address_delivery;
        public string payment = "", reference = "", date_add = "";
        public decimal carrier_tax_rate, total_shipping_tax_excl;
        public OrderAssociations associations = new OrderAssociations();
        public class OrderAssociations { public List<order_row> order_rows = new List<order_row>(); }
    }

    public class customer
    {
        public long id;
        public string email = "", firstname = "", lastname = "", website = "";
    }

    public class address
    {
        public long id, id_customer, id_country;
        public string alias = "", company = "", firstname = "", lastname = "", dni = "", vat_number = "",
            address1 = "", address2 = "", postcode = "", city = "", phone = "", phone_mobile = "";
    }

    public class country
    {
        public long id;
        public string iso_code = "";
    }

    public class carrier
    {
        public long id, id_tax_rules_group;
        public string name = "";
        public int active;
    }

    /// <summary>
    /// Carries only some of the library's product fields, which include many more (such as ean13 or
    /// id_supplier). Xml.Read skips the other elements of an answer, so Update sends back only
    /// these.
    /// </summary>
    public class product
    {
        public long id, id_manufacturer, id_tax_rules_group, id_category_default, id_shop_default, id_default_image;
        public string reference = "", visibility = "", date_add = "", date_upd = "";
        public int active, minimal_quantity, show_price, available_for_order, advanced_stock_management, is_virtual, on_sale;
        public decimal width, height, weight, price;
        public List<language> name = new List<language>(), description = new List<language>(), link_rewrite = new List<language>();
        public ProductAssociations associations = new ProductAssociations();
        public class ProductAssociations { public List<AuxEntities.category> categories = new List<AuxEntities.category>(); }
        public void AddLinkRewrite(language name) => Xml.AddLinkRewrite(link_rewrite, name);
    }

    public class category
    {
        public long id, id_parent, id_shop_default;
        public int active;
        public string date_add = "", date_upd = "";
        public List<language> name = new List<language>(), description = new List<language>(), link_rewrite = new List<language>(),
            meta_title = new List<language>(), meta_description = new List<language>(), meta_keywords = new List<language>();
        public void AddLinkRewrite(language name) => Xml.AddLinkRewrite(link_rewrite, name);
    }

    public class manufacturer
    {
        public long id;
        public string name = "", date_add = "", date_upd = "";
        public int active;
        public List<language> description = new List<language>(), short_description = new List<language>(),
            meta_title = new List<language>(), meta_description = new List<language>(), meta_keywords = new List<language>();
    }

    public class specific_price
    {
        public long id, id_product, id_cart, id_shop, id_shop_group, id_country, id_group, id_currency, id_specific_price_rule, id_customer, id_product_attribute;
        public decimal reduction, price;
        public int from_quantity, reduction_tax;
        public string reduction_type = "", from = "", to = "";
    }

    public class stock_available
    {
        public long id, id_product, id_product_attribute;
        public int quantity, out_of_stock;
    }
}
