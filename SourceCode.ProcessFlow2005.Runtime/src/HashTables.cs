/*
 * Holds four static hashtables shared across the assembly; each stays null until code elsewhere
 * assigns it.
 */
using System.Collections;

class HashTables
{
	internal static System.Collections.Hashtable  FirstTable;
	internal static System.Collections.Hashtable  SecondTable;
	internal static System.Collections.Hashtable  ThirdTable;
	internal static System.Collections.Hashtable  FourthTable;		
}
