using System;

namespace SourceCode.SharePointWorkflowServices2005.ConfigObject
{
	[Serializable] 
	public class DocumentLibrary : IConfigurableWorkflow
	{
		/// <summary>
		/// The type of document library
		/// </summary>
		private string _type = "";
		/// <summary>
		/// The SPS server instance
		/// </summary>
		private string _spsServer = "";
		/// <summary>
		/// The SPS server site
		/// </summary>
		private string _spsSite = "";
		/// <summary>
		/// The Sharepoint Document Library
		/// </summary>
		private string _spsDocumentLibrary = "";
		/// <summary>
		/// The SPS Document Library ID
		/// </summary>
		private string _spsDocumentLibraryID = "";
		/// <summary>
		/// The document option (publish/link)
		/// </summary>
		private string _option = "";
		/// <summary>
		/// Is this document source only, or include all submission files
		/// </summary>
		private string _sourceOrAll = "";
		/// <summary>
		/// The overwrite option
		/// </summary>
		private bool _overWrite = false;

		public DocumentLibrary()
		{
		}
	
		public DocumentLibrary(string Type)
		{
			this.Type = Type;
		}

		#region Properities

		/// <summary>
		/// The type of document library
		/// </summary>
		public string Type	
		{
			set { _type = value; }
			get { return _type; }
		}
		/// <summary>
		/// The SPS server instance
		/// </summary>
		public string SPSServer		
		{
			set { _spsServer = value; }
			get { return _spsServer; }
		}
		/// <summary>
		/// The SPS server site
		/// </summary>
		public string SPSSite		
		{
			set { _spsSite = value; }
			get { return _spsSite; }
		}
		/// <summary>
		/// The Sharepoint Document Library
		/// </summary>
		public string SPSDocumentLibrary
		{
			set { _spsDocumentLibrary = value; }
			get { return _spsDocumentLibrary; }
		}
		/// <summary>
		/// The SPS Document Library ID
		/// </summary>
		public string SPSDocumentLibraryID
		{
			set { _spsDocumentLibraryID = value; }
			get { return _spsDocumentLibraryID; }
		}
		/// <summary>
		/// The document option (publish/link)
		/// </summary>
		public string Option  
		{
			set { _option = value; }
			get { return _option; }
		}
		/// <summary>
		/// Is this document source only, or include all submission files
		/// </summary>
		public string SourceOrAll  
		{
			set { _sourceOrAll = value; }
			get { return _sourceOrAll; }
		}
		/// <summary>
		/// The overwrite option
		/// </summary>
		public bool Overwrite
		{
			set { _overWrite = value; }
			get { return _overWrite; }
		}
		/// <summary>
		/// Returns a DocumentLibrary from an XML
		/// </summary>
		/// <param name="xml"></param>
		/// <returns>A DocumentLibrary</returns>
		public static DocumentLibrary GetDocumentLibrary(string xml)
		{
			return (DocumentLibrary)getXMLHelper.DeSerializeData(new DocumentLibrary(), xml,typeof(DocumentLibrary));
		}


		#endregion
 
		#region Serialized XML Generators

		/// <summary>
		/// Gets the XML representation of this object
		/// </summary>
		/// <returns>XML representation of this object</returns>
		public string getXML()
		{
			try
			{
				return getXMLHelper.SerializeData(this, this.GetType());
			}
			catch(Exception ex)
			{
				throw new Exception("Could not generate XML for Email",ex);
			}
		}

		/// <summary>
		/// Gets the XML representation of this object
		/// </summary>
		/// <returns>XML representation of this object</returns>
		public string getXML(bool usingReflection)
		{
			return getXMLHelper.getXMLusingReflection(this);
		}


		#endregion
	}
}
