using System;
using System.Collections;

namespace SourceCode.SharePoint.HelperClasses
{
	/// <summary>
	/// The files attached to a process or handed to a panel.
	/// </summary>
	public class FileCollection:CollectionBase
	{
	}
}
