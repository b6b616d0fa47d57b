namespace zhfwpt.cc.vicp.welreza
{
    using System.Configuration;
    using System.Web.Services;
    using System.Web.Services.Protocols;

    /// <summary>
    /// SOAP client of the business web service. Each call returns the service's XML reply as a
    /// string for ResponseParser. The address is the YYWebService setting of the program's config
    /// file.
    /// </summary>
    [WebServiceBinding(Name = "YYWebServiceSoap", Namespace = "http://tempuri.org/")]
    public class YYWebService : SoapHttpClientProtocol
    {
        public YYWebService()
        {
            this.Url = ConfigurationManager.AppSettings["YYWebService"];
        }

        /// <summary>Logs the terminal in by its machine code; the reply holds its settings.</summary>
        [SoapDocumentMethod("http://tempuri.org/login")]
        public string login(string machineCode)
        {
            return (string)this.Invoke("login", new object[] { machineCode })[0];
        }

        /// <summary>The published version and its update flag.</summary>
        [SoapDocumentMethod("http://tempuri.org/FetchNotice")]
        public string FetchNotice()
        {
            return (string)this.Invoke("FetchNotice", new object[0])[0];
        }

        /// <summary>The update files: download URL and version of each.</summary>
        [SoapDocumentMethod("http://tempuri.org/getBbcb")]
        public string getBbcb()
        {
            return (string)this.Invoke("getBbcb", new object[0])[0];
        }
    }
}
