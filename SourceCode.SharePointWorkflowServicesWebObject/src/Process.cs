/*
 * Holds one workflow process for display. The first five properties carry XmlElement attributes
 * and the rest are plain get/set wrappers, so no property validates or transforms what it stores.
 */
using System;
using System.Xml;
using System.Xml.Serialization;
using SourceCode.SharePoint.HelperClasses;

namespace SourceCode.SharePointWorkflowServicesWebObject
{
	/// <summary>
	/// One workflow process as shown to the user; the string fields but the name and server name
	/// start empty rather than null, and SelectedAction starts at -1.
	/// </summary>
	public class Process
	{
		#region Class Constructors
		public Process()
		{
		}
		#endregion

		#region Private Properties
		/// <summary>
		/// Name and K2ServerName have no initializer, so they stay null until set, unlike the other
		/// string fields.
		/// </summary>
		private string _name;
		private string _k2ServerName;
		private bool _showStart;
		private bool _showInProcess;
		private string _serialNr = "";
		private string _historyXml = "";
		private string _processDetailXml = "";
		private string _smartMenusDetailXml = "";
		/// <summary>
		/// A new Process gets its own empty file collection, so AttachedFiles can be read without a
		/// null check until a caller stores null through the setter.
		/// </summary>
		private FileCollection _attachedFiles = new FileCollection();
		private bool _isInProcess = false;
		private string _instructions = "";
		private string _action = "";
		private string _comments = "";
		private string _status = "";
		private string _customURL = "";
		private int _selectedAction = -1;
		#endregion

		#region Public Properties
		/// <summary>
		/// Without a name argument, XmlElement uses the property name as the element name.
		/// </summary>
		[XmlElement()]
		public string Name
		{
			get { return _name; }
			set { _name = value; }
		}
		[XmlElement()]
		public string SerialNr
		{
			get { return _serialNr; }
			set { _serialNr = value; }
		}
		[XmlElement()]
		public string K2ServerName
		{
			get { return _k2ServerName; }
			set { _k2ServerName = value; }
		}
		[XmlElement()]
		public bool ShowStart
		{
			get { return _showStart; }
			set { _showStart = value; }
		}
		[XmlElement()]
		public bool ShowInProcess
		{
			get { return _showInProcess; }
			set { _showInProcess = value; }
		}
		/// <summary>
		/// These three hold XML as plain strings; nothing here parses or checks them, so malformed
		/// XML is stored as given.
		/// </summary>
		public string HistoryXml
		{
			get { return _historyXml; }
			set { _historyXml = value; }
		}
		public string ProcessDetailXml
		{
			get { return _processDetailXml; }
			set { _processDetailXml = value; }
		}
		public string SmartMenusDetailXml
		{
			get { return _smartMenusDetailXml; }
			set { _smartMenusDetailXml = value; }
		}
		public FileCollection AttachedFiles
		{
			get { return _attachedFiles; }
			set { _attachedFiles = value; }
		}
		public bool IsInProcess
		{
			get { return _isInProcess; }
			set { _isInProcess = value; }
		}
		public string Instructions
		{
			get { return _instructions; }
			set { _instructions = value; }
		}
		public string Action
		{
			get { return _action; }
			set { _action = value; }
		}
		public string Comments
		{
			get { return _comments; }
			set { _comments = value; }
		}
		public string Status
		{
			get { return _status; }
			set { _status = value; }
		}
		public string CustomURL
		{
			get { return _customURL; }
			set { _customURL = value; }
		}
		/// <summary>
		/// The initial -1 stays until a caller sets it; the property has no range check, so any int
		/// is accepted.
		/// </summary>
		public int SelectedAction
		{
			get { return _selectedAction; }
			set { _selectedAction = value; }
		}
		#endregion

	}
}
