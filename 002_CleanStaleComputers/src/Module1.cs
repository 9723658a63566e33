/*
 * Finds update-server computers whose last sync is older than a given number of days, then either
 * deletes them or moves them into a group named by StaleGroupName. Main parses three command-line
 * switches into the static fields NotContactedDays, bDelete, bPrompt and szAction, and only then
 * calls CleanUp. CleanUp reads those fields, so it relies on Main having set them first. Any
 * exception in either method is caught and printed, which ends the run.
 */
using Microsoft.UpdateServices.Administration;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;



namespace CleanStaleComputers
{
	internal static class Module1
	{
		
		
		private static int NotContactedDays = 0;
		
		/// <summary>
		/// When true, matching computers are deleted and the stale group is never looked up or
		/// created.
		/// </summary>
		private static bool bDelete = false;
		
		/// <summary>
		/// Cleared only by /PROMPT:NO, which skips the confirmation loop in CleanUp.
		/// </summary>
		private static bool bPrompt = true;
		
		private static string szAction = "move";
		
		private const string usage = "\r\nCleanStaleComputers. Removes computers from the WUS server that have not contacted the server in a specified number of days. \r\n\r\nUSAGE:\r\n\r\n    CLEANSTALECOMPUTERS /DAYS:[1-365] /DELETE:{YES | NO} /PROMPT:{YES | NO}\r\n\r\n        /DAYS. Days since the computer contacted the server\r\n        /DELETE. Delete from the WUS server or move to the Stale computers group\r\n        /PROMPT. Prompt before moving/deleting computers\r\n\r\n";
		
		private const string StaleGroupName = "Stale Computers";
		
		//Position of the argument that specifies the number of days a computer must have gone without contacting the update server in order to qualify for removal
		private const int DAYCOUNT = 1;
		//Position of the argument that specifies whether computers should be deleted or moved to the stale computers group
		private const int DELETE = 2;
		//Position of the argument that specifies whether the user should be prompted to verify the deletion/movement of computers
		private const int PROMPT = 3;
		[STAThread]
		public static void Main()
		{
			string[] arguments;
			//Check the argument count and return usage text if it isn't correct
			try {
				// Index 0 holds the executable path, so the switches start at index 1, matching
				// DAYCOUNT, DELETE and PROMPT.
				arguments = System.Environment.GetCommandLineArgs();
				if (arguments.Length < 4 | arguments.Length > 5) {
					Console.WriteLine(usage);
					return;
				}
				//Validate the DAYS argument
				NotContactedDays = Conversions.ToInteger(arguments[DAYCOUNT].ToUpper().TrimStart("/DAYS:".ToCharArray()));
				// "/DAYS:30" upper-cases and trims to "30", giving 30. Zero or less prints usage;
				// non-numeric text throws and is reported by the catch below.
				if (NotContactedDays <= 0) {
					Console.WriteLine(usage);
					return;
				}
				if ((arguments[DELETE].ToUpper() == "/DELETE:YES")) {
					bDelete = true;
					szAction = "delete";
				}
				else if ((arguments[DELETE].ToUpper() == "/DELETE:NO")) {
				}
				else {
					Console.WriteLine(usage);
					return;
				}
				if ((arguments[PROMPT].ToUpper() == "/PROMPT:YES")) {
				}
				else if ((arguments[PROMPT].ToUpper() == "/PROMPT:NO")) {
					bPrompt = false;
				}
				else {
					Console.WriteLine(usage);
					return;
				}
				CleanUp();
			}
			catch (Exception e) {
				Console.WriteLine("An error occured while trying to clean up stale computers. Details: {0}", e.ToString());
			}
		}
		public static void CleanUp()
		{
			ComputerTargetScope targetScope;
			ComputerTargetCollection targets;
			ComputerTargetCollection CompTargs;
			IUpdateServer updatesrv;
			IComputerTargetGroup staleGroup;
			string szResponse;
			DateTime dtLastContactDate;
			//Set up object references
			try {
				updatesrv = AdminProxy.GetUpdateServer();
				CompTargs = new ComputerTargetCollection();
				// With NotContactedDays = 30, the cutoff is the current local time minus 30 days.
				dtLastContactDate = DateTime.Now.Subtract(new System.TimeSpan(NotContactedDays, 0, 0, 0));
				staleGroup = null;
				targets = null;
				// In move mode the group is found by exact name, or created if absent, so
				// staleGroup is non-null afterwards.
				if (!bDelete) {
					foreach (IComputerTargetGroup oGroup in updatesrv.GetComputerTargetGroups()) {
						if ((oGroup.Name == StaleGroupName)) {
							staleGroup = oGroup;
							break;
						}
					}

					if ((staleGroup == null)) {
						staleGroup = updatesrv.CreateComputerTargetGroup(StaleGroupName);
					}
					// Current members are captured so computers already in the group are not
					// listed or added again.
					targets = staleGroup.GetComputerTargets();
				}
				// Get computers to remove from the server
				targetScope = new ComputerTargetScope();
				// Selects computers whose last sync is no later than the cutoff.
				targetScope.ToLastSyncTime = dtLastContactDate;
				// Leaves out computers reported through downstream servers, so only this server's
				// own computers are selected.
				targetScope.IncludeDownstreamComputerTargets = false;
				foreach (IComputerTarget oDTarget in updatesrv.GetComputerTargets(targetScope)) {
					if (!bDelete) {
						// targets is set only in move mode, and this branch runs only in that
						// mode.
						if (!targets.Contains(oDTarget)) {
							CompTargs.Add(oDTarget);
						}
					}
					else {
						CompTargs.Add(oDTarget);
					}
				}
				// With nothing to act on, the method returns before any prompt or change.
				if (CompTargs.Count == 0) {
					if (bDelete) {
						Console.WriteLine("There are no computers that have not contacted the server in the last {0} days", NotContactedDays);
					}
					else {
						Console.WriteLine("There are no computers that have not contacted the server in the last {0} days that are not already in the Stale Computers group", NotContactedDays);
					}
					return;
				}
				if (bPrompt) {
					Console.WriteLine("You are about to {0} the following {1} computers:", szAction, CompTargs.Count);
					foreach (IComputerTarget oTarget in CompTargs) {
						Console.WriteLine("   {0}", oTarget.FullDomainName);
					}
					Console.WriteLine("Continue? [Y]es, [N]o");
					// Input is upper-cased, so "y" and "n" are accepted. "N" returns with nothing
					// changed; any other reply repeats the question.
					while (true) {
						szResponse = Console.ReadLine().ToUpper();
						if ((szResponse == "Y")) {
							break;
						}
						if ((szResponse == "N")) {
							return;
						}
						Console.WriteLine("Invalid reponse. Please type Y or N followed by the enter key");
						Console.WriteLine("You are about to {0} the following {1} computers:", szAction, CompTargs.Count);
						Console.WriteLine("Continue? [Y]es, [N]o");
					}
				}
				if (bDelete) {
					Console.WriteLine("Deleting {0} computers.", CompTargs.Count);
					foreach (IComputerTarget oDTarget in CompTargs) {
						Console.WriteLine("Deleting computer: {0}", oDTarget.FullDomainName);
						oDTarget.Delete();
					}
				}
				else {
					Console.WriteLine("Moving {0} computers.", CompTargs.Count);
					foreach (IComputerTarget oDTarget in CompTargs) {
						Console.WriteLine("Moving computer: {0}", oDTarget.FullDomainName);
						// Computers are handled one at a time, so a failure part-way through
						// leaves the earlier ones already moved or deleted.
						staleGroup.AddComputerTarget(oDTarget);
					}
				}
			}
			catch (Exception e) {
				Console.WriteLine("An error occurred while trying to clean up stale computers. Details: {0}", e.ToString());
			}
		}
	}
}
