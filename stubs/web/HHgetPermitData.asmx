<%@ WebService Language="C#" Class="HHgetPermitData" %>
// Stand-in for the permit web service: HHGetPermitByReg answers the plate's permits from
// App_Data/permits.xml (701 found, 702 none, 700 when no plate is given).
using System;
using System.Web.Services;
using System.Xml.Serialization;

[WebService(Namespace = "http://gticket.welsanex.ie/")]
public class HHgetPermitData : WebService
{
    [WebMethod]
    [return: XmlElement("HHGetPermitByRegResponse", IsNullable = true)]
    public HHGetPermitByRegResponse HHGetPermitByReg([XmlElement(IsNullable = true)] HHGetPermitByRegRequest HHGetPermitByRegRequest)
    {
        var response = new HHGetPermitByRegResponse();
        if (HHGetPermitByRegRequest == null || string.IsNullOrEmpty(HHGetPermitByRegRequest.plateNumber))
        {
            response.response_code = "700";
            response.response_message = "plateNumber is required";
            return response;
        }
        response.Permits = StubData.Find<HHPermit>("permits.xml", "plate", HHGetPermitByRegRequest.plateNumber).ToArray();
        response.response_code = response.Permits.Length > 0 ? "701" : "702";
        return response;
    }
}

public class HHGetPermitByRegRequest
{
    public string plateNumber;
    public int vehicleCountryID;
    public int vehicleCategoryID;
    public int vehicleTypeID;
    public string locale;
    public string operation;
}

public class HHPermit
{
    public string permitNumber;
    public string permitType;
    public DateTime dateIssued;
    public DateTime dateValidUntil;
    public string stage;
    public int stageID;
    public string zone;
    public decimal renewalFees;
    public bool renewable;
    public bool processPayment;
    public string gracePeriod;
}

public class HHGetPermitByRegResponse
{
    public string response_code;
    public string response_level;
    public string response_message;
    [XmlArrayItem("permit")]
    public HHPermit[] Permits;
}
