/*
 * Represents one step of a process flow. A step has a name, a description, a number, a list of
 * targets, visible and hidden property tables, and an escalation count with the time it was last
 * escalated. A step can be built from arguments or read from a step XML element, and ToXML writes
 * that same element shape back, so the reading constructor and ToXML must stay matched. Lookups,
 * completion counting and property-row collection walk the targets in list order and hand the work
 * to each Target. GetHTML fills an embedded HTML template with the step's fields and adds one
 * repeated block per target.
 */
using System;
using System.Collections;
using System.Security;
using System.Threading;
using System.Xml;
using SourceCode.ProcessFlow2005.Runtime.Collections.StringStringHashtable;
using SourceCode.ProcessFlow2005.Runtime.Exceptions;

namespace SourceCode.ProcessFlow2005.Runtime
{
    /// <summary>
    /// Being serializable means every field, including the targets and both property tables, is
    /// written when a Step is serialized.
    /// </summary>
    [Serializable()]
    public class Step
    {
        #region Fields

        /// <summary>
        /// Both constructors set this to a new GUID, and ToXML does not write it, so a step read
        /// back from XML gets a different Guid than the one that was saved.
        /// </summary>
        private string mGUID;

        private string mName;
        private string mDescription;
        /// <summary>
        /// Read with UInt64.Parse and written with its default ToString, so it keeps the full
        /// unsigned 64-bit range through a round trip.
        /// </summary>
        private ulong mNumber;

        private Collections.TargetArrayList.TargetArrayList mTargets;
        private Target mCurrentTarget;

        /// <summary>
        /// Both tables are built with the case-insensitive hash provider and comparer, so keys such
        /// as "Color" and "color" refer to the same entry.
        /// </summary>
        private StringStringHashtable mVisibleProperties;
        private StringStringHashtable mHiddenProperties;

        /// <summary>
        /// Counts calls to Escalate; zero means the step has not been escalated, and GetHTML shows
        /// the escalated block only when this is above zero.
        /// </summary>
        private int mEscalated;
        /// <summary>
        /// DateTime.MinValue stands for "never escalated", and the XML reader maps an empty
        /// timestamp attribute back to it.
        /// </summary>
        private DateTime mEscalatedTimeStamp;

        #endregion

        #region Methods

        public Step(string Name, string Description, ulong Number)
        {
            mGUID = System.Guid.NewGuid().ToString();

            // DecodeName turns _xHHHH_ escapes back into characters, so "My_x0020_Step" becomes
            // "My Step".
            mName = XmlConvert.DecodeName(Name);

            // A name that is empty or only whitespace is rejected, so every constructed Step has a
            // visible name.
            if (Name.Trim().Length == 0)
            {
                throw new InvalidAttributeValueException("Unable to instantiate a new Step object - the 'Name' parameter contains an invalid value.");
            }

            mDescription = XmlConvert.DecodeName(Description);
            mCurrentTarget = null;
            mNumber = Number;
            mVisibleProperties = new StringStringHashtable(0, CaseInsensitiveHashCodeProvider.Default, CaseInsensitiveComparer.Default);
            mHiddenProperties = new StringStringHashtable(0, CaseInsensitiveHashCodeProvider.Default, CaseInsensitiveComparer.Default);
            mTargets = new Collections.TargetArrayList.TargetArrayList();
            mCurrentTarget = null;
            mEscalated = 0;
            mEscalatedTimeStamp = DateTime.MinValue;
        }

        /// <summary>
        /// All five attributes must be present before any of them is parsed. Description, escalated
        /// and escalatedtimestamp may be empty strings, but the name must have non-whitespace
        /// content.
        /// </summary>
        internal Step(XmlNode Node)
        {
            mGUID = System.Guid.NewGuid().ToString();

            if (Node == null)
            {
                throw new InvalidNodeException("Unable to instantiate a new Step object - the Node is empty.");
            }
            if (Node.Attributes.GetNamedItem("name") == null)
            {
                throw new MissingAttributeException("Unable to instantiate a new Step object - the 'name' attribute is missing.");
            }
            if (Node.Attributes.GetNamedItem("description") == null)
            {
                throw new MissingAttributeException("Unable to instantiate a new Step object - the 'description' attribute is missing.");
            }
            if (Node.Attributes.GetNamedItem("number") == null)
            {
                throw new MissingAttributeException("Unable to instantiate a new Step object - the 'number' attribute is missing.");
            }
            if (Node.Attributes.GetNamedItem("escalated") == null)
            {
                throw new MissingAttributeException("Unable to instantiate a new Step object - the 'escalated' attribute is missing.");
            }
            if (Node.Attributes.GetNamedItem("escalatedtimestamp") == null)
            {
                throw new MissingAttributeException("Unable to instantiate a new Step object - the 'escalatedtimestamp' attribute is missing.");
            }
            mName = XmlConvert.DecodeName(Node.Attributes.GetNamedItem("name").InnerText);
            if (mName.Trim().Length == 0)
            {
                throw new InvalidAttributeValueException("Unable to instantiate a new Step object - the 'name' attribute contains an invalid value.");
            }
            mDescription = XmlConvert.DecodeName(Node.Attributes.GetNamedItem("description").InnerText);
            // A bad or out-of-range number is not wrapped, so the parse exception itself reaches
            // the caller.
            mNumber = UInt64.Parse(Node.Attributes.GetNamedItem("number").InnerText);

            try
            {
                // An empty attribute means zero escalations; text that does not parse is reported
                // as an InvalidAttributeValueException.
                if (Node.Attributes.GetNamedItem("escalated").InnerText.Trim().Length > 0)
                {
                    mEscalated = Int32.Parse(Node.Attributes.GetNamedItem("escalated").InnerText);
                }
                else
                {
                    mEscalated = 0;
                }
            }
            catch
            {
                throw new InvalidAttributeValueException("Unable to instantiate a new Member object - the 'escalated' attribute contains an invalid value (it must be a positive integer).");
            }
            try
            {
                if (Node.Attributes.GetNamedItem("escalatedtimestamp").InnerText.Trim().Length > 0)
                {
                    // ToXML writes the invariant sortable form, which parses alike in every
                    // culture; a date in the current culture's own format is read too.
                    mEscalatedTimeStamp = DateTime.Parse(Node.Attributes.GetNamedItem("escalatedtimestamp").InnerText);
                }
                else
                {
                    mEscalatedTimeStamp = DateTime.MinValue;
                }
            }
            catch
            {
                throw new InvalidAttributeValueException("Unable to instantiate a new Member object - the 'escalated' attribute contains an invalid value.");
            }
            mTargets = new Collections.TargetArrayList.TargetArrayList();
            // The targets, visibleproperties and hiddenproperties child elements are all optional,
            // and a missing one leaves that collection empty.
            if (Node.SelectSingleNode("targets") != null)
            {
                foreach (XmlNode TargetNode in Node.SelectSingleNode("targets").SelectNodes("target"))
                {
                    // Each target is created with this step as its parent, so targets read from
                    // XML belong to the step without a separate OverrideParents call.
                    Target T = new Target(TargetNode, this, null, null);
                    mTargets.Add(T);
                }
            }
            mVisibleProperties = new StringStringHashtable(0, CaseInsensitiveHashCodeProvider.Default, CaseInsensitiveComparer.Default);
            if (Node.SelectSingleNode("visibleproperties") != null)
            {
                foreach (XmlNode PropertyNode in Node.SelectSingleNode("visibleproperties").SelectNodes("property"))
                {
                    // The property name comes from the name attribute and the value comes from the
                    // element text, which mirrors how ToXML writes them.
                    mVisibleProperties.Add(PropertyNode.Attributes.GetNamedItem("name").InnerText, PropertyNode.InnerText);
                }
            }
            mHiddenProperties = new StringStringHashtable(0, CaseInsensitiveHashCodeProvider.Default, CaseInsensitiveComparer.Default);
            if (Node.SelectSingleNode("hiddenproperties") != null)
            {
                foreach (XmlNode PropertyNode in Node.SelectSingleNode("hiddenproperties").SelectNodes("property"))
                {
                    mHiddenProperties.Add(PropertyNode.Attributes.GetNamedItem("name").InnerText, PropertyNode.InnerText);
                }
            }
            mCurrentTarget = null;
        }

        /// <summary>
        /// Accepts any target type, gives the target an empty comment and the false flag, and
        /// unlike the other overloads does not call OverrideParents.
        /// </summary>
        public Target AddTarget(string Name, string Description, Types Type, Actions Action, Statuses Status)
        {
            Target NewTarget = new Target(Name, Description, Type, Action, Status, "", false);
            mTargets.Add(NewTarget);
            return NewTarget;
        }
        /// <summary>
        /// Only user targets are allowed here. The target gets the given comment and the true flag,
        /// and it is re-parented to this step before it is stored.
        /// </summary>
        public Target AddTarget(string Name, string Description, Types Type, Actions Action, Statuses Status, string Comment)
        {
            if (Type != Types.User)
            {
                throw new InvalidParameterException("Unable to add the new target - the 'type' parameter must be set to 'user'.");
            }
            Target NewTarget = new Target(Name, Description, Type, Action, Status, Comment, true);
            NewTarget.OverrideParents(this, null, null);
            mTargets.Add(NewTarget);
            return NewTarget;
        }
        /// <summary>
        /// An existing target is re-parented to this step before it is added, so it now points to
        /// this step whatever its earlier parents were.
        /// </summary>
        public void AddTarget(Target NewTarget)
        {
            if (NewTarget == null)
            {
                throw new InvalidParameterException("Unable to add the new target to the array - can not add null objects.");
            }
            NewTarget.OverrideParents(this, null, null);
            mTargets.Add(NewTarget);
        }

        #endregion

        #region Properties

        /// <summary>
        /// Returns the live table, so entries added through it are written by the next ToXML call.
        /// </summary>
        public StringStringHashtable VisibleProperties
        {
            get 
            {
                return mVisibleProperties;
            }
        }
        public StringStringHashtable HiddenProperties
        {
            get 
            {
                return mHiddenProperties;
            }
        }

        /// <summary>
        /// The constructors set this to null and nothing else in the class changes it; ToXML does
        /// not write it.
        /// </summary>
        public Target CurrentTarget
        {
            get
            {
                return mCurrentTarget;
            }
            set
            {
                mCurrentTarget = value;
            }
        }

        /// <summary>
        /// Builds the element by string concatenation. Each text value passes through
        /// SecurityElement.Escape, which turns &lt;, &gt;, &amp;, " and ' into entities. The
        /// property and target sections are always written, even when they are empty, and each
        /// target's own ToXML is appended in list order.
        /// </summary>
        public string ToXML()
        {
            string XML = "";

            // The timestamp is written in the invariant sortable form (2024-03-04T09:30:00),
            // which the constructor that reads XML parses back in any culture.
            XML += "<step name=\"" + SecurityElement.Escape(mName) + "\" description=\"" + SecurityElement.Escape(mDescription) + "\" number=\"" + mNumber + "\" escalated=\"" + mEscalated.ToString() + "\" escalatedtimestamp=\"" + SecurityElement.Escape(mEscalatedTimeStamp.ToString("s", System.Globalization.CultureInfo.InvariantCulture)) + "\">";
            XML += "<visibleproperties>";
            foreach (StringStringEntry Entry in mVisibleProperties)
            {
                XML += "<property name=\"" + SecurityElement.Escape(Entry.Key) + "\">" + SecurityElement.Escape(Entry.Value) + "</property>";
            }
            XML += "</visibleproperties>";
            XML += "<hiddenproperties>";
            foreach (StringStringEntry Entry in mHiddenProperties)
            {
                XML += "<property name=\"" + SecurityElement.Escape(Entry.Key) + "\">" + SecurityElement.Escape(Entry.Value) + "</property>";
            }
            XML += "</hiddenproperties>";
            XML += "<targets>";
            foreach (Target T in mTargets)
            {
                XML += T.ToXML();
            }
            XML += "</targets>";
            XML += "</step>";
            return XML;
        }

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

        public Collections.TargetArrayList.TargetArrayList Targets
        {
            get
            {
                return mTargets;
            }
        }

        public ulong Number
        {
            get
            {
                return mNumber;
            }
        }

        public string Name
        {
            get
            {
                return XmlConvert.DecodeName(mName);
            }
        }

        public string Description
        {
            get
            {
                return mDescription;
            }
        }

        public string Guid
        {
            get
            {
                return mGUID;
            }
        }

        /// <summary>
        /// The count is incremented and the stamp is set to local time, so the count tracks how
        /// many times the step has been escalated.
        /// </summary>
        public void Escalate()
        {
            mEscalated++;
            mEscalatedTimeStamp = DateTime.Now;
        }

        #endregion

        #region HTML

        /// <summary>
        /// Puts a new ArrayList under this step's GUID, replacing any earlier entry for it, and
        /// then hands that GUID to each target so their rows can be filed under this step.
        /// </summary>
        internal void CollectPropertyRows(PropertyGridSettings Settings)
        {
            Settings.ReturnValuesByStep[mGUID] = new ArrayList();
            foreach (Target T in mTargets)
            {
                T.CollectPropertyRows(mGUID, Settings);
            }
        }

        /// <summary>
        /// The template's placeholders are filled in this order: name and description first, then
        /// the escalated block, then the target repeater, which is wrapped in BLOCK BEGIN and BLOCK
        /// END markers.
        /// </summary>
        public string GetHTML(System.Resources.ResourceManager RM, System.Globalization.CultureInfo CI)
        {
            //get the main template
            string Template = GetTemplate();

            string Text = mDescription;
            // Long descriptions are cut for display. For example, a 300-character description
            // shows its first 280 characters plus "...", and the full text goes into the label's
            // title tooltip.
            if (Text.Length > 280)
            {
                Text = Text.Substring(0, 280);
                Text += "...";
            }

            Text = "<label title='" + SecurityElement.Escape(mDescription) + "'>" + SecurityElement.Escape(Text) + "</label>";

            Template = Template.Replace("[*STEPNAME*]", SecurityElement.Escape(mName)).Replace("[*STEPDESCRIPTION*]", Text);

            //get the block for escalated
            string Block = TemplateHelper.GetBlock("ESCALATED BLOCK", Template);

            // When the step is escalated, the block is kept with the icon path filled in, and the
            // tooltip's [**] is replaced by the count. Otherwise the whole block is removed.
            if (mEscalated > 0)
            {
                Template = TemplateHelper.ReplaceBlock("ESCALATED BLOCK", Block.Replace("[*MEMBERESCALATEDICON*]", "images\\escalated.gif"), Template);
                Template = Template.Replace("[*TOOLTIP_ESCALATED*]", RM.GetString("s_TOOLTIP_ESCALATED", CI).Replace("[**]", mEscalated.ToString()));
            }
            else
            {
                Template = TemplateHelper.ReplaceBlock("ESCALATED BLOCK", "", Template);
            }

            // Insert the Targets
            int BeginPos = Template.IndexOf("[*BLOCK BEGIN*]");
            int EndPos = Template.IndexOf("[*BLOCK END*]");
            // The 15 is the length of "[*BLOCK BEGIN*]". For example, with the begin marker at
            // index 100 and the end marker at 140, the text taken starts at index 115 and is 25
            // characters long.
            string RepeaterBlock = Template.Substring(BeginPos + 15, EndPos - BeginPos - 15);
            string RepeaterOutput = "";
            foreach (Target T in mTargets)
            {
                RepeaterOutput += RepeaterBlock.Replace("[*TARGETS*]", T.GetHTML(RM, CI));
            }
            // The whole marked region is replaced by one copy of the block per target, joined
            // together. With no targets, the region is removed.
            Template = Template.Replace("[*BLOCK BEGIN*]" + RepeaterBlock + "[*BLOCK END*]", RepeaterOutput);

            //return the result
            return Template;
        }

        #endregion

        #region TemplateHelpers

        /// <summary>
        /// Searches depth first: it checks each target and then that target's own subtree before
        /// moving on to the next one. The first match is returned, or null if nothing matches.
        /// </summary>
        public Target FindTarget(string Guid)
        {
            foreach (Target T in mTargets)
            {
                if (T.Guid == Guid)
                {
                    return T;
                }
                else
                {
                    Target X = T.FindTarget(Guid);
                    if (X != null)
                    {
                        return X;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Returns the first member any target reports, checking the targets in list order; it
        /// returns null if no target finds one.
        /// </summary>
        public Member FindMember(string Guid)
        {
            foreach (Target T in mTargets)
            {
                Member m = T.FindMember(Guid);
                if (m != null)
                {
                    return m;
                }
            }
            return null;
        }

        /// <summary>
        /// The same Result reference is passed through each target in list order.
        /// </summary>
        public void FindMembers(Statuses WithStatus, ref SourceCode.ProcessFlow2005.Runtime.Collections.MemberArrayList.MemberArrayList Result)
        {
            foreach (Target T in mTargets)
            {
                T.FindMembers(WithStatus, ref Result);
            }
        }
        /// <summary>
        /// Reads the embedded Step.htm resource and decodes it as ASCII, which turns any byte above
        /// 127 into '?'.
        /// </summary>
        private string GetTemplate()
        {
            System.Reflection.Assembly a = GetType().Assembly;
            System.IO.Stream s = a.GetManifestResourceStream("SourceCode.ProcessFlow2005.Runtime.Templates.Step.htm");
            byte[] bytes = new byte[s.Length];
            s.Read(bytes, 0, (int)s.Length);
            s.Close();
            return System.Text.Encoding.ASCII.GetString(bytes);

        }
        #endregion

        /// <summary>
        /// The counters are passed through every target and are not reset here, so callers must set
        /// them first, and totals add up across repeated calls.
        /// </summary>
        internal void CalculateCompleted(ref int TotalTargetCount, ref int PendingTargetCount)
        {
            foreach (Target T in mTargets)
            {
                T.CalculateCompleted(ref TotalTargetCount, ref PendingTargetCount);
            }
        }
    }
}
