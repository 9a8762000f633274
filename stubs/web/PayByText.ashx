<%@ WebHandler Language="C#" Class="PayByText" %>
// Stand-in for the PayByText API (GET paybytext/parkings?carReg=..., routed here by nginx): with
// Basic credentials, the plate's parkings from App_Data/paybytext.xml as a JSON array.
using System.Linq;
using System.Web;
using System.Web.Script.Serialization;

public class PayByText : IHttpHandler
{
    public bool IsReusable { get { return true; } }

    public void ProcessRequest(HttpContext context)
    {
        var data = StubData.Root("paybytext.xml");
        if (!StubData.Authorised(context, data)) return;
        string plate = context.Request.QueryString["carReg"];
        var parkings = data.Elements("parking").Where(p => string.Equals((string)p.Attribute("carReg"), plate, System.StringComparison.OrdinalIgnoreCase))
            .Select(p => p.Attributes().ToDictionary(a => a.Name.LocalName, a => a.Value)).ToList();
        context.Response.ContentType = "application/json";
        context.Response.Write(new JavaScriptSerializer().Serialize(parkings));
    }
}
