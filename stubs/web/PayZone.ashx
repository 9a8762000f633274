<%@ WebHandler Language="C#" Class="PayZone" %>
// Stand-in for the PayZone payment source (POST paymentsource/ over HTTPS, routed here by nginx):
// a text/xml tag check with Basic credentials, answered from App_Data/payzone.xml. responseCode 0
// with the parktag when the plate or barcode has paid, 312 when it has not, 105 for an unknown
// client or product.
using System;
using System.Linq;
using System.Web;
using System.Xml.Linq;

public class PayZone : IHttpHandler
{
    public bool IsReusable { get { return true; } }

    public void ProcessRequest(HttpContext context)
    {
        var data = StubData.Root("payzone.xml");
        if (!StubData.Authorised(context, data)) return;

        var request = XDocument.Load(context.Request.InputStream).Root;
        var header = request.Element("header");
        var check = request.Element("body").Element("parktag_validatepark");
        string plate = (string)check.Element("numberPlate"), barcode = (string)check.Element("barcode");

        var body = new XElement("body");
        string code = "0", error = "";
        if (!data.Elements("client").Any(c => (string)c.Attribute("id") == (string)check.Element("clientId")
                && (string)c.Attribute("product") == (string)header.Element("productId")))
        {
            code = "105";
            error = "Unknown client or product";
        }
        else
        {
            var tag = data.Elements("parktag").FirstOrDefault(t => (plate != null && (string)t.Attribute("numberPlate") == plate)
                || (barcode != null && (string)t.Attribute("barcode") == barcode));
            if (tag == null)
            {
                code = "312";
                error = "No valid parking found";
            }
            else
            {
                body.Add(new XElement("parktag_validatepark", tag.Attributes().Select(a => new XElement(a.Name.LocalName, a.Value))));
            }
        }

        var reply = new XElement("response",
            new XElement("header",
                new XElement("posId", (string)header.Element("posId")),
                new XElement("requestId", (string)header.Element("requestId")),
                new XElement("responseCode", code),
                new XElement("transactionId", Guid.NewGuid().ToString("N")),
                new XElement("transactionTime", DateTimeOffset.UtcNow.ToUnixTimeSeconds()),
                new XElement("errorMessage", error)),
            body);
        context.Response.ContentType = "text/xml";
        context.Response.Write(reply.ToString(SaveOptions.DisableFormatting));
    }
}
