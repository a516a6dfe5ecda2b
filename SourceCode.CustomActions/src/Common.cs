/*
 * Reads Resources\K2Config.xml from the application's base directory as text and returns the K2
 * server name from its /Settings/K2Server element. GetK2Server calls GetK2ConfigXML, so the file
 * is read and parsed again on every access.
 */
using System;
using System.Web;
using System.IO;
using System.Xml;

namespace SourceCode.CustomActions
{
    public class Common
    {
        /// <summary>
        /// An empty string never matches, because the final class needs at least one character.
        /// </summary>
        public static readonly string DefaultRegEx = "^[a-zA-Z0-9]*[a-zA-Z0-9\\s`~!@#$%^&*\\(\\)\\-_=+\\[{\\]};:'\",<.>\\/?\\\\|]+$";

        public static string GetK2ConfigXML()
        {
            string configXml = "";
            StreamReader srConfig = null;

            try
            {   
               HttpServerUtility server = HttpContext.Current.Server;

               srConfig = new StreamReader(AppDomain.CurrentDomain.BaseDirectory + "\\Resources\\K2Config.xml");
               configXml = srConfig.ReadToEnd();
            }
            catch (Exception ex)
            {
                throw new Exception("Failed to load K2Config.xml",ex);
            }
            finally
            {
                if (srConfig != null) srConfig.Close();
            }
            return configXml;
        }

        public static string GetK2Server
        {
            get
            {  
               XmlDocument configXml = new XmlDocument();
               configXml.XmlResolver = null;
               configXml.LoadXml(GetK2ConfigXML());
               // Throws NullReferenceException when the element is absent, because
               // SelectSingleNode then returns null.
               return configXml.SelectSingleNode("/Settings/K2Server").InnerText;
            }
        }    
    }
}
