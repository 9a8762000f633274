<%@ WebHandler Language="C#" Class="GoParkit" %>
// Stand-in for the GoParkit API (routed here by nginx as GoParkit.ashx?op=...): op=login takes the
// account's email and password and gives a session; op=parkingtickets/search gives that session
// the plate's tickets from App_Data/goparkit.xml (when validTicketsOnly is set, only those whose
// utcStart plus duration minutes is still ahead of the current UTC time).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.Script.Serialization;

public class GoParkit : IHttpHandler
{
    public bool IsReusable { get { return true; } }

    public void ProcessRequest(HttpContext context)
    {
        var data = StubData.Root("goparkit.xml");
        var json = new JavaScriptSerializer();
        var body = json.Deserialize<Dictionary<string, object>>(new StreamReader(context.Request.InputStream).ReadToEnd());
        object answer;
        if (context.Request.QueryString["op"] == "login")
        {
            if ((string)body["emailAddress"] != (string)data.Attribute("email") || (string)body["password"] != (string)data.Attribute("password"))
            {
                context.Response.StatusCode = 401;
                return;
            }
            string session = Guid.NewGuid().ToString();
            context.Application["goparkit:" + session] = true;
            answer = new { sessionGuid = session, status = "OK" };
        }
        else
        {
            if (body["sessionGuid"] == null || context.Application["goparkit:" + body["sessionGuid"]] == null)
            {
                context.Response.StatusCode = 401;
                return;
            }
            bool validOnly = (bool)body["validTicketsOnly"];
            var items = data.Elements("ticket")
                .Where(t => string.Equals((string)t.Attribute("plate"), (string)body["registrationNumber"], StringComparison.OrdinalIgnoreCase)
                    && (!validOnly || ((DateTime)t.Attribute("utcStart")).AddMinutes((int)t.Attribute("duration")) > DateTime.UtcNow))
                .Select(t => new
                {
                    id = (int)t.Attribute("id"),
                    utcStart = (string)t.Attribute("utcStart"),
                    duration = (int)t.Attribute("duration"),
                    zone = (string)t.Attribute("zone"),
                    car = new { registrationNumber = (string)t.Attribute("plate") }
                }).ToList();
            answer = new { items = items, maxAllowedSize = 100, maxSizeReached = false, status = "OK" };
        }
        context.Response.ContentType = "application/json";
        context.Response.Write(json.Serialize(answer));
    }
}
