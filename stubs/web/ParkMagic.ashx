<%@ WebHandler Language="C#" Class="ParkMagic" %>
// Stand-in for the ParkMagic enforcement API: a POST of a ParkingEnforcementRequest with Basic
// credentials is answered in the ParkedUsers shape from App_Data/parkmagic.xml. The reference is
// matched against each parking's plate or barcode; an unknown warden is an API error.
using System.Linq;
using System.Web;
using System.Xml.Linq;

public class ParkMagic : IHttpHandler
{
    static readonly XNamespace Root = "http://schemas.datacontract.org/2004/07/UCI.Models.ViewModels.Parking";
    static readonly XNamespace D2p1 = "http://schemas.datacontract.org/2004/07/UCI.Models.DataModels";
    static readonly XNamespace D2p2 = "http://schemas.datacontract.org/2004/07/UCI.Models.Parking";

    public bool IsReusable { get { return true; } }

    public void ProcessRequest(HttpContext context)
    {
        var data = StubData.Root("parkmagic.xml");
        if (!StubData.Authorised(context, data)) return;

        var request = XDocument.Load(context.Request.InputStream).Root;
        string reference = (string)request.Element(D2p2 + "userReference");
        string warden = (string)request.Element(D2p2 + "wardenID");

        var parked = data.Elements("parked").Where(p => (string)p.Attribute("plate") == reference
            || (string)p.Attribute("barcode") == reference).ToList();
        string message = "OK";
        if (!data.Elements("warden").Any(w => (string)w.Attribute("name") == warden))
            message = "Warden not recognised.";
        else if (parked.Count == 0)
            message = "No information found. User is not parked in this area.";
        bool success = message == "OK";

        var reply = new XElement(Root + "ParkedUsers",
            new XAttribute(XNamespace.Xmlns + "d2p1", D2p1),
            new XAttribute(XNamespace.Xmlns + "d2p2", D2p2),
            new XElement(Root + "parked", success ? parked.Select(p => new XElement(D2p2 + "ParkedUserDetails",
                new XElement(D2p1 + "expiryTime", (string)p.Attribute("expiryTime")),
                new XElement(D2p1 + "userReference", (string)p.Attribute("plate")),
                new XElement(D2p1 + "zoneName", (string)p.Attribute("zoneName")))) : null),
            new XElement(Root + "status",
                new XElement(D2p1 + "response", message),
                new XElement(D2p1 + "success", success ? "true" : "false")));
        context.Response.ContentType = "application/xml";
        context.Response.Write(reply.ToString(SaveOptions.DisableFormatting));
    }
}
