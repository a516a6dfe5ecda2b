using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Resources;

using SourceCode.ProcessFlow2005.Runtime;
using Microsoft.SharePoint;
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
			t.CellPadding = 0;
			t.BorderWidth = 0;
			// A null header or one without cells raises the exception below.
			if(Header != null && Header.Cells.Count > 0)
			{
				t.Rows.Add(Header);
				// Adding a row to t takes it out of the caller's table, so walk a copy of the rows.
				TableRow[] rows = new TableRow[ReportRows.Count];
				ReportRows.CopyTo(rows, 0);
				foreach(TableRow row in rows)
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
