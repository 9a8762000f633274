<%@ WebService Language="C#" Class="HHQueryWS" %>
// Stand-in for the handheld query web service, from App_Data/hhquery.xml: getDataForHandheld names
// the attendant, location, country, category and type ("Success", or a failure status for an
// unknown attendant or location); ValidateTicketRangeAllocation tells whether a handheld's ticket
// range belongs to the user and organisation (no answer for a handheld without a range, a SOAP
// fault for an unknown organisation).
using System;
using System.Linq;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml.Linq;
using System.Xml.Serialization;

[WebService(Namespace = "http://gticket.welsanex.ie/")]
public class HHQueryWS : WebService
{
    [WebMethod]
    [return: XmlElement("HHQueryWSResponse", IsNullable = true)]
    public HHQueryWSResponse getDataForHandheld([XmlElement(IsNullable = true)] HHQueryWSRequest HHQueryWSRequest)
    {
        var data = StubData.Root("hhquery.xml");
        var response = new HHQueryWSResponse();
        var attendant = Named(data, "attendant", HHQueryWSRequest.attendantID);
        var location = Named(data, "location", HHQueryWSRequest.locationID);
        if (attendant == null) { response.statusMessage = "Unknown attendant"; return response; }
        if (location == null) { response.statusMessage = "Unknown location"; return response; }
        response.statusMessage = "Success";
        response.attendantName = (string)attendant.Attribute("name");
        response.locationName = (string)location.Attribute("name");
        response.permitZone = (string)location.Attribute("permitZone");
        response.country = (string)Named(data, "country", HHQueryWSRequest.countryID)?.Attribute("name");
        response.category = (string)Named(data, "category", HHQueryWSRequest.categoryID)?.Attribute("name");
        response.type = (string)Named(data, "type", HHQueryWSRequest.typeID)?.Attribute("name");
        return response;
    }

    [WebMethod]
    [return: XmlElement("ValidateTicketRangeResponse", IsNullable = true)]
    public ValidateTicketRangeResponse ValidateTicketRangeAllocation([XmlElement(IsNullable = true)] ValidateTicketRangeRequest ValidateTicketRangeRequest)
    {
        var data = StubData.Root("hhquery.xml");
        var request = ValidateTicketRangeRequest;
        if (Named(data, "organisation", request.organisationid) == null)
            throw new SoapException("Unknown organisation " + request.organisationid, SoapException.ClientFaultCode);
        var ranges = data.Elements("ticketRange").Where(r => (string)r.Attribute("handheld") == request.handheldid).ToList();
        var response = new ValidateTicketRangeResponse();
        if (ranges.Count > 0)
            response.valid = ranges.Any(r => string.Equals((string)r.Attribute("user"), request.userloginname, StringComparison.OrdinalIgnoreCase)
                && (int)r.Attribute("organisation") == request.organisationid) ? "true" : "false";
        return response;
    }

    static XElement Named(XElement data, string kind, int id)
    {
        return data.Elements(kind).FirstOrDefault(e => (int)e.Attribute("id") == id);
    }
}

public class HHQueryWSRequest
{
    public int countryID;
    public int categoryID;
    public int typeID;
    public int locationID;
    public int attendantID;
}

public class HHQueryWSResponse
{
    public string statusMessage;
    public string attendantName;
    public string country;
    public string category;
    public string type;
    public string permitZone;
    public string locationName;
}

public class ValidateTicketRangeRequest
{
    public string handheldid;
    public string userloginname;
    public int organisationid;
}

public class ValidateTicketRangeResponse
{
    public string valid;
}
