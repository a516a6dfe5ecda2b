// Stand-in for the SharePoint host's encoding helpers (Microsoft.SharePoint.Utilities.SPEncode).
using System;

namespace Microsoft.SharePoint.Utilities
{
	public class SPEncode
	{
		/// <summary>
		/// Percent-encodes every character outside the unreserved set (upper-case hex, space as %20).
		/// </summary>
		public static string UrlEncode(string keyOrValueToEncode)
		{
			return Uri.EscapeDataString(keyOrValueToEncode);
		}
	}
}
