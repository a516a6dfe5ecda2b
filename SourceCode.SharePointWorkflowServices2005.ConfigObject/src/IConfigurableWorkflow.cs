/*
 * Contract for config objects that render themselves as XML strings.
 */
namespace SourceCode.SharePointWorkflowServices2005.ConfigObject
{
	public interface IConfigurableWorkflow
	{
		string getXML();
	}
}
