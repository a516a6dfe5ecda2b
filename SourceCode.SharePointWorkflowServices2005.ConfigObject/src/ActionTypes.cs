/*
 * Two action kinds: Approved is 0 and Declined is 1.
 */
namespace SourceCode.SharePointWorkflowServices2005.ConfigObject
{
	public enum ActionTypes
	{
		Approved = 0,
		Declined = 1
	}
}
