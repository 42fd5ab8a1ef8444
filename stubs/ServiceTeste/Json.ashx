<%@ WebHandler Language="C#" Class="Json" %>
// Stand-in for the JSON server that ClientWS.ProcessaJSON posts to: answers with the JSON it received.
using System.Web;

public class Json : IHttpHandler
{
    public bool IsReusable { get { return true; } }

    public void ProcessRequest(HttpContext context)
    {
        context.Response.ContentType = "application/json; charset=utf-8";
        context.Request.InputStream.CopyTo(context.Response.OutputStream);
    }
}
