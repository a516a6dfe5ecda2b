/*
 * Builds a two-stage approval configuration in code, with a serial stage, a parallel stage that
 * escalates and one approval action. It then prints the configuration twice: as the object model's
 * XML, and as the process user view XML derived from the same Config.
 */
using System;
using SourceCode.SharePointWorkflowServices2005.ConfigObject;
using Action = SourceCode.SharePointWorkflowServices2005.ConfigObject.Action;

// Builds a two-stage workflow configuration and prints its XML and its process user view.
class ConfigObjectExample
{
	/// <summary>
	/// Fills every destination field from the name. The account name and address are derived from
	/// it, and notification is switched on with the string "true".
	/// </summary>
	static DestObject Dest(string name, string type, string instruction)
	{
		DestObject dest = new DestObject();
		dest.Name = name;
		dest.Type = type;
		dest.ADName = "CONTOSO\\" + name;
		dest.email = name + "@contoso.example";
		dest.emailNotify = "true";
		dest.Instruction = instruction;
		return dest;
	}

	static void Main()
	{
		Config config = new Config();
		config.Settings.Title = "Contract approval";
		config.Settings.Description = "Legal review, then finance sign-off";
		config.Settings.Stages = 2;

		Stage legal = new Stage();
		// -1 leaves the number to the stage collection; the tests show such stages numbered 0 and
		// 1 in the order they are added.
		legal.Number = -1;
		legal.Type = "serial";
		legal.Title = "Legal";
		legal.Description = "One after the other";
		legal.DestinationObjects.Add(Dest("alice", "user", "Check the clauses"));
		legal.DestinationObjects.Add(Dest("Lawyers", "group", "Approve the contract"));
		config.Stages.Add(legal);

		Stage finance = new Stage();
		finance.Number = -1;
		finance.Type = "parallel";
		finance.Title = "Finance";
		finance.Description = "All at once";
		finance.DestinationObjects.Add(Dest("bob", "user", "Check the budget"));
		finance.DestinationObjects.Add(Dest("Accountants", "group", "Check the figures"));
		finance.Escalation.Enabled = true;
		finance.Escalation.Days = 2;
		config.Stages.Add(finance);

		Action publish = new Action();
		publish.Name = "Publish";
		publish.Type = ActionTypes.Approved;
		config.ApprovalActions.Add(publish);

		Console.WriteLine("getXML:");
		Console.WriteLine(config.getXML());
		Console.WriteLine();
		Console.WriteLine("ProcessUserViewXML:");
		Console.WriteLine(config.ProcessUserViewXML);
	}
}
