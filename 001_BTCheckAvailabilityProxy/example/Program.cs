using System;
using System.IO;
using BTCheckAvailabilityProxy;

// Reads the purchase request XML file named on the command line, hands it to the facade's CheckPO
// as an orchestration would, and prints the verdict and the processed purchase request.
class Program
{
	static void Main(string[] args)
	{
		ICheckAvailability checker = new CheckAvailability();
		string processedPO;
		Console.WriteLine(checker.CheckPO(File.ReadAllText(args[0]), out processedPO));
		Console.WriteLine(processedPO);
	}
}
