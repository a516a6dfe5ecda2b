/*
 * Extracts or replaces named template blocks marked [*BEGIN name*] and [*END name*], using the
 * first occurrence of each marker and leaving the input untouched when either marker is absent.
 */
namespace SourceCode.ProcessFlow2005.Runtime{
	
	internal class TemplateHelper
	{		
		public static string GetBlock(string BlockName, string Contents)
		{
			int startBlock = Contents.IndexOf("[*BEGIN "+BlockName+"*]");
			int endBlock = Contents.IndexOf("[*END "+BlockName+"*]");

			if(startBlock > -1 && endBlock > -1)
			{
				// The name length plus 10 skips the begin marker, so for ROW the text "[*BEGIN
				// ROW*]" takes 13 characters.
				return Contents.Substring(startBlock+BlockName.Length+10, endBlock-startBlock-(BlockName.Length+10));
			}

			return "";
		}

		public static string ReplaceBlock(string BlockName, string ReplaceWith, string Contents)
		{
			int startBlock = Contents.IndexOf("[*BEGIN "+BlockName+"*]");
			int endBlock = Contents.IndexOf("[*END "+BlockName+"*]");

			if(startBlock > -1 && endBlock > -1)
			{
				// Both markers are dropped: the end marker takes the name length plus 8
				// characters, which is 11 for ROW.
				return Contents.Substring(0, startBlock)+ReplaceWith+Contents.Substring(endBlock+BlockName.Length+8);
			}

			return Contents;
		}
	}
}
