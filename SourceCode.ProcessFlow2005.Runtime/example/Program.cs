using System;
using SourceCode.ProcessFlow2005.Runtime;

namespace ProcessFlowExample
{
	/// <summary>
	/// Loads the process flow XML file named on the command line and writes its rendered HTML
	/// document, with progress, to standard output.
	/// </summary>
	class Program
	{
		static int Main(string[] args)
		{
			if (args.Length != 1)
			{
				Console.Error.WriteLine("usage: ProcessFlowExample.exe <processflow.xml>");
				return 1;
			}

			ProcessFlow.Runtime = true;
			ProcessFlow flow = new ProcessFlow(args[0], true);
			flow.WFTitle = flow.Name;
			Console.WriteLine(flow.RenderProcessViewHTMLDocument());
			return 0;
		}
	}
}
