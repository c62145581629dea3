// Stand-in for SharePoint's server object model (Microsoft.SharePoint): a site collection read from the
// content file (site.xml beside this assembly, or the file that ContentFile names), with the members that
// the web parts call.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Microsoft.SharePoint.Administration;

namespace Microsoft.SharePoint
{
    public class SPSite : IDisposable
    {
        /// <summary>The content file that every site opens; the host sets it from its setting.</summary>
        public static string ContentFile = Path.Combine(Path.GetDirectoryName(typeof(SPSite).Assembly.Location), "site.xml");

        private readonly XElement root;

        public SPSite(string requestUrl)
        {
            root = XDocument.Load(ContentFile).Root;
        }

        public SPWeb RootWeb { get { return OpenWeb(""); } }

        public SPWebApplication WebApplication { get { return new SPWebApplication(); } }

        /// <summary>The site collection's URL on its server; the content file holds the one at the root.</summary>
        public string ServerRelativeUrl { get { return "/"; } }

        /// <summary>Opens the web at a path relative to the site collection; "" and "/" are the root.</summary>
        public SPWeb OpenWeb(string relativeUrl)
        {
            string url = (relativeUrl ?? "").Trim('/');
            XElement web = root.Elements("web").FirstOrDefault(w => string.Equals((string)w.Attribute("url"), url, StringComparison.OrdinalIgnoreCase));
            if (web == null)
            {
                throw new FileNotFoundException("There is no Web named \"/" + url + "\".");
            }
            return new SPWeb(web);
        }

        /// <summary>The content file is read whole when the site opens, so there is nothing to release.</summary>
        public void Dispose()
        {
        }
    }

    public class SPWeb : IDisposable
    {
        public SPWeb(XElement web)
        {
            Title = (string)web.Attribute("title");
            Lists = new SPListCollection(web.Elements("list").Select(l => new SPList(l)).ToList());
        }

        public string Title { get; private set; }

        public SPListCollection Lists { get; private set; }

        public void Dispose()
        {
        }
    }

    public class SPListCollection
    {
        private readonly IList<SPList> lists;

        public SPListCollection(IList<SPList> lists)
        {
            this.lists = lists;
        }

        public SPList this[string title]
        {
            get { return Find(l => string.Equals(l.Title, title, StringComparison.OrdinalIgnoreCase), title); }
        }

        public SPList this[Guid id]
        {
            get { return Find(l => l.ID == id, id.ToString()); }
        }

        private SPList Find(Func<SPList, bool> match, string name)
        {
            SPList list = lists.FirstOrDefault(match);
            if (list == null)
            {
                throw new ArgumentException("List '" + name + "' does not exist at this site.");
            }
            return list;
        }
    }

    public class SPList
    {
        private readonly List<SPListItem> items;

        public SPList(XElement list)
        {
            Title = (string)list.Attribute("title");
            ID = new Guid((string)list.Attribute("id"));
            Fields = new SPFieldCollection(((string)list.Attribute("fields")).Split(',').Select(f => new SPField(f)).ToList());
            items = list.Elements("item").Select(i => new SPListItem(this, i)).ToList();
        }

        public string Title { get; private set; }

        public Guid ID { get; private set; }

        public SPFieldCollection Fields { get; private set; }

        public SPListItemCollection Items { get { return new SPListItemCollection(items); } }

        /// <summary>Runs a CAML query: a Where of Eq on one field, and an OrderBy on one field.</summary>
        public SPListItemCollection GetItems(SPQuery query)
        {
            XElement caml = XElement.Parse("<Query>" + query.Query + "</Query>");
            IEnumerable<SPListItem> result = items;
            foreach (XElement eq in caml.Elements("Where").Elements("Eq"))
            {
                string field = (string)eq.Element("FieldRef").Attribute("Name");
                string value = (string)eq.Element("Value");
                result = result.Where(i => Convert.ToString(i[field]) == value);
            }
            foreach (XElement order in caml.Elements("OrderBy").Elements("FieldRef"))
            {
                string field = (string)order.Attribute("Name");
                result = result.OrderBy(i => Convert.ToString(i[field]), StringComparer.OrdinalIgnoreCase);
            }
            return new SPListItemCollection(result.ToList());
        }
    }

    public class SPField
    {
        public SPField(string title)
        {
            Title = title;
        }

        public string Title { get; private set; }
    }

    public class SPFieldCollection : ReadOnlyCollection<SPField>
    {
        public SPFieldCollection(IList<SPField> fields) : base(fields) { }
    }

    public class SPListItem
    {
        private readonly SPList list;
        private readonly XElement item;

        public SPListItem(SPList list, XElement item)
        {
            this.list = list;
            this.item = item;
        }

        public int ID { get { return (int)item.Attribute("ID"); } }

        public string Title { get { return (string)this["Title"]; } }

        /// <summary>The value of a field by its title; null where the item has none.</summary>
        public object this[string field]
        {
            get
            {
                if (field == "ID")
                {
                    return ID;
                }
                if (!list.Fields.Any(f => f.Title == field))
                {
                    throw new ArgumentException("Field '" + field + "' does not exist in list '" + list.Title + "'.");
                }
                return (string)item.Attribute(field);
            }
        }
    }

    public class SPListItemCollection : ReadOnlyCollection<SPListItem>
    {
        public SPListItemCollection(IList<SPListItem> items) : base(items) { }
    }

    public class SPQuery
    {
        public string Query { get; set; }
    }

    public static class SPSecurity
    {
        public delegate void CodeToRunElevated();
    }
}
