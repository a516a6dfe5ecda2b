/*
 * Models one node in a tree of assignees: a User or Group target that holds members and child
 * targets, where members can hold forwarded targets of their own. A target is built either from
 * arguments, with no parents, or recursively from a `<target>` XML element. `ToXML` writes it back
 * in the shape that constructor reads. `AddMember`, `AddTarget` and `OverrideParents` attach new
 * nodes and push the step, target and member links down the subtree. `GetHTML` fills embedded HTML
 * templates, while `CollectPropertyRows`, the Find methods and `CalculateCompleted` each walk the
 * same child targets and members recursively.
 */
using System;
using System.Xml;
using System.Resources;
using System.Reflection;
using System.Text;
using System.IO;
using System.Globalization;
using System.Collections;
using System.Threading;
using System.Security;
using SourceCode.ProcessFlow2005.Runtime.Collections.MemberArrayList;
using SourceCode.ProcessFlow2005.Runtime.Collections.TargetArrayList;
using SourceCode.ProcessFlow2005.Runtime.Collections.StringStringHashtable;
using SourceCode.ProcessFlow2005.Runtime.Exceptions;

namespace SourceCode.ProcessFlow2005.Runtime 
{
	/// <summary>
	/// Serializable, so binary serialization carries the whole graph, including the parent
	/// references and both property tables.
	/// </summary>
	[Serializable] public class Target
	{
		/// <summary>
		/// A fresh GUID is made in both constructors, and `ToXML` never writes it. A target loaded
		/// from XML therefore gets a new identity each time.
		/// </summary>
		private string mGUID;
		private string mName;
		/// <summary>
		/// Both constructors store the description after `XmlConvert.DecodeName`, so
		/// "Sales_x0020_Team" is kept as "Sales Team".
		/// </summary>
		private string mDescription;
		private Types mType;
		private Actions mAction;
		private Statuses mStatus;
		private MemberArrayList mMembers;
		private TargetArrayList mTargets;
		/// <summary>
		/// Both property tables are created with a case-insensitive hash provider and comparer, so
		/// "Comments" and "comments" name the same entry.
		/// </summary>
		private StringStringHashtable mVisibleProperties;
		private StringStringHashtable mHiddenProperties;
		/// <summary>
		/// The three parent links stay null after the public constructor. They are set by the XML
		/// constructor or by `OverrideParents`.
		/// </summary>
		private Target mParentTarget;
		private Member mParentMember;
		private Step mParentStep;
		/// <summary>
		/// Escalation count, raised only by `Escalate`. `GetHTML` shows the escalated block only
		/// while it is above zero.
		/// </summary>
		private int mEscalated;
		/// <summary>
		/// `DateTime.MinValue` here means the target has never been escalated.
		/// </summary>
		private System.DateTime mEscalatedTimeStamp;
		/// <summary>
		/// These two stamps are reset to the current time by the `Status` and `Action` setters.
		/// </summary>
		private System.DateTime mStatusChanged;
		private System.DateTime mActionChanged;

		/// <summary>
		/// Accepts only the User and Group types; any other type throws. A Group needs a name that
		/// is not blank, while a User may have an empty name. `CreateMember` matters only for a
		/// User, and all parent links start null until `AddTarget` or `OverrideParents` sets them.
		/// </summary>
		public Target(string Name, string Description, Types Type, Actions Action, Statuses Status, string Comment, bool CreateMember) 
		{
			this.mGUID = System.Guid.NewGuid().ToString() ;
			this.mName = Name;
			this.mDescription = XmlConvert.DecodeName(Description);
			this.mType = Type;

			switch (this.mType)
			{
				case Types.Group:
				case Types.User:
					// A name of only spaces trims to length 0, so "   " is rejected for a Group
					// just like "".
					if (this.mType == Types.Group && this.mName.Trim().Length == 0)
					{
						throw new InvalidValueException("Unable to instantiate a new Target object - the 'Name' parameter contains an invalid value.");		
					}

					this.mAction = Action;
					this.mStatus = Status;
					// Capacity 0 with case-insensitive hashing and comparison, the same setup the
					// XML constructor and `ToXML` rely on.
					this.mVisibleProperties = new StringStringHashtable(0, System.Collections.CaseInsensitiveHashCodeProvider.Default, System.Collections.CaseInsensitiveComparer.Default);
					this.mHiddenProperties = new StringStringHashtable(0, System.Collections.CaseInsensitiveHashCodeProvider.Default, System.Collections.CaseInsensitiveComparer.Default);
					this.mMembers = new MemberArrayList();
					this.mTargets = new TargetArrayList();

					if (this.mType == Types.User)
					{
						if (CreateMember)
						{
							// The single member copies this target's name, status, action and
							// description, plus the supplied comment.
							this.mMembers.Add(new Member(Name, Status, Action, Comment, Description));
						}
					}

					this.mParentTarget = null;
					this.mParentMember = null;
					this.mParentStep = null;
					// Both change stamps start at creation time; the escalation stamp starts at
					// `MinValue`.
					this.mStatusChanged = System.DateTime.Now;
					this.mActionChanged = System.DateTime.Now;
                    
                    this.mEscalated = 0;
                    this.mEscalatedTimeStamp = System.DateTime.MinValue;
				break;
				default:
					throw new InvalidAttributeValueException("Unable to instantiate a new Target object - the 'Type' parameter contains an invalid value.");								
			}
		}

		/// <summary>
		/// Reads a `&lt;target&gt;` element. All nine attributes must be present before any value
		/// is parsed, although the dates and "escalated" may be blank. Child members get this
		/// target and the passed-in `ParentMember`. Child targets recurse with no step, this target
		/// as parent, and the same `ParentMember`, so one member link is carried down the whole
		/// loaded subtree.
		/// </summary>
		internal Target(XmlNode Node, Step ParentStep, Target ParentTarget, Member ParentMember)
		{
			this.mGUID = System.Guid.NewGuid().ToString();

			// Do some validation
			if (Node == null)
			{
				throw new InvalidNodeException("Unable to instantiate a new Target object - the Node is empty.");		
			}
			else
			{
				// Presence is checked first, so a missing attribute is reported even if another
				// attribute's value is also bad.
				if (Node.Attributes.GetNamedItem("name") == null)
				{
					throw new MissingAttributeException("Unable to instantiate a new Target object - the 'name' attribute is missing.");		
				}

				if (Node.Attributes.GetNamedItem("description") == null)
				{
					throw new MissingAttributeException("Unable to instantiate a new Target object - the 'description' attribute is missing.");		
				}

				if (Node.Attributes.GetNamedItem("type") == null)
				{
					throw new MissingAttributeException("Unable to instantiate a new Target object - the 'type' attribute is missing.");		
				}

				if (Node.Attributes.GetNamedItem("status") == null)
				{
					throw new MissingAttributeException("Unable to instantiate a new Target object - the 'status' attribute is missing.");		
				}

				if (Node.Attributes.GetNamedItem("action") == null)
				{
					throw new MissingAttributeException("Unable to instantiate a new Target object - the 'action' attribute is missing.");		
				}

				if (Node.Attributes.GetNamedItem("statuschanged") == null)
				{
					throw new MissingAttributeException("Unable to instantiate a new Target object - the 'statuschanged' attribute is missing.");		
				}

				if (Node.Attributes.GetNamedItem("actionchanged") == null)
				{
					throw new MissingAttributeException("Unable to instantiate a new Target object - the 'actionchanged' attribute is missing.");		
				}
                                
                if (Node.Attributes.GetNamedItem("escalated") == null)
				{
					throw new MissingAttributeException("Unable to instantiate a new Target object - the 'escalated' attribute is missing.");		
				}

                if (Node.Attributes.GetNamedItem("escalatedtimestamp") == null)
				{
					throw new MissingAttributeException("Unable to instantiate a new Target object - the 'escalatedtimestamp' attribute is missing.");		
				}
			}

			this.mName = Node.Attributes.GetNamedItem("name").InnerText;
			this.mDescription = XmlConvert.DecodeName(Node.Attributes.GetNamedItem("description").InnerText);
			// `Enum.Parse` is case-insensitive here, so "current" matches `Current`. An unknown
			// value is not caught, so the `ArgumentException` from `Enum.Parse` propagates
			// unwrapped.
			this.mStatus = (Statuses)System.Enum.Parse(typeof(Statuses), Node.Attributes.GetNamedItem("status").InnerText, true);
			
			// An invalid date is reported with the name of the offending attribute.
			try 
			{
				if (Node.Attributes.GetNamedItem("statuschanged").InnerText.Trim().Length > 0) 
				{
					// ToXML writes dates in the invariant sortable form (2024-03-04T09:30:00),
					// which parses alike in every culture; a date in the current culture's own
					// format is read too. A blank value becomes DateTime.MinValue.
					this.mStatusChanged = System.DateTime.Parse(Node.Attributes.GetNamedItem("statuschanged").InnerText);
				} 
				else
				{
					this.mStatusChanged = System.DateTime.MinValue;
				}
			}
			catch
			{
				throw new InvalidAttributeValueException("Unable to instantiate a new Member object - the 'statuschanged' attribute contains an invalid value.");		
			}
						
			try 
			{
				if (Node.Attributes.GetNamedItem("actionchanged").InnerText.Trim().Length > 0) 
				{
					this.mActionChanged = System.DateTime.Parse(Node.Attributes.GetNamedItem("actionchanged").InnerText);
				} 
				else
				{
					this.mActionChanged = System.DateTime.MinValue;
				}
			}
			catch
			{
				throw new InvalidAttributeValueException("Unable to instantiate a new Member object - the 'actionchanged' attribute contains an invalid value.");		
			}

			this.mAction = (Actions)System.Enum.Parse(typeof(Actions), Node.Attributes.GetNamedItem("action").InnerText, true);
			// Type is parsed after the status, dates and action, so an invalid date is reported
			// before an invalid type.
			this.mType = (Types)System.Enum.Parse(typeof(Types), Node.Attributes.GetNamedItem("type").InnerText, true);

			switch (this.mType)
			{
				case Types.Group:
				case Types.User:
					if (this.mType == Types.Group && this.mName.Trim().Length == 0)
					{
						throw new InvalidAttributeValueException("Unable to instantiate a new Target object - the 'name' attribute contains an invalid value.");		
					}

                    try 
                    {
                        // `int.Parse` uses the current culture; "3" gives 3 and a blank value
                        // gives 0.
                        if (Node.Attributes.GetNamedItem("escalated").InnerText.Trim().Length > 0) 
                        {
                            this.mEscalated = int.Parse(Node.Attributes.GetNamedItem("escalated").InnerText);
                        } 
                        else
                        {
                            this.mEscalated = 0; 
                        }
                    }
                    catch
                    {
                        throw new InvalidAttributeValueException("Unable to instantiate a new Member object - the 'escalated' attribute contains an invalid value (it must be a positive integer).");
                    }
                    
                    try 
                    {
                        // Blank gives `MinValue`, matching the "never escalated" meaning used by
                        // the public constructor.
                        if (Node.Attributes.GetNamedItem("escalatedtimestamp").InnerText.Trim().Length > 0) 
                        {
                            this.mEscalatedTimeStamp = System.DateTime.Parse(Node.Attributes.GetNamedItem("escalatedtimestamp").InnerText);
                        } 
                        else
                        {
                            this.mEscalatedTimeStamp = System.DateTime.MinValue; 
                        }
                    }
                    catch
                    {
                        throw new InvalidAttributeValueException("Unable to instantiate a new Member object - the 'escalatedtimestamp' attribute contains an invalid value.");
                    }
                    
					this.mMembers = new MemberArrayList();
					// The members element is optional. The one-member rule for a User is checked
					// only when that element exists, so a User loaded without it has zero members.
					if (Node.SelectSingleNode("members") != null)
					{
                        foreach (XmlNode MemberNode in Node.SelectSingleNode("members").SelectNodes("member"))
						{
							// Each member is linked to this target and to the member passed into
							// this constructor.
							Member PMember = new Member(MemberNode, this, ParentMember);
							this.mMembers.Add(PMember);
						}
						if (this.mType == Types.User && this.mMembers.Count != 1)
						{
							// Because `ToXML` always writes a members element, a User target must
							// hold exactly one member for its own XML to load again.
							throw new InvalidNodeException("Unable to instantiate a new Target object - this target does not contain exactly 1 member, which is required if the 'type' attribute is set to '" + Types.User.ToString().ToLower() + "'.");		
						}
					}

					this.mTargets = new TargetArrayList();
                    if (Node.SelectSingleNode("targets") != null)
					{
                        foreach (XmlNode TargetNode in Node.SelectSingleNode("targets").SelectNodes("target"))
						{
							// Nested targets get a null step here, whereas `AddTarget` gives them
							// this target's step.
							Target PTarget = new Target(TargetNode, null, this, ParentMember);
							this.mTargets.Add(PTarget);
						}						
					}

					this.mVisibleProperties = new StringStringHashtable(0, System.Collections.CaseInsensitiveHashCodeProvider.Default, System.Collections.CaseInsensitiveComparer.Default);
					if (Node.SelectSingleNode("visibleproperties") != null)
					{
                        foreach (XmlNode PropertyNode in Node.SelectSingleNode("visibleproperties").SelectNodes("property"))
						{
							// Each property element needs a "name" attribute; the element's text
							// becomes the value, stored under the case-insensitive key.
							this.mVisibleProperties.Add(PropertyNode.Attributes.GetNamedItem("name").InnerText, PropertyNode.InnerText);
						}						
					}

					this.mHiddenProperties = new StringStringHashtable(0, System.Collections.CaseInsensitiveHashCodeProvider.Default, System.Collections.CaseInsensitiveComparer.Default);
					if (Node.SelectSingleNode("hiddenproperties") != null)
					{
                        foreach (XmlNode PropertyNode in Node.SelectSingleNode("hiddenproperties").SelectNodes("property"))
						{
							this.mHiddenProperties.Add(PropertyNode.Attributes.GetNamedItem("name").InnerText, PropertyNode.InnerText);
						}						
					}

					// Parent links are assigned last, after all children have been built.
					this.mParentTarget = ParentTarget;
					this.mParentMember = ParentMember;
					this.mParentStep = ParentStep;

				break;
				default:
					throw new InvalidAttributeValueException("Unable to instantiate a new Target object - the 'type' attribute contains an invalid value.");								
			}
		}

		/// <summary>
		/// Builds the element by string concatenation in the attribute and child layout the XML
		/// constructor expects. Name, description and property keys and values pass through
		/// `SecurityElement.Escape`, so `&amp;`, `&lt;`, `&gt;`, quotes and apostrophes are
		/// entity-encoded. Dates use the invariant "s" pattern, such as "2024-03-04T09:30:00".
		/// Empty collections still produce empty wrapper elements. The GUID and parent links are
		/// not written.
		/// </summary>
		public string ToXML()
		{
			string Result = "";
			Result = Result + "<target " +
                "name=\"" + SecurityElement.Escape(this.mName) + "\" " + 
                "type=\"" + this.mType.ToString() + "\" " + 
                "description=\"" + SecurityElement.Escape(XmlConvert.DecodeName(this.mDescription)) + "\" " + 
                "status=\"" + this.mStatus.ToString() + "\" " +
				"action=\"" + this.mAction.ToString() + "\" " +
				"statuschanged=\"" + this.mStatusChanged.ToString("s", CultureInfo.InvariantCulture) + "\" " + 
                "actionchanged=\"" + this.mActionChanged.ToString("s", CultureInfo.InvariantCulture) + "\" " + 
                "escalated=\"" + this.mEscalated.ToString() + "\" " + 
                "escalatedtimestamp=\"" + this.mEscalatedTimeStamp.ToString("s", CultureInfo.InvariantCulture) + "\"" + 
                ">";
			// The constructor finds each child element by name, so the order written here is not
			// required when reading.
			Result = Result + "<visibleproperties>";
			foreach (StringStringEntry E in this.mVisibleProperties)
			{
				Result = Result + "<property name=\"" + SecurityElement.Escape(E.Key) + "\">" + SecurityElement.Escape(E.Value) + "</property>";
			}
			Result = Result + "</visibleproperties>";
			Result = Result + "<hiddenproperties>";
			foreach (StringStringEntry E in this.mHiddenProperties)
			{
				Result = Result + "<property name=\"" + SecurityElement.Escape(E.Key) + "\">" + SecurityElement.Escape(E.Value) + "</property>";
			}
			Result = Result + "</hiddenproperties>";
			Result = Result + "<members>";
			// Members and child targets serialize recursively, so the string holds the whole
			// subtree.
			foreach (Member M in this.mMembers)
			{
				Result = Result + M.ToXML();
			}
			Result = Result + "</members>";
			Result = Result + "<targets>";
			foreach (Target T in this.mTargets)
			{
				Result = Result + T.ToXML();
			}
			Result = Result + "</targets>";
			Result = Result + "</target>";

			return Result;
		}
		
		/// <summary>
		/// The new member is created with this target and this target's parent member, then
		/// `OverrideParents` is called with the same pair before the member is appended.
		/// </summary>
		public Member AddMember(string Name, string Description, string Comments, Actions Action, Statuses Status)
		{
			Member M = new Member(Name, Status, Action, Comments, Description, this, this.mParentMember);
			M.OverrideParents(this, this.mParentMember);
			this.mMembers.Add(M);
			return M;
		}

		/// <summary>
		/// Rejects null. Otherwise it re-links the member to this target and its parent member
		/// before appending it.
		/// </summary>
		public void AddMember(Member NewMember)
		{
			if (NewMember == null)
			{
				throw new InvalidParameterException("Unable to add the new member to the array - can not add null objects.");						
			}
			else
			{
				NewMember.OverrideParents(this, this.mParentMember);
				this.mMembers.Add(NewMember);
			}
		}

		/// <summary>
		/// The child gets its own new GUID and takes this target's step, this target as parent, and
		/// this target's parent member. A User child is created with its single member, while a
		/// Group child gets an empty comment and no member.
		/// </summary>
		public Target AddTarget(string Name, string Description, Types Type, Actions Action, Statuses Status, string Comment)
		{
			Target T = null;
			switch (Type)
			{
				case Types.User:
					// A User target and its member are created with the given name, description and
					// comment.
					T = new Target(Name, Description, Type, Action, Status, Comment, true);
				break;
				case Types.Group:
					T = new Target(Name, Description, Type, Action, Status, "", false);
				break;
			}
			// `OverrideParents` also pushes the new links down into whatever the new target
			// already contains.
			T.OverrideParents(this.mParentStep, this, this.mParentMember);
			this.mTargets.Add(T);
			return T;
		}

		/// <summary>
		/// Sets this node's three links, then cascades. Child targets keep their own step but take
		/// this target as parent and the new parent member. Members take this target and the new
		/// parent member. A change of parent member therefore spreads through every nested target
		/// below.
		/// </summary>
		internal void OverrideParents(Step NewParentStep, Target NewParentTarget, Member NewParentMember)
		{
			this.mParentStep = NewParentStep;
			this.mParentMember = NewParentMember;
			this.mParentTarget = NewParentTarget;
			foreach (Target T in this.mTargets)
			{
				T.OverrideParents(T.ParentStep, this, NewParentMember);
			}
			foreach (Member M in this.mMembers)
			{
				M.OverrideParents(this, NewParentMember);
			}
		}

		/// <summary>
		/// Rejects null. An existing target is moved under this one, taking this target's step and
		/// parent member through the cascading `OverrideParents`.
		/// </summary>
		public void AddTarget(Target ForwardedTarget)
		{
			if (ForwardedTarget == null)
			{
				throw new InvalidParameterException("Unable to add the new target to the array - can not add null objects.");						
			}
			else
			{
				ForwardedTarget.OverrideParents(this.mParentStep, this, this.mParentMember);
				this.mTargets.Add(ForwardedTarget);
			}
		}

		/// <summary>
		/// Returns the live table, so a caller's edits show up in later `ToXML`, `GetHTML` and
		/// `CollectPropertyRows` output.
		/// </summary>
		public StringStringHashtable VisibleProperties
		{
			get
			{
				return this.mVisibleProperties;
			}
		}

		public StringStringHashtable HiddenProperties
		{
			get
			{
				return this.mHiddenProperties;
			}
		}

		/// <summary>
		/// A Group fills the Target.htm template: text placeholders first, then icons by status,
		/// the action and escalation blocks, one repeated block per member, and one per visible
		/// property. A User delegates to its member's HTML. Then, if there are child targets, a
		/// sub-template replaces `[*SERIALTARGETS*]` and each child's recursively rendered HTML
		/// fills a copy of block 2.
		/// </summary>
		public string GetHTML(ResourceManager RM, CultureInfo CI)
		{
			string Result = string.Empty;
			int indexOf_BlockBegin = -1;
			int indexOf_BlockEnd = -1;
			string InstanceBlock = "";
			string TempResult = "";
			int indexOf_ArrowBlockBegin = -1;
			int indexOf_ArrowBlockEnd = -1;
			string ArrowBlock = "";

			switch (this.mType)
			{
				case Types.Group:
					Result = GetTemplate();
					Guid G1 = System.Guid.NewGuid();
					string ControlUniqueId;
					// A GUID string stripped of hyphens and braces leaves 32 hex characters. It
					// fills both the details control name and the icon id, so each rendered group
					// gets distinct ids.
					ControlUniqueId = G1.ToString().Replace("-", "").Replace("{", "").Replace("}", "");
					Result = Result.
						Replace("[*TARGETDETAILSICON*]", "images\\details.gif").
						Replace("[*TARGETDETAILSCONTROLNAME*]", ControlUniqueId).
						Replace("[*TARGETNAME*]", SecurityElement.Escape(this.mName)).
						Replace("[*TARGETDESCRIPTION*]", "").
						Replace("[*TARGETINSTRUCTIONS*]", SecurityElement.Escape(XmlConvert.DecodeName(this.mDescription))).
						Replace("[*TOOLTIP_DETAILS*]", RM.GetString("s_TOOLTIP_DETAILS", CI)).
						Replace("[*TOOLTIP_MEMBERS*]", RM.GetString("s_TOOLTIP_MEMBERS", CI)).
						Replace("[*TARGETCOMMENTS*]", SecurityElement.Escape(XmlConvert.DecodeName(this.mHiddenProperties["Comments"])));

					TemplateHelper.GetBlock("TARGETMEMBERS BLOCK", Result);

					Result = Result.Replace("[*TARGETICONID*]", ControlUniqueId);

					// Icon choice by status. Expired with members and Finished use the closed/open
					// pair; Expired with no members uses the "alone" image for all three icons.
					// `[*SHOWBLANKIMAGE*]` becomes "none" when there are members, else empty;
					// Forwarded and Redirected always set "none".
					switch (this.mStatus)
					{
						case Statuses.Expired:
							if (this.mMembers.Count > 0)
							{
								Result = Result.Replace("[*TARGETICON*]", "images/complete-group-closed.gif").Replace("[*SHOWBLANKIMAGE*]", (this.mMembers.Count > 0 ? "none" : "")).Replace("[*TOOLTIP_STATUS*]", RM.GetString("s_TOOLTIP_STATUS_1", CI)).Replace("[*TARGETOPENIMAGE*]", "images/complete-group-closed.gif").Replace("[*TARGETCLOSEIMAGE*]", "images/complete-group-open.gif");
							}
							else
							{
								Result = Result.Replace("[*TARGETICON*]", "images/complete-group-alone.gif").Replace("[*SHOWBLANKIMAGE*]", (this.mMembers.Count > 0 ? "none" : "")).Replace("[*TOOLTIP_STATUS*]", RM.GetString("s_TOOLTIP_STATUS_1", CI)).Replace("[*TARGETOPENIMAGE*]", "images/complete-group-alone.gif").Replace("[*TARGETCLOSEIMAGE*]", "images/complete-group-alone.gif");
							}
						break;
						case Statuses.Current:
							Result = Result.Replace("[*TARGETICON*]", "images/current-group-closed.gif").Replace("[*SHOWBLANKIMAGE*]", (this.mMembers.Count > 0 ? "none" : "")).Replace("[*TOOLTIP_STATUS*]", RM.GetString("s_TOOLTIP_STATUS_2", CI)).Replace("[*TARGETOPENIMAGE*]", "images/current-group-closed.gif").Replace("[*TARGETCLOSEIMAGE*]", "images/current-group-open.gif");
						break;
						case Statuses.Forwarded:
							Result = Result.Replace("[*TARGETICON*]", "images/current-group-closed.gif").Replace("[*SHOWBLANKIMAGE*]", "none").Replace("[*TOOLTIP_STATUS*]", RM.GetString("s_TOOLTIP_STATUS_3", CI)).Replace("[*TARGETOPENIMAGE*]", "images/current-group-closed.gif").Replace("[*TARGETCLOSEIMAGE*]", "images/current-group-open.gif");
						break;
						case Statuses.Redirected:
							Result = Result.Replace("[*TARGETICON*]", "images/current-group-closed.gif").Replace("[*SHOWBLANKIMAGE*]", "none").Replace("[*TOOLTIP_STATUS*]", RM.GetString("s_TOOLTIP_STATUS_4", CI)).Replace("[*TARGETOPENIMAGE*]", "images/current-group-closed.gif").Replace("[*TARGETCLOSEIMAGE*]", "images/current-group-open.gif");
						break;
						case Statuses.Finished:
							Result = Result.Replace("[*TARGETICON*]", "images/complete-group-closed.gif").Replace("[*SHOWBLANKIMAGE*]", (this.mMembers.Count > 0 ? "none" : "")).Replace("[*TOOLTIP_STATUS*]", RM.GetString("s_TOOLTIP_STATUS_5", CI)).Replace("[*TARGETOPENIMAGE*]", "images/complete-group-closed.gif").Replace("[*TARGETCLOSEIMAGE*]", "images/complete-group-open.gif");
						break;
						case Statuses.Pending:
							// Only when `ProcessFlow.Runtime` is true and members exist does
							// Pending get the closed/open pair. In every other case it uses the
							// single pending-group image.
							if (ProcessFlow.Runtime)
							{
								if (this.mMembers.Count > 0)
								{
									Result = Result.Replace("[*TARGETICON*]", "images/pending-group-closed.gif").Replace("[*TOOLTIP_STATUS*]", RM.GetString("s_TOOLTIP_STATUS_6", CI)).Replace("[*TARGETOPENIMAGE*]", "images/pending-group-closed.gif").Replace("[*TARGETCLOSEIMAGE*]", "images/pending-group-open.gif");
								}
								else
								{
									Result = Result.Replace("[*TARGETICON*]", "images/pending-group.gif").Replace("[*TOOLTIP_STATUS*]", RM.GetString("s_TOOLTIP_STATUS_6", CI)).Replace("[*TARGETOPENIMAGE*]", "images/pending-group.gif").Replace("[*TARGETCLOSEIMAGE*]", "images/pending-group.gif");
								}
							}
							else
							{
								Result = Result.Replace("[*TARGETICON*]", "images/pending-group.gif").Replace("[*TOOLTIP_STATUS*]", RM.GetString("s_TOOLTIP_STATUS_6", CI)).Replace("[*TARGETOPENIMAGE*]", "images/pending-group.gif").Replace("[*TARGETCLOSEIMAGE*]", "images/pending-group.gif");
							}
						break;
					}

                    // The untouched action block is captured first so its copy can be put back
                    // with an icon filled in. None and Mixed remove the block; only None also
                    // fills the action tooltip.
                    InstanceBlock = TemplateHelper.GetBlock("ACTION BLOCK", Result);
					switch (this.mAction)
					{
						case Actions.None:
							Result = TemplateHelper.ReplaceBlock("ACTION BLOCK", "", Result).Replace("[*TOOLTIP_ACTION*]", RM.GetString("s_TOOLTIP_ACTION_1", CI));
						break;
						case Actions.Mixed:
                            Result = TemplateHelper.ReplaceBlock("ACTION BLOCK", "", Result);
						break;
						case Actions.Approved:
                            Result = TemplateHelper.ReplaceBlock("ACTION BLOCK", InstanceBlock.Replace("[*TARGETACTIONICON*]", "images\\accept.gif"), Result).Replace("[*TOOLTIP_ACTION*]", RM.GetString("s_TOOLTIP_ACTION_3", CI));
						break;
						case Actions.Declined:
                            Result = TemplateHelper.ReplaceBlock("ACTION BLOCK", InstanceBlock.Replace("[*TARGETACTIONICON*]", "images\\decline.gif"), Result).Replace("[*TOOLTIP_ACTION*]", RM.GetString("s_TOOLTIP_ACTION_4", CI));
						break;
						case Actions.Completed:
                            Result = TemplateHelper.ReplaceBlock("ACTION BLOCK", InstanceBlock.Replace("[*TARGETACTIONICON*]", "images\\spsattachment.gif"), Result).Replace("[*TOOLTIP_ACTION*]", RM.GetString("s_TOOLTIP_ACTION_5", CI));
						break;
					}
					
                    InstanceBlock = TemplateHelper.GetBlock("ESCALATED BLOCK", Result);
                    // With a count of 2, the tooltip's "[**]" becomes "2" and the escalated icon
                    // block is kept. With 0, the block is removed.
                    if (this.mEscalated > 0)
					{
                        Result = TemplateHelper.ReplaceBlock("ESCALATED BLOCK", InstanceBlock.Replace("[*MEMBERESCALATEDICON*]", "images\\escalated.gif"), Result).Replace("[*TOOLTIP_ESCALATED*]", RM.GetString("s_TOOLTIP_ESCALATED", CI).Replace("[**]", this.mEscalated.ToString()));
					}
					else
					{
                        Result = TemplateHelper.ReplaceBlock("ESCALATED BLOCK", "", Result);
					}

					// 15 is the length of "[*BLOCK BEGIN*]", so the substring is the text between
					// the markers. Both markers must be present in the template, or the
					// `Substring` arguments go negative and it throws.
					indexOf_BlockBegin = Result.IndexOf("[*BLOCK BEGIN*]");
					indexOf_BlockEnd = Result.IndexOf("[*BLOCK END*]");
					InstanceBlock = Result.Substring(indexOf_BlockBegin + 15, (indexOf_BlockEnd - indexOf_BlockBegin) - 15);
                    
					TempResult = "";
					int counter;
					counter = 0;
					string ExplorerString;
					ExplorerString = "";

					// 20 is the length of "[*STYLEBLOCK BEGIN*]". The style block sits inside the
					// member block and is kept for every member but the last.
					int StyleIndexOf_BlockBegin = Result.IndexOf("[*STYLEBLOCK BEGIN*]");
					int StyleIndexOf_BlockEnd = Result.IndexOf("[*STYLEBLOCK END*]");
					string InstanceStyleBlock = Result.Substring(StyleIndexOf_BlockBegin + 20, (StyleIndexOf_BlockEnd - StyleIndexOf_BlockBegin) - 20);
                    string NewInstanceStyleBlock;

					// With 3 members, the first two get explorer1.gif and keep the style block,
					// and the third gets explorer2.gif with the style block removed. With no
					// members the whole block becomes empty.
					foreach (Member M in this.mMembers)
					{
						counter++;
						if (counter < this.mMembers.Count)
						{
							ExplorerString = "images/explorer1.gif";
                            NewInstanceStyleBlock = InstanceStyleBlock;
						}
						else
						{
							ExplorerString = "images/explorer2.gif";
							NewInstanceStyleBlock = "";
						}
						TempResult = TempResult + InstanceBlock.Replace("[*TARGETMEMBERS*]", M.GetHTML(false, RM, CI)).Replace("[*TARGETEXPLORERIMAGE*]", ExplorerString);
                        // Earlier copies have already lost their style markers, so this replace
                        // affects only the copy just appended.
                        TempResult = TempResult.Replace("[*STYLEBLOCK BEGIN*]" + InstanceStyleBlock + "[*STYLEBLOCK END*]", NewInstanceStyleBlock);
					}
					// The marker-wrapped original block is swapped for the accumulated copies,
					// which removes the markers too.
					Result = Result.Replace("[*BLOCK BEGIN*]" + InstanceBlock + "[*BLOCK END*]", TempResult);

					indexOf_BlockBegin = Result.IndexOf("[*BLOCK BEGIN 5*]");
					indexOf_BlockEnd = Result.IndexOf("[*BLOCK END 5*]");
					// 17 is the length of "[*BLOCK BEGIN 5*]"; the same arithmetic applies to
					// blocks 2 and 3 below.
					InstanceBlock = Result.Substring(indexOf_BlockBegin + 17, (indexOf_BlockEnd - indexOf_BlockBegin) - 17);
					TempResult = "";

					// One copy of block 5 per visible property, with the name and value escaped.
					// Hidden properties are not rendered.
					foreach (StringStringEntry S in this.mVisibleProperties)
					{
                        TempResult = TempResult + InstanceBlock.Replace("[*VISIBLEPROPERTIESNAME*]", SecurityElement.Escape(S.Key)).Replace("[*VISIBLEPROPERTIESVALUE*]", SecurityElement.Escape(S.Value));
					}
					Result = Result.Replace("[*BLOCK BEGIN 5*]" + InstanceBlock + "[*BLOCK END 5*]", TempResult);					
					break;
				case Types.User:
					// A User target renders only its single member. One built without a member, or
					// loaded without a members element, renders none but keeps the placeholder
					// for its forwarded targets.
					Result = this.mMembers.Count > 0 ? this.mMembers[0].GetHTML(true, RM, CI) : "[*SERIALTARGETS*]";
					break;
			}

			// Runs for both types, so a User's child targets render after its member's HTML
			// wherever `[*SERIALTARGETS*]` appears.
			if (this.mTargets.Count > 0)
			{
				Result = Result.Replace("[*SERIALTARGETS*]", GetSubTemplate());

				indexOf_BlockBegin = Result.IndexOf("[*BLOCK BEGIN 2*]");
				indexOf_BlockEnd = Result.IndexOf("[*BLOCK END 2*]");
				InstanceBlock = Result.Substring(indexOf_BlockBegin + 17, (indexOf_BlockEnd - indexOf_BlockBegin) - 17);
				TempResult = "";
				foreach (Target T in this.mTargets)
				{
                    // The recursive call renders each child's own children and members first, so
                    // the nesting in the HTML follows the tree.
                    TempResult = TempResult + InstanceBlock.Replace("[*TARGETTARGET*]", T.GetHTML(RM, CI));
				    
					// The first remaining arrow block in the accumulated text loses its markers,
					// keeping its content, and its down-arrow image is filled in. This is repeated
					// once per child.
					indexOf_ArrowBlockBegin = TempResult.IndexOf("[*BLOCK BEGIN 3*]");
					indexOf_ArrowBlockEnd = TempResult.IndexOf("[*BLOCK END 3*]");
					ArrowBlock = TempResult.Substring(indexOf_ArrowBlockBegin + 17, (indexOf_ArrowBlockEnd - indexOf_ArrowBlockBegin) - 17);
					TempResult = TempResult.Replace("[*BLOCK BEGIN 3*]" + ArrowBlock + "[*BLOCK END 3*]", ArrowBlock).Replace("[*TARGETARROWDOWN*]", "images\\Down-Arrow.gif");
				}
				Result = Result.Replace("[*BLOCK BEGIN 2*]" + InstanceBlock + "[*BLOCK END 2*]", TempResult);
			}
			else
			{
				// With no child targets the placeholder is simply removed.
				Result = Result.Replace("[*SERIALTARGETS*]", "");
			}
			
			return Result;
		}

		/// <summary>
		/// Adds one row for this target, then recurses into child targets and then members. The
		/// main value is picked by `Settings.ExpandPropertyName`, and each settings entry's Value
		/// names one extra column. Names match case-insensitively, and unknown names are looked up
		/// in the visible properties. `Settings.ReturnValuesByStep` must already hold an
		/// `ArrayList` under `CurrentStepGuid`.
		/// </summary>
		internal void CollectPropertyRows(string CurrentStepGuid, PropertyGridSettings Settings)
		{
			PropertyRow PR = new PropertyRow(System.DateTime.Now);

			switch (Settings.ExpandPropertyName.ToLower())
			{
				case "escalated":
					PR.MainValue = GetUpper(this.mEscalated.ToString());
					break;
				case "escalatedtimestamp":
					PR.MainValue = GetUpper(this.mEscalatedTimeStamp.ToString(Thread.CurrentThread.CurrentCulture.DateTimeFormat));
					break;
				case "name":
					PR.MainValue = GetUpper(this.mName);
					break;
				case "description":
					PR.MainValue = GetUpper(this.mDescription);
					break;
				// Targets keep no comment, so "comments" is always empty and "commentschanged" is
				// always `MinValue`.
				case "comments":
					PR.MainValue = "";
					break;
				case "status":
					// The label comes from resource key "s_Label" plus the status name, such as
					// "s_LabelCurrent", in `ProcessFlow.mCultureInfo`.
					PR.MainValue = GetUpper(ProcessFlow.mResourceManager.GetString("s_Label" + this.mStatus.ToString(), ProcessFlow.mCultureInfo));
					break;
				case "action":
					// A Mixed action is shown with the label for None.
					if (this.mAction == Actions.Mixed)
					{
						PR.MainValue = GetUpper(ProcessFlow.mResourceManager.GetString("s_Label" + Actions.None.ToString(), ProcessFlow.mCultureInfo));
					}
					else
					{
						PR.MainValue = GetUpper(ProcessFlow.mResourceManager.GetString("s_Label" + this.mAction.ToString(), ProcessFlow.mCultureInfo));
					}
					break;
				case "type":
					PR.MainValue = GetUpper(this.mType.ToString());
					break;
				case "commentschanged":
					PR.MainValue = GetUpper(System.DateTime.MinValue.ToString(Thread.CurrentThread.CurrentCulture.DateTimeFormat));
					break;
				case "statuschanged":
					// Dates are formatted with the current thread culture's date format, unlike
					// the invariant format `ToXML` uses.
					PR.MainValue = GetUpper(this.mStatusChanged.ToString(Thread.CurrentThread.CurrentCulture.DateTimeFormat));
					break;
				case "actionchanged":
					PR.MainValue = GetUpper(this.mActionChanged.ToString(Thread.CurrentThread.CurrentCulture.DateTimeFormat));
					break;
				default:
					// An expand name that is not a built-in field reads that visible property by
					// case-insensitive key.
					PR.MainValue = GetUpper(this.mVisibleProperties[Settings.ExpandPropertyName]);
					break;
			}

			// Columns are added in the enumeration order of `Settings.Settings`, and each one uses
			// the same field mapping as the main value.
			foreach (StringStringEntry Entry in Settings.Settings)
			{
				switch (Entry.Value.ToLower())
				{
					case "escalated":
						PR.AddValue(GetUpper(this.mEscalated.ToString()));						
						break;
					case "escalatedtimestamp":
						PR.AddValue(GetUpper(this.mEscalatedTimeStamp.ToString(Thread.CurrentThread.CurrentCulture.DateTimeFormat)));
						break;
					case "name":
						PR.AddValue(GetUpper(this.mName));
						break;
					case "description":
						PR.AddValue(GetUpper(this.mDescription));
						break;
					case "comments":
						PR.AddValue("");
						break;
					case "status":
						PR.AddValue(GetUpper(ProcessFlow.mResourceManager.GetString("s_Label" + this.mStatus.ToString(), ProcessFlow.mCultureInfo)));
						break;
					case "action":
						if (this.mAction == Actions.Mixed)
						{
							PR.AddValue(GetUpper(ProcessFlow.mResourceManager.GetString("s_Label" + Actions.None.ToString(), ProcessFlow.mCultureInfo)));
						}
						else
						{
							PR.AddValue(GetUpper(ProcessFlow.mResourceManager.GetString("s_Label" + this.mAction.ToString(), ProcessFlow.mCultureInfo)));
						}
						break;
					case "type":
						PR.AddValue(GetUpper(this.mType.ToString()));
						break;
					case "commentschanged":
						PR.AddValue(GetUpper(System.DateTime.MinValue.ToString(Thread.CurrentThread.CurrentCulture.DateTimeFormat)));
						break;
					case "statuschanged":
						PR.AddValue(GetUpper(this.mStatusChanged.ToString(Thread.CurrentThread.CurrentCulture.DateTimeFormat)));
						break;
					case "actionchanged":
						PR.AddValue(GetUpper(this.mActionChanged.ToString(Thread.CurrentThread.CurrentCulture.DateTimeFormat)));
						break;
					default:
						PR.AddValue(GetUpper(this.mVisibleProperties[Entry.Value]));
						break;
				}
			}

			((ArrayList)Settings.ReturnValuesByStep[CurrentStepGuid]).Add(PR);

			foreach (Target T in this.mTargets)
			{
				T.CollectPropertyRows(CurrentStepGuid, Settings);
			}
			foreach (Member M in this.mMembers)
			{
				M.CollectPropertyRows(CurrentStepGuid, Settings);
			}
		}
		
		#region Properties
		public TargetArrayList Targets
		{
			get
			{
				return this.mTargets;
			}
		}

		public MemberArrayList Members
		{
			get
			{
				return this.mMembers;
			}
		}

		public Member ParentMember
		{
			get
			{
				return this.mParentMember;
			}
		}

		public Target ParentTarget
		{
			get
			{
				return this.mParentTarget;
			}
		}

		public Step ParentStep
		{
			get
			{
				return this.mParentStep;
			}
		}

		public string Name
		{
			get
			{
				return this.mName;
			}
		}

		public string Description
		{
			get
			{
				return this.mDescription;
			}
			// Stored as given: unlike the constructors, the setter applies no `DecodeName`.
			set
			{
				this.mDescription = value;
			}
		}

		public Types Type
		{
			get
			{
				return this.mType;
			}
		}

		public Statuses Status
		{
			get
			{
				return this.mStatus;
			}
			// Setting the status, even to its current value, stamps `StatusChanged` with the
			// current time.
			set
			{
				this.mStatus = value;
				this.mStatusChanged = System.DateTime.Now;
			}
		}

        public Actions Action
        {
			get
			{
				return this.mAction;
			}
			// Setting the action, even to its current value, stamps `ActionChanged` with the
			// current time.
			set
			{
				this.mAction = value;
				this.mActionChanged = System.DateTime.Now;
			}
		}

		
		public string Guid
		{
			get
			{
				return this.mGUID;
			}
		}

		public System.DateTime ActionChanged
		{
			get
			{
				return this.mActionChanged;
			}
		}

		public System.DateTime StatusChanged
		{
			get
			{
				return this.mStatusChanged;
			}
		}
		#endregion

		/// <summary>
		/// Depth-first search that does not compare this target's own GUID. Each child target is
		/// checked, then its subtree, before the next child. After that, each member's forwarded
		/// targets are searched through `FindForwardedTarget`. Returns the first match, or null.
		/// </summary>
		public Target FindTarget(string Guid)
		{
			foreach (Target T in this.mTargets)
			{
                if (T.Guid == Guid)
                {
                    return T;
                }
                else
                {
                    Target TempTarget;
                    TempTarget = T.FindTarget(Guid);
                    if(TempTarget != null)
                    {
                        return TempTarget;
                    }
                }                
			}

			foreach (Member M in this.mMembers)
			{
                Target TempTarget;
                TempTarget = M.FindForwardedTarget(Guid);
                if (TempTarget != null)
				{
					return TempTarget;
				}
			}

			return null;
		}

		/// <summary>
		/// Checks each member and then the targets that member forwarded to, before moving to the
		/// next member. Child targets are searched afterwards. Returns the first GUID match, or
		/// null.
		/// </summary>
		public Member FindMember(string Guid)
		{
			foreach (Member M in this.mMembers)
			{
                if(M.Guid == Guid)
                {
                    return M;
                }
                else
                {
                    foreach (Target T in M.Forwards)
                    {
                        Member Tempmember = T.FindMember(Guid);
                        if (Tempmember != null)
                        {
                            return Tempmember;
                        }
                    }
                }
			}

			foreach (Target T in this.mTargets)
            {
                Member Tempmember = T.FindMember(Guid);
                if (Tempmember != null)
                {
                    return Tempmember;
                }
			}

			return null;
		}

		/// <summary>
		/// Appends every member in the subtree whose status equals `WithStatus`, in walk order, and
		/// also searches the forwarded targets of non-matching members. `Result` must already be a
		/// list; it is only added to, never replaced.
		/// </summary>
		public void FindMembers(Statuses WithStatus, ref MemberArrayList Result)
		{
			foreach (Member M in this.mMembers)
			{
                if (M.Status == WithStatus)
                {
                    Result.Add(M);
                }

                foreach (Target T in M.Forwards)
                {
                    T.FindMembers(WithStatus, ref Result);
                }
			}

			foreach (Target T in this.mTargets)
			{
				T.FindMembers(WithStatus, ref Result);
			}

		}

		/// <summary>
		/// Reads the whole embedded Target.htm on every call and decodes it as ASCII, so any byte
		/// above 0x7F becomes '?'.
		/// </summary>
		private string GetTemplate()
		{
			string ResourceName = "SourceCode.ProcessFlow2005.Runtime.Templates.Target.htm";
			Assembly Assembly = this.GetType().Assembly;
			Stream InputStream = Assembly.GetManifestResourceStream(ResourceName);
			byte[] ByteArray = new Byte[InputStream.Length];
			InputStream.Read(ByteArray, 0, (int)InputStream.Length);
			InputStream.Close();
			return Encoding.ASCII.GetString(ByteArray);
		}

        #region Escalations
        /// <summary>
        /// Each call adds one to the count and records the current time.
        /// </summary>
        public void Escalate()
        {
            mEscalated++;
            mEscalatedTimeStamp = System.DateTime.Now; 
        }

        #region Completion percentage

        /// <summary>
        /// Counts this target once in the total and once as pending when its status is Pending or
        /// Current, then adds child targets and members. A group with two child targets, one of
        /// them Current, adds 3 to the total and 1 to pending before its members are counted.
        /// </summary>
        internal void CalculateCompleted(ref int TotalTargetCount, ref int PendingTargetCount)
        {
            TotalTargetCount += 1;
            if (mStatus == Statuses.Pending || mStatus == Statuses.Current)
            {
                PendingTargetCount += 1;
            }
            foreach (Target T in mTargets)
            {
                T.CalculateCompleted(ref TotalTargetCount, ref PendingTargetCount);
            }
            foreach (Member M in mMembers)
            {
                M.CalculateCompleted(ref TotalTargetCount, ref PendingTargetCount);
            }
        }

        #endregion

        public int Escalated
        {
            get
            {
                return mEscalated;
            }
        }

        public DateTime EscalatedTimeStamp
        {
            get
            {
                return mEscalatedTimeStamp;
            }
        }

        #endregion

        /// <summary>
        /// Same loading as `GetTemplate`, for TargetTarget.htm. That sub-template must contain
        /// blocks 2 and 3 for `GetHTML` to split it.
        /// </summary>
        private string GetSubTemplate()
		{
			string ResourceName = "SourceCode.ProcessFlow2005.Runtime.Templates.TargetTarget.htm";
			Assembly Assembly = this.GetType().Assembly;
			Stream InputStream = Assembly.GetManifestResourceStream(ResourceName);
			byte[] ByteArray = new Byte[InputStream.Length];
			InputStream.Read(ByteArray, 0, (int)InputStream.Length);
			InputStream.Close();
			return Encoding.ASCII.GetString(ByteArray);
		}

		/// <summary>
		/// Upper-cases only the first character, using the current culture: "pending" becomes
		/// "Pending" and "a" becomes "A". Null or empty input gives "".
		/// </summary>
		private string GetUpper(string S)
		{
			if (S == null)
			{
				return "";
			}
			else
			{
				if (S.Length == 0)
				{
					return "";
				}
				else
				{
					if (S.Length == 1)
					{
						return S.Substring(0, 1).ToUpper();
					}
					else
					{
						return S.Substring(0, 1).ToUpper() + S.Substring(1);
					}
				}
			}

		}

	}
}
