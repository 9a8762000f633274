<%@ WebService Language="C#" Class="ParkingIntegrationWSService" %>
// Stand-in for the mPark parking integration service: getVirtualPermitByPlateNumber answers the
// plate's virtual permits from App_Data/mpark.xml.
using System.Web.Services;
using System.Xml.Schema;
using System.Xml.Serialization;

[WebService(Namespace = "http://ws.mparking.telnenex.com/")]
public class ParkingIntegrationWSService : WebService
{
    [WebMethod]
    public virtualPermitObject[] getVirtualPermitByPlateNumber(string PlateNumber)
    {
        return StubData.Find<virtualPermitObject>("mpark.xml", "plate", PlateNumber).ToArray();
    }
}

[XmlType(Namespace = "http://ws.mparking.telnenex.com/")]
public class virtualPermitObject
{
    [XmlElement(Form = XmlSchemaForm.Unqualified)] public int amountCharged;
    [XmlElement(Form = XmlSchemaForm.Unqualified)] public string createdOn;
    [XmlElement(Form = XmlSchemaForm.Unqualified)] public int duration;
    [XmlElement(Form = XmlSchemaForm.Unqualified)] public string expiryTime;
    [XmlElement(Form = XmlSchemaForm.Unqualified)] public string plateColor;
    [XmlElement(Form = XmlSchemaForm.Unqualified)] public string plateNumber;
    [XmlElement(Form = XmlSchemaForm.Unqualified)] public string plateSource;
    [XmlElement(Form = XmlSchemaForm.Unqualified)] public string plateType;
    [XmlElement(Form = XmlSchemaForm.Unqualified)] public string startTime;
    [XmlElement(Form = XmlSchemaForm.Unqualified)] public string status;
    [XmlElement(Form = XmlSchemaForm.Unqualified)] public string tariff;
    [XmlElement(Form = XmlSchemaForm.Unqualified)] public long vpId;
}
