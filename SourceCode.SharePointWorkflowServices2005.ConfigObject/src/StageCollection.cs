/*
 * Collection of Stage objects written as a Stages element, with removal by stage number.
 */
using System;

namespace SourceCode.SharePointWorkflowServices2005.ConfigObject
{
	 [Serializable] 
	public class StageCollection : ConfigCollectionBase, IConfigurableWorkflow
	{
		public StageCollection() :base()
		{
			this.rootName = "Stages";
		}

		public StageCollection(string type) : base()
		{
			this.rootName = "Stages";
		}

		public void Add(Stage newStage)
		{
			base.Add(newStage);
		}
		
		/// <summary>
		/// Removes a certain stage
		/// </summary>
		/// <param name="number"></param>
		public void Remove(int number)
		{
			// Matches on Number, not on list position, and later numbers then shift down; for
			// example, 0,1,2 without 1 becomes 0,1. The break leaves the loop before the changed
			// list is enumerated again.
			foreach (Stage currentStage in List)
			{
				if(currentStage.Number == number)
				{
					int deletedNumber = currentStage.Number;
					List.Remove(currentStage);
					reorderFromDeleted(deletedNumber);
					break;
				}
			}
		}

		public Stage Item(int Index)
		{
			return (Stage)(List[Index]);
		}
	}

}
