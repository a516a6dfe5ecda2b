using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Resources;

using SourceCode.ProcessFlow2005.Runtime;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Administration;
using Microsoft.SharePoint.WebPartPages;
using Microsoft.SharePoint.Utilities;

namespace SourceCode.SharePointWorkflowServicesWebObject
{
	public class ReportUCBase : UCBase
	{
		public ProcessCollection  Processes =  null;
		/// <summary>
		/// Puts the header row first, then the report rows in their given order.
		/// </summary>
		internal Table CreateReportTable(TableRow Header,TableRowCollection ReportRows)
		{
			Table t = new Table();
			t.CellSpacing = 0;
			t.CellSpacing = 0;
			t.BorderWidth = 0;
			// The || means a null header throws a NullReferenceException before the custom
			// exception can be raised, and a header with no cells is still accepted.
			if(Header != null || Header.Cells.Count > 0)
			{
				t.Rows.Add(Header);
				foreach(TableRow row in ReportRows)
				{
					t.Rows.Add(row);
				}
				return t;
			}
			else
				throw new Exception("Header Row is emtpy or null");
			
		}

	}
}
