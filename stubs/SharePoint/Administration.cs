// Stand-in for SharePoint's Microsoft.SharePoint.Administration: one web application holding the one
// site collection of the content file.
namespace Microsoft.SharePoint.Administration
{
    public class SPWebApplication
    {
        public string Name { get { return "SharePoint"; } }

        public SPWebService WebService { get { return new SPWebService(); } }

        public SPSiteCollection Sites { get { return new SPSiteCollection(); } }
    }

    public class SPWebService
    {
        public SPWebApplicationCollection WebApplications { get { return new SPWebApplicationCollection(); } }
    }

    public class SPWebApplicationCollection
    {
        public SPWebApplication this[string name]
        {
            get { return name == "SharePoint" ? new SPWebApplication() : null; }
        }
    }

    public class SPSiteCollection
    {
        public SPSite this[int index]
        {
            get
            {
                // Only index 0 exists in this stub, whereas in SharePoint the collection holds
                // every site collection of the web application.
                if (index != 0)
                {
                    throw new System.ArgumentOutOfRangeException("index");
                }
                return new SPSite("/");
            }
        }

        /// <summary>The site collection at a server-relative URL.</summary>
        public SPSite this[string url]
        {
            get
            {
                if (url != "/")
                {
                    throw new System.IO.FileNotFoundException("There is no site collection at \"" + url + "\".");
                }
                return new SPSite(url);
            }
        }
    }
}
