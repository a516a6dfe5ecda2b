/*
 * Holds the K2 server, port and process location for a start-process action, and converts it to
 * and from XML through getXMLHelper. Text from GetXML is what GetProcess later reads back when the
 * action is edited.
 */
using System;
using System.Xml.Serialization;
using SourceCode.SharePointWorkflowServices2005.ConfigObject;

namespace SourceCode.CustomActions
{
    [Serializable]
    public class ProcessDetails
    {
        [XmlElement]
        public string K2ServerName;
        [XmlElement]
        public int Port;
        [XmlElement]
        public string Folder;
        [XmlElement]
        public string Name;
        /// <summary>
        /// Folder and Name joined by a backslash; the edit page selects the list item whose text
        /// equals it.
        /// </summary>
        [XmlElement]
        public string FullName;

        public ProcessDetails()
        {
        }

        public static ProcessDetails GetProcess(string xml)
        {
            return (ProcessDetails)getXMLHelper.DeSerializeData(new ProcessDetails(), xml, typeof(ProcessDetails));
        }

        public string GetXML()
        {
            return getXMLHelper.SerializeData(this, this.GetType());
        }
    }
}
