// Shared helper of the stand-ins in stubs/web, which replace the permit, PVT, HHQuery and mPark
// SOAP services and the ParkMagic, PayZone, PayByText and GoParkit HTTP APIs on this machine.
// Their answers come from the data files in App_Data, chosen by the request's values.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using System.Web.Hosting;
using System.Xml.Linq;
using System.Xml.Serialization;

public static class StubData
{
    public static XElement Root(string file)
    {
        return XDocument.Load(HostingEnvironment.MapPath("~/App_Data/" + file)).Root;
    }

    // The elements named like T whose attribute key equals value (ignoring case), deserialized as T.
    public static List<T> Find<T>(string file, string key, string value)
    {
        var serializer = new XmlSerializer(typeof(T), new XmlRootAttribute(typeof(T).Name));
        return Root(file).Elements().Where(e => e.Name.LocalName == typeof(T).Name
                && string.Equals((string)e.Attribute(key), value, StringComparison.OrdinalIgnoreCase))
            .Select(e => (T)serializer.Deserialize(e.CreateReader())).ToList();
    }

    // True when the request carries Basic credentials equal to the data file's user and password;
    // otherwise answers 401.
    public static bool Authorised(HttpContext context, XElement data)
    {
        string expected = "Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes(
            (string)data.Attribute("user") + ":" + (string)data.Attribute("password")));
        if (context.Request.Headers["Authorization"] == expected) return true;
        context.Response.StatusCode = 401;
        context.Response.StatusDescription = "Unauthorized";
        return false;
    }
}
