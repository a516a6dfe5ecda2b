/*
 * Represents one participant in a process-flow target. It holds a name, status, action, comments,
 * an escalation count, two case-insensitive property tables and a list of targets it has forwarded
 * or redirected to. A member can be created directly, from a <member> XML node, or from SOAP XML,
 * and ToXML writes the same node shape that the XML constructor reads. GetHTML and
 * CollectPropertyRows produce output for this member and then pass through each forwarded target,
 * and FindForwardedTarget and CalculateCompleted walk the same list. OverrideParents and the
 * AddForwarded/AddRedirected methods keep the parent links of attached targets pointing back at
 * this member.
 */
using System;
using System.Text;
using System.Collections;
using System.Resources;
using System.Reflection;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Xml;
using System.Xml.Serialization;
using System.Security;
using System.Security.Principal;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Soap;
using SourceCode.ProcessFlow2005;
using SourceCode.ProcessFlow2005.Runtime;
using SourceCode.ProcessFlow2005.Runtime.Collections;
using SourceCode.ProcessFlow2005.Runtime.Collections.StringStringHashtable;
using SourceCode.ProcessFlow2005.Runtime.Collections.TargetArrayList;
using SourceCode.ProcessFlow2005.Runtime.Exceptions;

namespace SourceCode.ProcessFlow2005.Runtime
{
	/// <summary>
	/// SoapFormatter needs this attribute. It serializes every field, including the parent Target
	/// and Member references, so the object graph reachable from those is written along with the
	/// member.
	/// </summary>
	[Serializable]
	public class Member
	{
		/// <summary>
		/// Rebuilds a Member from text produced by GetSerializedXML. The text is encoded to UTF-8
		/// bytes and read by a SoapFormatter that uses the DateTimeSurrogate selector and
		/// SoapTypeBinder, neither of which GetSerializedXML sets. The cast throws
		/// InvalidCastException if the root object is not a Member, and any failure is rethrown
		/// after the finally block closes the stream.
		/// </summary>
		public static Member CreateObject(string XML)
		{
			byte[] byteArray = System.Text.Encoding.UTF8.GetBytes(XML);
			MemoryStream memoryStream=null;
			Member member=null;
			try
			{
				memoryStream = new MemoryStream(byteArray);				
				SoapFormatter soapFormatter = new SoapFormatter();
				soapFormatter.SurrogateSelector = DateTimeSurrogate.Selector();
				soapFormatter.Binder = new SoapTypeBinder();
				member = (Member) soapFormatter.Deserialize(memoryStream);
			}
			catch (Exception ex)
			{				
				throw ex;
			}
			finally 
			{
				if(memoryStream != null)
					memoryStream.Close();
			}
			return member;
		}
		/// <summary>
		/// Serializes this member and everything reachable from its fields into SOAP XML in memory,
		/// then decodes the bytes as UTF-8 for CreateObject to read back. The stream is closed
		/// whether serialization succeeds or throws.
		/// </summary>
		public string GetSerializedXML()
		{
			string xmlString = "";
			MemoryStream memoryStream=null;
			try
			{
				SoapFormatter soapFormatter = new SoapFormatter();
				memoryStream = new MemoryStream();
				soapFormatter.Serialize(memoryStream,this);
				byte[] byteArray = memoryStream.ToArray();			
				xmlString = System.Text.Encoding.UTF8.GetString(byteArray);							
			}
			catch (Exception ex)
			{							
				throw ex;
			}
			finally 
			{
				if(memoryStream != null)
					memoryStream.Close();
			}
			return xmlString;
		}

		/// <summary>
		/// Every constructor generates this value and ToXML does not write it, so a member rebuilt
		/// from XML gets a different Guid than the one that was saved.
		/// </summary>
		private string mGUID;
		private string mName;
		/// <summary>
		/// Status and action are meant to change through their properties so that the matching
		/// *Changed timestamp is updated; the XML constructor restores the stored timestamps
		/// instead.
		/// </summary>
		private Statuses mStatus;
		private Actions mAction;
		private string mComments;
		private string mDescription;
		/// <summary>
		/// Visible properties are rendered by GetHTML and can be chosen as columns in
		/// CollectPropertyRows; hidden properties only travel through ToXML and the XML
		/// constructor. Both tables compare keys case-insensitively.
		/// </summary>
		private StringStringHashtable mVisibleProperties;
		private StringStringHashtable mHiddenProperties;
		/// <summary>
		/// Holds targets added by both AddForwarded and AddRedirected; only this member's Status
		/// records which kind they are.
		/// </summary>
		private TargetArrayList mForwards;
		/// <summary>
		/// Set at construction or by OverrideParents; forwarded targets take mParentTarget as their
		/// own parent target rather than a target of this member.
		/// </summary>
		private Member mParentMember;
		private Target mParentTarget;
		private DateTime mStatusChanged;
		private DateTime mActionChanged;		
		private DateTime mCommentsChanged;		
		/// <summary>
		/// Escalation count; 0 means never escalated, and GetHTML then removes the escalated block.
		/// The timestamp stays DateTime.MinValue until Escalate runs or a stored value is loaded.
		/// </summary>
		private int mEscalated;
		private DateTime mEscalatedTimeStamp;
	
		/// <summary>
		/// Creates a top-level member with no parents, an empty forward list and empty property
		/// tables; all three change timestamps start at the current local time. A name that is
		/// empty or only whitespace, such as "  ", is rejected.
		/// </summary>
		public Member(string Name, Statuses Status, Actions Action, string Comments, string Description)		
		{												
			mGUID = System.Guid.NewGuid().ToString();						
			mName = Name;
			if(mName.Trim().Length == 0) throw new InvalidValueException("Unable to instantiate a new Member object - the 'Name' parameter contains an invalid value.");
			mStatus = Status;
			mAction = Action;
			mComments = Comments;
			mDescription = Description;
			mForwards = new TargetArrayList();
			mParentMember = null;
			mVisibleProperties = new StringStringHashtable(0, CaseInsensitiveHashCodeProvider.Default, CaseInsensitiveComparer.Default);
			mHiddenProperties = new StringStringHashtable(0, CaseInsensitiveHashCodeProvider.Default, CaseInsensitiveComparer.Default);
			mParentTarget = null;
			mStatusChanged = DateTime.Now;
			mActionChanged = DateTime.Now;
			mCommentsChanged = DateTime.Now;
			mEscalated = 0;
			mEscalatedTimeStamp = DateTime.MinValue;			
		}
		/// <summary>
		/// Same as the public constructor, but places the member under the given target and parent
		/// member from the start.
		/// </summary>
		internal Member(string Name, Statuses Status, Actions Action, string Comments, string Description, Target ParentTarget, Member ParentMember)		
		{												
			mGUID = System.Guid.NewGuid().ToString();						
			mName = Name;
			if(mName.Trim().Length == 0) throw new InvalidValueException("Unable to instantiate a new Member object - the 'Name' parameter contains an invalid value.");
			mStatus = Status;
			mAction = Action;
			mComments = Comments;
			mDescription = Description;
			mForwards = new TargetArrayList();
			mParentMember = ParentMember;
			mVisibleProperties = new StringStringHashtable(0, CaseInsensitiveHashCodeProvider.Default, CaseInsensitiveComparer.Default);
			mHiddenProperties = new StringStringHashtable(0, CaseInsensitiveHashCodeProvider.Default, CaseInsensitiveComparer.Default);
			mParentTarget = ParentTarget;
			mStatusChanged = DateTime.Now;
			mActionChanged = DateTime.Now;
			mCommentsChanged = DateTime.Now;
			mEscalated = 0;
			mEscalatedTimeStamp = DateTime.MinValue;			
		}
		/// <summary>
		/// Builds a member from a &lt;member&gt; element in the layout ToXML writes. All ten
		/// attributes must be present, even if empty, or MissingAttributeException is thrown before
		/// any field other than the Guid is set.
		/// </summary>
		internal Member(XmlNode Node, Target ParentTarget, Member ParentMember)		
		{				
			mGUID = System.Guid.NewGuid().ToString();	
			if(Node == null) throw new InvalidNodeException("Unable to instantiate a new Member object - the Node is empty.");
			if(Node.Attributes.GetNamedItem("name") == null) throw new MissingAttributeException("Unable to instantiate a new Member object - the 'name' attribute is missing.");
			if(Node.Attributes.GetNamedItem("comments") == null) throw new MissingAttributeException("Unable to instantiate a new Member object - the 'comments' attribute is missing.");
			if(Node.Attributes.GetNamedItem("description") == null) throw new MissingAttributeException("Unable to instantiate a new Member object - the 'description' attribute is missing.");
			if(Node.Attributes.GetNamedItem("status") == null) throw new MissingAttributeException("Unable to instantiate a new Member object - the 'status' attribute is missing.");
			if(Node.Attributes.GetNamedItem("action") == null) throw new MissingAttributeException("Unable to instantiate a new Member object - the 'action' attribute is missing.");
			if(Node.Attributes.GetNamedItem("statuschanged") == null) throw new MissingAttributeException("Unable to instantiate a new Member object - the 'statuschanged' attribute is missing.");
			if(Node.Attributes.GetNamedItem("actionchanged") == null) throw new MissingAttributeException("Unable to instantiate a new Member object - the 'actionchanged' attribute is missing.");
			if(Node.Attributes.GetNamedItem("commentschanged") == null) throw new MissingAttributeException("Unable to instantiate a new Member object - the 'commentschanged' attribute is missing.");
			if(Node.Attributes.GetNamedItem("escalated") == null) throw new MissingAttributeException("Unable to instantiate a new Target object - the 'escalated' attribute is missing.");
			if(Node.Attributes.GetNamedItem("escalatedtimestamp") == null) throw new MissingAttributeException("Unable to instantiate a new Target object - the 'escalatedtimestamp' attribute is missing.");
		
			mName = Node.Attributes.GetNamedItem("name").InnerText;
			if(mName.Trim().Length == 0)	throw new InvalidAttributeValueException("Unable to instantiate a new Member object - the 'name' attribute contains an invalid value.");	
					
			// Enum.Parse ignores case here, so status="forwarded" yields Statuses.Forwarded; an
			// unknown name throws ArgumentException, which is not wrapped.
			mStatus = (Statuses)Enum.Parse(typeof(Statuses), Node.Attributes.GetNamedItem("status").InnerText, true);								
			try
			{
				// An empty or whitespace value means 0. Anything Int32.Parse rejects, such as
				// "2x", is reported as InvalidAttributeValueException, and negative numbers parse
				// and are kept.
				if(Node.Attributes.GetNamedItem("escalated").InnerText.Trim().Length > 0) 
					mEscalated = System.Int32.Parse(Node.Attributes.GetNamedItem("escalated").InnerText);
				else
					mEscalated = 0;
			}
			catch
			{
				throw new InvalidAttributeValueException("Unable to instantiate a new Member object - the 'escalated' attribute contains an invalid value (it must be a positive integer).");
			}
			try
			{
				// Each timestamp follows the same rule: a blank value gives DateTime.MinValue,
				// otherwise DateTime.Parse runs with the current culture. The sortable "s" format
				// that ToXML writes parses under any culture.
				if(Node.Attributes.GetNamedItem("escalatedtimestamp").InnerText.Trim().Length > 0) 
					mEscalatedTimeStamp = System.DateTime.Parse(Node.Attributes.GetNamedItem("escalatedtimestamp").InnerText);
				else
					mEscalatedTimeStamp = System.DateTime.MinValue;
			}
			catch
			{
				throw new InvalidAttributeValueException("Unable to instantiate a new Member object - the 'escalated' attribute contains an invalid value.");
			}			
			try
			{
				if( Node.Attributes.GetNamedItem("statuschanged").InnerText.Trim().Length > 0) 
					mStatusChanged = DateTime.Parse(Node.Attributes.GetNamedItem("statuschanged").InnerText);									
				else
					mStatusChanged = System.DateTime.MinValue;
			}
			catch
			{
				throw new InvalidAttributeValueException("Unable to instantiate a new Member object - the 'statuschanged' attribute contains an invalid value.");
			}					
			try
			{
				if( Node.Attributes.GetNamedItem("actionchanged").InnerText.Trim().Length > 0) 
					mActionChanged = DateTime.Parse(Node.Attributes.GetNamedItem("actionchanged").InnerText);				
				else
					mActionChanged = System.DateTime.MinValue;
			}
			catch
			{
				throw new InvalidAttributeValueException("Unable to instantiate a new Member object - the 'actionchanged' attribute contains an invalid value.");
			}					
			try
			{
				if( Node.Attributes.GetNamedItem("commentschanged").InnerText.Trim().Length > 0) 
					mCommentsChanged = DateTime.Parse(Node.Attributes.GetNamedItem("commentschanged").InnerText);					
				else
					mCommentsChanged = System.DateTime.MinValue;
			}
			catch
			{
				throw new InvalidAttributeValueException("Unable to instantiate a new Member object - the 'commentschanged' attribute contains an invalid value.");
			}			
			mAction = (Actions)Enum.Parse(typeof(Actions), Node.Attributes.GetNamedItem("action").InnerText, true);
			mComments = Node.Attributes.GetNamedItem("comments").InnerText;
			// Description is stored decoded, while comments keep the raw attribute text; GetHTML
			// and CollectPropertyRows decode both again when showing them.
			mDescription = XmlConvert.DecodeName(Node.Attributes.GetNamedItem("description").InnerText);

			mForwards = new TargetArrayList();
			// Each nested target is built with this member's own parent target and parent member,
			// not with this member. A member with any forwards must have status Forwarded or
			// Redirected, otherwise the node is rejected.
			if(Node.SelectSingleNode("targets") != null)
			{
				foreach(XmlNode xn in Node.SelectSingleNode("targets").SelectNodes("target"))
				{
					Target forwardTarget = new Target(xn, null, ParentTarget, ParentMember);					
					this.mForwards.Add(forwardTarget);
				}
				if(mForwards.Count > 0 && (mStatus != Statuses.Forwarded && mStatus != Statuses.Redirected))
				{
					throw new InvalidNodeException("Unable to instantiate a new Member object - this member contains forwarded targets, but the 'action' node is not set to 'forwarded'.");
				}
			}
			
			mVisibleProperties = new StringStringHashtable(0, CaseInsensitiveHashCodeProvider.Default, CaseInsensitiveComparer.Default);
			if(Node.SelectSingleNode("visibleproperties") != null)
			{				
				foreach(XmlNode xn in Node.SelectSingleNode("visibleproperties").SelectNodes("property"))
				{
					// Every property element needs a name attribute; keys that differ only in
					// case, such as "Dept" and "dept", address the same entry.
					mVisibleProperties.Add(xn.Attributes.GetNamedItem("name").InnerText, xn.InnerText);
				}
			}

			mHiddenProperties = new StringStringHashtable(0, CaseInsensitiveHashCodeProvider.Default, CaseInsensitiveComparer.Default);
			if(Node.SelectSingleNode("hiddenproperties") != null)
			{				
				foreach(XmlNode xn in Node.SelectSingleNode("hiddenproperties").SelectNodes("property"))
				{					
					mHiddenProperties.Add(xn.Attributes.GetNamedItem("name").InnerText, xn.InnerText);
				}
			}

			mParentMember = ParentMember;
			mParentTarget = ParentTarget;
		}

		/// <summary>
		/// Fills the embedded Member.htm template for this member. Tokens are replaced in a fixed
		/// order: status icons and tooltips, the action block, the escalated block, the plain text
		/// fields, then the repeating visible-property block and finally the forwarded-target
		/// block. Tooltip text comes from RM in culture CI, so RM must hold every s_TOOLTIP_ key
		/// used below.
		/// </summary>
		public string GetHTML(bool Keep_SERIALTARGETS_Tag, ResourceManager RM, CultureInfo CI)
		{			
			string rtnValue = this.GetTemplate();
			string block="";

			string instanceBlock, blockValue;
			int blockBegin, blockEnd;			

			// Guid.ToString() gives the hyphenated form without braces, so this yields 32 hex
			// digits. With det, img or for in front, it gives element ids that differ on every
			// call, even for the same member.
			string vGuid = System.Guid.NewGuid().ToString().Replace("-","").Replace("{","").Replace("}","");

			rtnValue = rtnValue.Replace("[*MEMBERDETAILSICON*]", "images\\details.gif").Replace("[*MEMBERDETAILSCONTROLNAME*]", "det" + vGuid );

			/* STATUS */
			switch(mStatus)
			{
				// Expired, Current, Finished and Pending disable forwarding and drop the FORWARD
				// BLOCK entirely; only Forwarded and Redirected keep that block and make the icon
				// clickable.
				case Statuses.Expired:
					rtnValue = rtnValue.Replace("[*MEMBERICON*]", "images\\complete-user.gif").Replace("[*MEMBERICONMOUSE*]", "").Replace("[*MEMBERFORWARDINGDISABLED*]", "disabled").Replace("[*TOOLTIP_FORWARD*]", "").Replace("[*SHOWBLANKIMAGE*]", "").Replace("[*TOOLTIP_STATUS*]", RM.GetString("s_TOOLTIP_STATUS_1", CI));					
					rtnValue = TemplateHelper.ReplaceBlock("FORWARD BLOCK", "", rtnValue);					
					break;
				case Statuses.Current:										
					rtnValue = rtnValue.Replace("[*MEMBERICON*]", "images\\current-user.gif").Replace("[*MEMBERICONMOUSE*]", "").Replace("[*MEMBERFORWARDINGDISABLED*]", "disabled").Replace("[*SHOWBLANKIMAGE*]", "").Replace("[*TOOLTIP_FORWARD*]", "").Replace("[*TOOLTIP_STATUS*]", RM.GetString("s_TOOLTIP_STATUS_2", CI));					
					rtnValue = TemplateHelper.ReplaceBlock("FORWARD BLOCK", "", rtnValue);					
					break;
				case Statuses.Finished:										
					rtnValue = rtnValue.Replace("[*MEMBERICON*]", "images\\complete-user.gif").Replace("[*MEMBERICONMOUSE*]", "").Replace("[*MEMBERFORWARDINGDISABLED*]", "disabled").Replace("[*SHOWBLANKIMAGE*]", "").Replace("[*TOOLTIP_FORWARD*]", "").Replace("[*TOOLTIP_STATUS*]", RM.GetString("s_TOOLTIP_STATUS_5", CI));															
					rtnValue = TemplateHelper.ReplaceBlock("FORWARD BLOCK", "", rtnValue);					
					break;
				// For Forwarded and Redirected, the action only chooses between the current- icon
				// for Actions.None and the complete- icon for every other action.
				case Statuses.Forwarded:					
					switch(mAction)
					{
						case Actions.None:						
							rtnValue = rtnValue.Replace("[*MEMBERICON*]", "images\\current-user-forward.gif").Replace("[*MEMBERICONMOUSE*]", "cursor: hand").Replace("[*MEMBERFORWARDINGDISABLED*]", "").Replace("[*SHOWBLANKIMAGE*]", "none").Replace("[*TOOLTIP_FORWARD*]", RM.GetString("s_TOOLTIP_FORWARD", CI)).Replace("[*TOOLTIP_STATUS*]", RM.GetString("s_TOOLTIP_STATUS_3", CI));									
							// The block is read after the status tokens are replaced, so the copy
							// written back already carries those values.
							block = TemplateHelper.GetBlock("FORWARD BLOCK", rtnValue);							
							rtnValue = TemplateHelper.ReplaceBlock("FORWARD BLOCK", block.Replace("[*MEMBERFORWARDEDICON*]", "images\\groupexpand-plus.gif"), rtnValue);		
							break;
						default:
							rtnValue = rtnValue.Replace("[*MEMBERICON*]", "images\\complete-user-forward.gif").Replace("[*MEMBERICONMOUSE*]", "cursor: hand").Replace("[*MEMBERFORWARDINGDISABLED*]", "").Replace("[*SHOWBLANKIMAGE*]", "none").Replace("[*TOOLTIP_FORWARD*]", RM.GetString("s_TOOLTIP_FORWARD", CI)).Replace("[*TOOLTIP_STATUS*]", RM.GetString("s_TOOLTIP_STATUS_3", CI));												
							block = TemplateHelper.GetBlock("FORWARD BLOCK", rtnValue);
							rtnValue = TemplateHelper.ReplaceBlock("FORWARD BLOCK", block.Replace("[*MEMBERFORWARDEDICON*]", "images\\groupexpand-plus.gif"), rtnValue);										
							break;
					}
					break;
				case Statuses.Redirected:					
					switch(mAction)
					{
						case Actions.None:												
							rtnValue = rtnValue.Replace("[*MEMBERICON*]", "images\\current-user-redirect.gif").Replace("[*MEMBERICONMOUSE*]", "cursor: hand").Replace("[*MEMBERFORWARDINGDISABLED*]", "").Replace("[*SHOWBLANKIMAGE*]", "none").Replace("[*TOOLTIP_FORWARD*]", RM.GetString("s_TOOLTIP_REDIRECTED", CI)).Replace("[*TOOLTIP_STATUS*]", RM.GetString("s_TOOLTIP_STATUS_4", CI));												
							block = TemplateHelper.GetBlock("FORWARD BLOCK", rtnValue);
							rtnValue = TemplateHelper.ReplaceBlock("FORWARD BLOCK", block.Replace("[*MEMBERFORWARDEDICON*]", "images\\groupexpand-plus.gif"), rtnValue);
							break;
						default:							
							rtnValue = rtnValue.Replace("[*MEMBERICON*]", "images\\complete-user-redirect.gif").Replace("[*MEMBERICONMOUSE*]", "cursor: hand").Replace("[*MEMBERFORWARDINGDISABLED*]", "").Replace("[*SHOWBLANKIMAGE*]", "none").Replace("[*TOOLTIP_FORWARD*]", RM.GetString("s_TOOLTIP_REDIRECTED", CI)).Replace("[*TOOLTIP_STATUS*]", RM.GetString("s_TOOLTIP_STATUS_4", CI));																			
							block = TemplateHelper.GetBlock("FORWARD BLOCK", rtnValue);
							rtnValue = TemplateHelper.ReplaceBlock("FORWARD BLOCK", block.Replace("[*MEMBERFORWARDEDICON*]", "images\\groupexpand-plus.gif"), rtnValue);
							break;
					}
					break;
				case Statuses.Pending:
					rtnValue = rtnValue.Replace("[*MEMBERICON*]", "images\\pending-user.gif").Replace("[*MEMBERICONMOUSE*]", "").Replace("[*MEMBERFORWARDINGDISABLED*]", "disabled").Replace("[*SHOWBLANKIMAGE*]", "").Replace("[*TOOLTIP_FORWARD*]", "").Replace("[*TOOLTIP_STATUS*]", RM.GetString("s_TOOLTIP_STATUS_6", CI));					
					rtnValue = TemplateHelper.ReplaceBlock("FORWARD BLOCK", "", rtnValue);					
					break;
			}
			
			/* ACTIONS */
			blockValue = TemplateHelper.GetBlock("ACTION BLOCK", rtnValue);			
			// The ACTION BLOCK is captured before the switch. Actions.None removes it, and each
			// other listed action writes it back with its icon; Mixed uses a blank image path
			// outside images\.
			switch(mAction)
			{
				case Actions.None:						
					rtnValue = TemplateHelper.ReplaceBlock("ACTION BLOCK", "", rtnValue).Replace("[*TOOLTIP_ACTION*]", RM.GetString("s_TOOLTIP_ACTION_1", CI));										
					break;
				case Actions.Approved:
					rtnValue = TemplateHelper.ReplaceBlock("ACTION BLOCK", blockValue.Replace("[*MEMBERACTIONICON*]", "images\\accept.gif"), rtnValue).Replace("[*TOOLTIP_ACTION*]", RM.GetString("s_TOOLTIP_ACTION_3", CI));										
					break;
				case Actions.Declined:
					rtnValue = TemplateHelper.ReplaceBlock("ACTION BLOCK", blockValue.Replace("[*MEMBERACTIONICON*]", "images\\decline.gif"), rtnValue).Replace("[*TOOLTIP_ACTION*]", RM.GetString("s_TOOLTIP_ACTION_4", CI));										
					break;
				case Actions.Mixed:
					rtnValue = TemplateHelper.ReplaceBlock("ACTION BLOCK", blockValue.Replace("[*MEMBERACTIONICON*]", "\\_layouts\\images\\blank.gif"), rtnValue).Replace("[*TOOLTIP_ACTION*]", RM.GetString("s_TOOLTIP_ACTION_6", CI));										
					break;
				case Actions.Completed:
					rtnValue = TemplateHelper.ReplaceBlock("ACTION BLOCK", blockValue.Replace("[*MEMBERACTIONICON*]", "images\\spsattachment.gif"), rtnValue).Replace("[*TOOLTIP_ACTION*]", RM.GetString("s_TOOLTIP_ACTION_5", CI));										
					break;
			}									

			// The escalated tooltip resource carries a [**] placeholder for the count, so with
			// mEscalated = 3 the tooltip shows 3 in its place. A count of 0 or less removes the
			// block.
			blockValue = TemplateHelper.GetBlock("ESCALATED BLOCK", rtnValue);
			if(mEscalated > 0)
			{
					rtnValue = TemplateHelper.ReplaceBlock("ESCALATED BLOCK", blockValue.Replace("[*MEMBERESCALATEDICON*]", "images\\escalated.gif"), rtnValue).Replace("[*TOOLTIP_ESCALATED*]", RM.GetString("s_TOOLTIP_ESCALATED", CI).Replace("[**]", mEscalated.ToString()));
			}
			else
			{
				rtnValue = TemplateHelper.ReplaceBlock("ESCALATED BLOCK", "", rtnValue);			
			}
			// These replacements run before any forwarded target HTML is spliced in below, so they
			// only touch this member's own template text. Name, instructions and comments are
			// XML-escaped, and description and comments are decoded with XmlConvert.DecodeName
			// first.
			rtnValue = rtnValue.Replace("[*MEMBERICONID*]", "img" + vGuid).Replace("[*MEMBERFORWARDINGCONTROLNAME*]", "for" + vGuid).Replace("[*MEMBERNAME*]", SecurityElement.Escape(mName)).Replace("[*MEMBERINSTRUCTIONS*]", SecurityElement.Escape(XmlConvert.DecodeName(mDescription))).Replace("[*MEMBERCOMMENTS*]", SecurityElement.Escape(XmlConvert.DecodeName(mComments))).Replace("[*TOOLTIP_DETAILS*]", RM.GetString("s_TOOLTIP_DETAILS_USER", CI));

			/****** BLOCK 2 *****/												
			blockBegin = rtnValue.IndexOf("[*BLOCK BEGIN 2*]");
			// The template must contain both markers, otherwise IndexOf returns -1 and Substring
			// throws. The 17 is the length of [*BLOCK BEGIN 2*]: with the begin marker at 100 and
			// the end marker at 130, the inner text starts at 117 and is 13 characters long.
			blockEnd = rtnValue.IndexOf("[*BLOCK END 2*]");
			instanceBlock = rtnValue.Substring(blockBegin+17, blockEnd-blockBegin-17);
			blockValue = "";
			// The inner text is repeated once per visible property, in table order; an empty table
			// replaces the whole marked region, markers included, with nothing.
			foreach(StringStringEntry sse in mVisibleProperties)
			{				
				blockValue += instanceBlock.Replace("[*VISIBLEPROPERTIESNAME*]", SecurityElement.Escape(sse.Key)).Replace("[*VISIBLEPROPERTIESVALUE*]", SecurityElement.Escape(sse.Value));
			}
			rtnValue = rtnValue.Replace("[*BLOCK BEGIN 2*]" + instanceBlock + "[*BLOCK END 2*]", blockValue);			

			/****** BLOCK 1 *****/												
			blockBegin = rtnValue.IndexOf("[*BLOCK BEGIN*]");
			// Same pattern for forwarded targets, using 15 for the shorter [*BLOCK BEGIN*] marker.
			// Each target contributes whatever its own GetHTML returns, together with the arrow
			// icon.
			blockEnd = rtnValue.IndexOf("[*BLOCK END*]");
			instanceBlock = rtnValue.Substring(blockBegin+15, blockEnd-blockBegin-15);
			blockValue = "";
			foreach(Target fwdTarget in mForwards)
			{
				blockValue += instanceBlock.Replace("[*MEMBERFORWARDINGHTML*]", fwdTarget.GetHTML(RM, CI)).Replace("[*MEMBERFORWARDARROW*]", "images\\arrow-forward.ico");
			}
			rtnValue = rtnValue.Replace("[*BLOCK BEGIN*]" + instanceBlock + "[*BLOCK END*]", blockValue);			
			// When the flag is true, the [*SERIALTARGETS*] token is left in the output for the
			// caller; otherwise it is removed.
			if(Keep_SERIALTARGETS_Tag) 
				return rtnValue;
			else
				return rtnValue.Replace("[*SERIALTARGETS*]", "");
		}	

		/// <summary>
		/// Capitalizes only the first character using the current culture and leaves the rest
		/// unchanged: "pending" becomes "Pending" and "x" becomes "X". Null and empty input give an
		/// empty string.
		/// </summary>
		private string GetUpper(string S)
		{
			if(S == null) return "";
			if(S.Length == 0) return "";
			if(S.Length == 1) return S.Substring(0,1).ToUpper();
			return S.Substring(0,1).ToUpper() + S.Substring(1);
		}

		/// <summary>
		/// Adds one PropertyRow for this member to the list stored under CurrentStepGuid in
		/// Settings.ReturnValuesByStep, then lets each forwarded target add its rows to the same
		/// list, so that entry must already hold an ArrayList. The row is stamped with
		/// mCommentsChanged, and its main value is picked by Settings.ExpandPropertyName.
		/// </summary>
		internal void CollectPropertyRows(string CurrentStepGuid, PropertyGridSettings Settings)
		{		
			PropertyRow propertyRow = new PropertyRow(mCommentsChanged);

			// Names are matched in lower case, so "Status" and "STATUS" pick the same field. Any
			// other name is looked up in the visible properties, which are case-insensitive as
			// well.
			switch(Settings.ExpandPropertyName.ToLower())
			{					
				case "escalated": propertyRow.MainValue = GetUpper(mEscalated.ToString()); break;
				case "escalatedtimestamp": propertyRow.MainValue = GetUpper(mEscalatedTimeStamp.ToString(Thread.CurrentThread.CurrentCulture.DateTimeFormat)); break;
				case "name": propertyRow.MainValue = GetUpper(mName); break;
				case "description": propertyRow.MainValue = GetUpper(XmlConvert.DecodeName(mDescription)); break;
				// Unlike the column values below, the main comments value is decoded but not
				// capitalized.
				case "comments": propertyRow.MainValue = XmlConvert.DecodeName(mComments); break;
				// Status and action text comes from resource keys built as s_Label plus the enum
				// name, for example s_LabelPending for Statuses.Pending, using the
				// ProcessFlow-wide resource manager and culture.
				case "status": propertyRow.MainValue = GetUpper(ProcessFlow.mResourceManager.GetString("s_Label" + mStatus.ToString(),ProcessFlow.mCultureInfo)); break;
				case "action": 
					// A Mixed action is shown with the label for None.
					if(mAction == Actions.Mixed)					
						propertyRow.MainValue = GetUpper(ProcessFlow.mResourceManager.GetString("s_Label" + Actions.None.ToString(),ProcessFlow.mCultureInfo));									
					else
						propertyRow.MainValue = GetUpper(ProcessFlow.mResourceManager.GetString("s_Label" + mAction.ToString(), ProcessFlow.mCultureInfo)); 
				break;
				case "type": propertyRow.MainValue = ""; break;
				case "commentschanged": propertyRow.MainValue = GetUpper(mCommentsChanged.ToString(Thread.CurrentThread.CurrentCulture.DateTimeFormat)); break;
				case "statuschanged": propertyRow.MainValue = GetUpper(mStatusChanged.ToString(Thread.CurrentThread.CurrentCulture.DateTimeFormat)); break;
				case "actionchanged": propertyRow.MainValue = GetUpper(mActionChanged.ToString(Thread.CurrentThread.CurrentCulture.DateTimeFormat)); break;
				default: propertyRow.MainValue = GetUpper(mVisibleProperties[Settings.ExpandPropertyName]); break;
			}

			// Each entry's Value names one column. Values are appended one per entry in the
			// table's enumeration order, using the same name matching as the main value.
			foreach(StringStringEntry sse in Settings.Settings)				
			{
				switch(sse.Value.ToLower())
				{					
					case "escalated": propertyRow.AddValue(GetUpper(mEscalated.ToString())); break;
					case "escalatedtimestamp": propertyRow.AddValue(GetUpper(mEscalatedTimeStamp.ToString(Thread.CurrentThread.CurrentCulture.DateTimeFormat))); break;
					case "name": propertyRow.AddValue(GetUpper(mName)); break;
					case "description": propertyRow.AddValue(GetUpper(XmlConvert.DecodeName(mDescription))); break;
					case "comments": propertyRow.AddValue(GetUpper(XmlConvert.DecodeName(mComments))); break;
					case "status": propertyRow.AddValue(GetUpper(ProcessFlow.mResourceManager.GetString("s_Label" + mStatus.ToString(),ProcessFlow.mCultureInfo))); break;					
					case "action":
						if(mAction == Actions.Mixed)					
							propertyRow.AddValue(GetUpper(ProcessFlow.mResourceManager.GetString("s_Label" + Actions.None.ToString(),ProcessFlow.mCultureInfo)));															
						else
							propertyRow.AddValue(GetUpper(ProcessFlow.mResourceManager.GetString("s_Label" + mAction.ToString(), ProcessFlow.mCultureInfo)));					
					break;					
					case "type": propertyRow.AddValue(""); break;
					case "commentschanged": propertyRow.AddValue(GetUpper(mCommentsChanged.ToString(Thread.CurrentThread.CurrentCulture.DateTimeFormat))); break;
					case "statuschanged": propertyRow.AddValue(GetUpper(mStatusChanged.ToString(Thread.CurrentThread.CurrentCulture.DateTimeFormat))); break;
					case "actionchanged": propertyRow.AddValue(GetUpper(mActionChanged.ToString(Thread.CurrentThread.CurrentCulture.DateTimeFormat))); break;
					default: propertyRow.AddValue(GetUpper(mVisibleProperties[sse.Value])); break;
				}				
			}
			((ArrayList)Settings.ReturnValuesByStep[CurrentStepGuid]).Add(propertyRow);
			
			// Forwarded targets add their rows under the same step, so one step's list holds this
			// member followed by everything forwarded from it.
			foreach(Target forwarded in mForwards)
			{
				forwarded.CollectPropertyRows(CurrentStepGuid, Settings);
			}
		}
		
		/// <summary>
		/// Writes the &lt;member&gt; element that the XML constructor reads back: core fields as
		/// attributes, then visibleproperties, hiddenproperties and targets, each written even when
		/// empty. Timestamps use the invariant sortable pattern yyyy-MM-ddTHH:mm:ss, and an unset
		/// MinValue is written too and read back as MinValue.
		/// </summary>
		public string ToXML()
		{
			string rtnValue = "";
			// Comments and description are decoded with XmlConvert.DecodeName and then escaped, so
			// each attribute holds their plain text.
			rtnValue += "<member name=\"" + SecurityElement.Escape(mName) + "\" status=\"" + mStatus.ToString() + "\" comments=\"" + SecurityElement.Escape(XmlConvert.DecodeName(mComments)) + "\"" + " description=\"" + SecurityElement.Escape(XmlConvert.DecodeName(mDescription)) + "\"" + " action=\"" + mAction.ToString() + "\"" + " actionchanged=\"" + mActionChanged.ToString("s", CultureInfo.InvariantCulture) +  "\"" + " statuschanged=\"" + mStatusChanged.ToString("s", CultureInfo.InvariantCulture) + "\"" + " commentschanged=\"" + mCommentsChanged.ToString("s", CultureInfo.InvariantCulture) + "\"" + " escalated=\"" + mEscalated.ToString() + "\"" + " escalatedtimestamp=\"" + mEscalatedTimeStamp.ToString("s", CultureInfo.InvariantCulture) +  "\">";
			rtnValue += "<visibleproperties>";
			foreach(StringStringEntry sse in mVisibleProperties)
			{
				rtnValue += "<property name=\"" + SecurityElement.Escape(sse.Key) + "\">" + SecurityElement.Escape(sse.Value) + "</property>";
			}
			rtnValue += "</visibleproperties>";
			rtnValue += "<hiddenproperties>";
			foreach(StringStringEntry sse in mHiddenProperties)
			{
				rtnValue += "<property name=\"" + SecurityElement.Escape(sse.Key) + "\">" + SecurityElement.Escape(sse.Value) + "</property>";
			}
			rtnValue += "</hiddenproperties>";
			rtnValue += "<targets>";
			foreach(Target fwdTarget in mForwards)
			{
				// Each forward appends its own ToXML output inside the targets element.
				rtnValue += fwdTarget.ToXML();
			}
			rtnValue += "</targets>";
			rtnValue += "</member>";
			return rtnValue;

		}
		
		/// <summary>
		/// Creates a new target from the given values and attaches it as a forward; setting Status
		/// through the property also updates StatusChanged. User targets pass true as the last
		/// constructor argument and groups pass false. The new target gets no step, this member's
		/// parent target, and this member as its parent member.
		/// </summary>
		public Target AddForwarded(string Name, string Description, Types Type, Actions Action, Statuses Status)
		{			
			this.Status = Statuses.Forwarded;			
			Target fwd = null;
			switch (Type)
			{				
				case Types.User: fwd = new Target(Name, Description, Type, Action, Status, "", true); break;
				case Types.Group: fwd = new Target(Name, Description, Type, Action, Status, "", false); break;				
			}
			fwd.OverrideParents(null, mParentTarget, this);
			mForwards.Add(fwd);
			return fwd;			
		}

		/// <summary>
		/// Attaches an existing target as a forward. Status is set to Forwarded before the checks,
		/// so a rejected user target still leaves Status changed. A user-type target must hold
		/// exactly one member, while other types are attached without that check.
		/// </summary>
		public void AddForwarded(Target ForwardedTarget)
		{					
			if(ForwardedTarget == null) throw new InvalidParameterException("Unable to add the new target to the array - can not add null objects.");			
			this.Status = Statuses.Forwarded;
			switch (ForwardedTarget.Type)
			{				
				case Types.User: 					
					if(ForwardedTarget.Members.Count != 1) throw new InvalidParameterException("Unable to add the target to the array of forwards - this target is of type 'user', but it doesn't contain exactly one member.");
					ForwardedTarget.OverrideParents(null, mParentTarget, this);
					mForwards.Add(ForwardedTarget);
					break;				
				default:
					ForwardedTarget.OverrideParents(null, mParentTarget, this);
					mForwards.Add(ForwardedTarget);
					break;
			}						
		}

		/// <summary>
		/// Works like AddForwarded(Target) but marks this member Redirected. Redirected targets go
		/// into the same forward list, so only Status tells the two kinds apart.
		/// </summary>
		public void AddRedirected(Target RedirectedTarget)
		{					
			if(RedirectedTarget == null) throw new InvalidParameterException("Unable to add the new target to the array - can not add null objects.");			
			this.Status = Statuses.Redirected;
			switch (RedirectedTarget.Type)
			{				
				case Types.User: 					
					if(RedirectedTarget.Members.Count != 1) throw new InvalidParameterException("Unable to add the target to the array of forwards - this target is of type 'user', but it doesn't contain exactly one member.");
					RedirectedTarget.OverrideParents(null, mParentTarget, this);
					mForwards.Add(RedirectedTarget);
					break;				
				default:
					RedirectedTarget.OverrideParents(null, mParentTarget, this);
					mForwards.Add(RedirectedTarget);
					break;
			}						
		}

		public Target ParentTarget
		{
			get {return mParentTarget;}
		}

		public Member ParentMember
		{
			get {return mParentMember;}
		}

		/// <summary>
		/// Moves this member under a new target and parent member, then updates each forwarded
		/// target. Each one keeps its own step, takes NewParentTarget as its parent target and this
		/// member as its parent member, matching what AddForwarded sets.
		/// </summary>
		internal void OverrideParents(Target NewParentTarget, Member NewParentMember)
		{
			mParentMember = NewParentMember;
			mParentTarget = NewParentTarget;
			foreach(Target childTarget in mForwards)
			{
				childTarget.OverrideParents(childTarget.ParentStep, NewParentTarget, this);
			}
		}

		public StringStringHashtable VisibleProperties
		{
			get {return mVisibleProperties;}
		}

		public StringStringHashtable HiddenProperties
		{
			get {return mHiddenProperties;}
		}

		public TargetArrayList Forwards
		{
			get {return mForwards;}
		}

		public string Name
		{
			get {return mName;}			
		}

		public Statuses Status
		{
			get {return mStatus;}
			// Every assignment stamps StatusChanged with the current local time, even when the
			// value is unchanged.
			set 
			{
				mStatus = value;
				mStatusChanged = DateTime.Now;
			}
		}

		public Actions Action
		{
			get {return mAction;}
			set 
			{
				mAction = value;
				mActionChanged = DateTime.Now;
			}
		}

		public string Comments
		{
			get {return mComments;}
			set 
			{
				mComments = value;
				mCommentsChanged = DateTime.Now;
			}
		}

		public string Description
		{
			get {return mDescription;}
			// Unlike Status, Action and Comments, setting the description records no timestamp.
			set {mDescription = value;}
		}

		public string Guid
		{
			get {return mGUID;}
		}

		/// <summary>
		/// Returns the DateTime when this member's action was last changed
		/// </summary>
		public DateTime ActionChanged
		{
			get {return mActionChanged;}
		}

		/// <summary>
		/// Returns the DateTime when this member's status was last changed
		/// </summary>
		public DateTime StatusChanged
		{
			get {return mStatusChanged;}
		}
		
		/// <summary>
		/// Returns the DateTime when this member's comments were last changed
		/// </summary>
		public DateTime CommentsChanged
		{
			get {return mCommentsChanged;}
		}

		/// <summary>
		/// Returns a forwarded target with this guid
		/// </summary>
		/// <param name="Guid">The guid of the target to search for</param>
		public Target FindForwardedTarget(string Guid)
		{
			Target rtnValue;
			// Depth-first search: each forward is compared directly, then searched through its own
			// FindTarget before the next forward is tried. The first match in list order wins, and
			// null means no match anywhere below this member.
			foreach(Target t in mForwards)
			{
				if(t.Guid == Guid) return t;
				rtnValue = t.FindTarget(Guid);				
				if(rtnValue != null) return rtnValue;
			}
			return null;
		}

		/// <summary>
		/// Loads the Member.htm template embedded in this assembly under its full manifest name and
		/// decodes it as ASCII. A fresh copy is read on every GetHTML call, so the replacements
		/// never alter a shared template. If the resource name does not match, the stream is null
		/// and the call throws.
		/// </summary>
		private string GetTemplate()
		{			
			Assembly asm = GetType().Assembly;			
			Stream s = asm.GetManifestResourceStream("SourceCode.ProcessFlow2005.Runtime.Templates.Member.htm");			
			byte [] myArray = new byte[s.Length];
			s.Read(myArray,0,(int) s.Length); 
			s.Close();
			return Encoding.ASCII.GetString(myArray);			
		}
		
		/// <summary>
		/// Returns the amount of times that this member has been escalated
		/// </summary>
		public int Escalated
		{
			get {return this.mEscalated;}
		}

		/// <summary>
		/// Returns the DateTime when this member was last escalated
		/// </summary>
		public DateTime EscalatedTimeStamp
		{
			get {return this.mEscalatedTimeStamp;}
		}

		/// <summary>
		/// Escalates a member - adds 1 to the number of escalations and updates the escalation timestamp
		/// </summary>
		public void Escalate()
		{
			// A member escalated twice has Escalated = 2, and GetHTML shows that count in the
			// escalated tooltip.
			this.mEscalated++;
			this.mEscalatedTimeStamp = DateTime.Now;
		}

		/// <summary>
		/// Adds to the caller's running totals only through forwarded targets; the member itself
		/// contributes nothing, so a member with no forwards leaves both counters unchanged. The
		/// caller supplies the starting values.
		/// </summary>
		internal void CalculateCompleted(ref int TotalTargetCount, ref int PendingTargetCount)
		{
			foreach(Target t in this.mForwards)
			{			
				t.CalculateCompleted(ref TotalTargetCount, ref PendingTargetCount);
			}		
		}
	}
}
