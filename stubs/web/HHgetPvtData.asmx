<%@ WebService Language="C#" Class="HHgetPVTData" %>
// Stand-in for the PVT web service: HHgetPVTsByReg answers the plate's PVTs from App_Data/pvts.xml
// (110 found, 100 none, 120 when no plate is given); closed ones only when includeClosed is set.
using System;
using System.Linq;
using System.Web.Services;
using System.Xml.Serialization;

[WebService(Namespace = "http://gticket.welsanex.ie/")]
public class HHgetPVTData : WebService
{
    [WebMethod]
    [return: XmlElement("HHGetPVTsResponse", IsNullable = true)]
    public HHGetPVTsResponse HHgetPVTsByReg([XmlElement(IsNullable = true)] HHGetPVTsRequest HHGetPVTsRequest)
    {
        var response = new HHGetPVTsResponse();
        if (HHGetPVTsRequest == null || string.IsNullOrEmpty(HHGetPVTsRequest.plateNumber))
        {
            response.response_code = "120";
            response.response_message = "plateNumber is required";
            return response;
        }
        response.PVTs = StubData.Find<HHPVT>("pvts.xml", "plate", HHGetPVTsRequest.plateNumber)
            .Where(p => HHGetPVTsRequest.includeClosed || p.stage != "Closed").ToArray();
        response.response_code = response.PVTs.Length > 0 ? "110" : "100";
        return response;
    }
}

public class HHGetPVTsRequest
{
    public string plateNumber;
    public int vehicleCountryID;
    public int vehicleCategoryID;
    public int vehicleTypeID;
    public bool includeClosed;
    public string locale;
    public string operation;
}

public class HHPVT
{
    public string pvtNumber;
    public DateTime issueDate;
    public string stage;
    public int stageID;
    public string vehicleCountry;
    public string vehicleCategory;
    public string vehicleType;
    public string plateNumber;
    public string location;
    public decimal amount;
    public bool canBePaid;
}

public class HHGetPVTsResponse
{
    public string response_code;
    public string response_level;
    public string response_message;
    [XmlArrayItem("pvt")]
    public HHPVT[] PVTs;
}
