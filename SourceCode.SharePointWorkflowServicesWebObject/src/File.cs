using System;

namespace SourceCode.SharePoint.HelperClasses
{
	/// <summary>
	/// A document picked in the wizard (the panels pass the selected one on).
	/// </summary>
	public class File
	{
	}
}
