/*
 * Fills control text from a ResourceManager. setLabelValues walks the control tree depth-first.
 * Each leaf control with an ID gets the resource string stored under that ID for the given
 * culture, written to its text, inner HTML or error message depending on its type.
 */
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Resources;
using System.Globalization;

namespace SourceCode.SharePointWorkflowServicesWebObject
{
	public class UICommon
	{
		public UICommon()
		{
			
		}

		public static void setLabelValues(Control ctr, ResourceManager ConfigWFRM, CultureInfo ci)
		{
			
			foreach(Control c in ctr.Controls)
			{
					// A control with children is only descended into, so it never gets a value of
					// its own, even if it has an ID.
					if(c.HasControls())
					{
						setLabelValues(c, ConfigWFRM, ci);
					}
					else
					{
						if(c.ID != null)
						{
							string val = ConfigWFRM.GetString(c.ID, ci);
							// A missing or empty resource string leaves the control's current text
							// unchanged.
							if(val != "" && val != null)
							{
								// Matching is on the exact type name, so a subclass of Label or
								// Button, whose full name differs, gets no value.
								switch(c.GetType().FullName)
								{
									case "System.Web.UI.WebControls.Button":
										Button btn = (Button)c;
										btn.Text = val;
										break;

									case "System.Web.UI.WebControls.CheckBox":
										CheckBox chkBox = (CheckBox)c;
										chkBox.Text = val;
										break;
									case "System.Web.UI.WebControls.Label":
										Label lbl = (Label)c;
										lbl.Text = val;
										break;
									case "System.Web.UI.WebControls.HyperLink":
										HyperLink hLink = (HyperLink)c;
										hLink.Text = val;
										break;
									// InnerHtml inserts the resource string as markup without
									// encoding it.
									case "System.Web.UI.HtmlControls.HtmlTableCell":
										System.Web.UI.HtmlControls.HtmlTableCell tCell = (System.Web.UI.HtmlControls.HtmlTableCell)c;
										tCell.InnerHtml = val;
										break;

									case "System.Web.UI.HtmlControls.HtmlAnchor":
										System.Web.UI.HtmlControls.HtmlAnchor anchor = (System.Web.UI.HtmlControls.HtmlAnchor)c;
										anchor.InnerHtml = val;
										break;

									case "System.Web.UI.WebControls.LinkButton":
										LinkButton lBtn = (LinkButton)c;
										lBtn.Text = val;
										break;
											
									case "System.Web.UI.WebControls.RangeValidator":
										RangeValidator rValidator = (RangeValidator)c;
										rValidator.ErrorMessage = val;
										break;
									case "System.Web.UI.WebControls.RadioButton":
										RadioButton rButton = (RadioButton)c;
										rButton.Text = val;
										break;
								}							
							}
						}
					}
			}		
		}
	}	
}
