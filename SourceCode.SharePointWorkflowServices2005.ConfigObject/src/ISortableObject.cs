/*
 * Position accessors and identity key that ConfigCollectionBase uses for ordering.
 */
namespace SourceCode.SharePointWorkflowServices2005.ConfigObject
{
	public interface ISortableObject
	{

		int getOrder();
		void setOrder(int newOrder);
		string UniqueID();

	}
}
