<%@ WebHandler Language="C#" Class="Download" %>
using System.Web;
using Welravia.Library.Utils;

public class Download : IHttpHandler
{
    public bool IsReusable { get { return false; } }

    public void ProcessRequest(HttpContext context)
    {
        string path = context.Server.MapPath("~/files/" + CLibraryUtils.SanitizeFileName(context.Request.QueryString["file"]));
        if (context.Request.QueryString["range"] == "1")
            CFile.RangeDownload(path, context, "text/plain");
        else
            CFile.DownloadFile(context, path, "text/plain", 0);
    }
}
