// Stand-in for the SharePoint host's object model (Microsoft.SharePoint): only the site, web,
// list, view and folder members that the configuration wizard's panels read.
using System;

namespace Microsoft.SharePoint
{
	public class SPSite
	{
	}

	public class SPWeb
	{
		private string _serverRelativeUrl;

		public SPWeb(string serverRelativeUrl)
		{
			_serverRelativeUrl = serverRelativeUrl;
		}

		public string ServerRelativeUrl
		{
			get { return _serverRelativeUrl; }
		}
	}

	public class SPList
	{
		private SPFolder _rootFolder;
		private SPView _defaultView;

		public SPList(SPFolder rootFolder, SPView defaultView)
		{
			_rootFolder = rootFolder;
			_defaultView = defaultView;
		}

		public SPFolder RootFolder
		{
			get { return _rootFolder; }
		}

		public SPView DefaultView
		{
			get { return _defaultView; }
		}
	}

	public class SPView
	{
		private string _url;
		private Guid _id;

		public SPView(string url, Guid id)
		{
			_url = url;
			_id = id;
		}

		public string Url
		{
			get { return _url; }
		}

		public Guid ID
		{
			get { return _id; }
		}
	}

	public class SPFolder
	{
		private string _url;

		/// <summary>
		/// Url is relative to the web, e.g. "Shared Documents/Folder"; the name is its last segment.
		/// </summary>
		public SPFolder(string url)
		{
			_url = url;
		}

		public string Url
		{
			get { return _url; }
		}

		public string Name
		{
			get { return _url.Substring(_url.LastIndexOf('/') + 1); }
		}
	}
}
