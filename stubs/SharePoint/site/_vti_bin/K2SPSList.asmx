<%@ WebService Language="C#" Class="K2SPSList" %>
// Stand-in for the list web service that a SharePoint site serves at _vti_bin/K2SPSList.asmx. The
// site is the folder that serve.sh serves: a document is the file at its URL, a list is the folder
// Lists/<list name> and each of its items the file <item id>.xml in that folder.
using System;
using System.IO;
using System.Web;
using System.Web.Services;

[WebService(Namespace = "http://tempuri.org/")]
public class K2SPSList : WebService
{
    [WebMethod]
    public bool DeleteListItem(string siteURL, string listName, int listID, out string result)
    {
        Uri item = new Uri(Site(siteURL), "Lists/" + Uri.EscapeDataString(listName) + "/" + listID + ".xml");
        return Delete(item, "The list '" + listName + "' has no item " + listID + ".", out result);
    }

    [WebMethod]
    public bool DeleteDocumentFromUrl(string siteURL, string fileURL, out string result)
    {
        Uri file = new Uri(Site(siteURL), fileURL);
        return Delete(file, "There is no document at '" + file.AbsolutePath + "'.", out result);
    }

    // The site's address (absolute, or a path on this server), ending in a slash.
    private Uri Site(string siteURL)
    {
        return new Uri(Context.Request.Url, siteURL.EndsWith("/") ? siteURL : siteURL + "/");
    }

    private bool Delete(Uri url, string missing, out string result)
    {
        string path = Server.MapPath(HttpUtility.UrlDecode(url.AbsolutePath));
        result = missing;
        if (!File.Exists(path)) return false;
        File.Delete(path);
        result = "";
        return true;
    }
}
