/*
 * Queries a WSUS server for computers with updates installed but awaiting a reboot, and saves an
 * HTML report about them in the current directory. Main first builds one table row per such
 * computer, each followed by a nested table listing that computer's pending-reboot update titles.
 * It then wraps those rows in a page header with counts and writes the page to a file named after
 * today's date. Any exception is caught and printed to the console.
 */
using System;
using System.IO;
using System.Text;
using Microsoft.UpdateServices.Administration;

namespace ComputersNeedingReboot
{
  static class Module1
  {
    [STAThread]
    static void Main()
    {
      try
      {
        StringBuilder html = new StringBuilder();
        StringBuilder rows = new StringBuilder();
        UpdateCollection updates = new UpdateCollection();

        IUpdateServer wsus = AdminProxy.GetUpdateServer();
        ComputerTargetScope computerScope = new ComputerTargetScope();
        // Limits the query to computers that have at least one update in the
        // installed-pending-reboot state.
        computerScope.IncludedInstallationStates = UpdateInstallationStates.InstalledPendingReboot;
        ComputerTargetCollection rebootPCs = wsus.GetComputerTargets(computerScope);

        Console.WriteLine("Getting the status of computers...");
        Console.WriteLine("");

        foreach (IComputerTarget c in rebootPCs)
        {
          Console.WriteLine("Getting status for {0}...", c.FullDomainName);
          // The same collection is reused for every computer, so it is cleared here; otherwise
          // each count and title list would include earlier computers' updates.
          updates.Clear();

          UpdateScope updateScope = new UpdateScope();
          // Filters this computer's per-update records to the same state, so the list holds only
          // updates still waiting on a reboot.
          updateScope.IncludedInstallationStates = UpdateInstallationStates.InstalledPendingReboot;
          UpdateInstallationInfoCollection ui = c.GetUpdateInstallationInfoPerUpdate(updateScope);
          foreach (IUpdateInstallationInfo info in ui)
          {
            updates.Add(info.GetUpdate());
          }

          // The middle column is the number of updates gathered just above; a computer with three
          // pending updates shows "3".
          rows.AppendFormat("<tr><td>{0}</td><td >{1}</td><td>{2}</td></tr>", c.FullDomainName, updates.Count.ToString(), c.LastReportedStatusTime);
          rows.AppendFormat("<tr><td>");
          rows.AppendFormat("<table border='1' width='98%' class='MainTable' style='border-collapse: collapse; border-width: 1px'> <tr><td class='SectionHead' nowrap align='left' valign='top'>Updates needing reboot</td></tr>");
          foreach (IUpdate update in updates)
          {
            rows.AppendFormat("<tr><td>{0}</td></tr>", update.Title);
          }
          rows.AppendFormat("</tr></td></table>");
        }

        html.Append("<html><head><meta http-equiv='Content-Language' content='en-us'><meta http-equiv='Content-Type' content='text/html; charset=windows-1252'><style><!--.SectionHead { font-family: Tahoma; font-size: 8pt; color: #FFFFFF; font-weight: bold; margin: 4 5; background-color: #ABA483 }.SubTable    { font-family: Tahoma; font-size: 8pt; margin-left: 10; margin-right: 10 }.MainTable   { font-family: Tahoma; font-size: 8pt; border: 2px solid #ABA483 }--></style></head><body>");
        // The first count is computers needing a reboot and the second is every computer known to
        // the server, giving text such as "5 out of 40".
        html.AppendFormat("<table border='1' width='98%' id='MainTable' class='MainTable' style='border-collapse: collapse; border-width: 1px'> <tr><td class='SectionHead' nowrap align='left' valign='top'>Computers Requiring Reboot Report</td></tr><tr><td style='border-bottom-style: none; border-bottom-width: medium'>There are {0} out of {1} computers that require a reboot as of {2}.<br><br></td></tr>", rebootPCs.Count, wsus.GetComputerTargetCount(), DateTime.Now.ToString());
        html.AppendFormat("<tr><td class='SectionHead' nowrap align='left' valign='top'>Computers requiring a reboot: {0}</td></tr><tr><td>", rebootPCs.Count.ToString());
        html.Append("<table border='0' width='90%' id='NeedingUpdates' class='SubTable' style='border-collapse: collapse'>");
        html.Append("<tr><td><b>Computer Name</b></td><td><b>Needed Updates</b></td><td ><b>Last Reported</b></td></tr>");
        html.Append(rows);
        html.Append("</table>");
        html.Append("</table></body></html>");

        Console.WriteLine("Creating HTML File...");
        // The long date form allows only one name per day, and StreamWriter overwrites an existing
        // file, so a second run on the same day replaces the earlier report.
        string fileName = DateTime.Now.ToLongDateString() + ".html";
        StreamWriter writer = new StreamWriter(Environment.CurrentDirectory + "\\Computers Requiring Reboot Report - " + fileName);
        Console.WriteLine("Writing results to HTML File...");
        writer.Write(html.ToString());
        Console.WriteLine("Saving HTML File...");
        // Closing flushes the buffered text to disk; without it the file could be left empty or
        // cut short.
        writer.Close();
        Console.WriteLine("Complete. Results are saved to the {0}\\Computers Requiring Reboot Report - {1} file", Environment.CurrentDirectory, fileName);
      }
      catch (Exception ex)
      {
        // ToString includes the exception type and stack trace along with the message.
        Console.WriteLine("An error occurred: " + ex.ToString());
      }
    }
  }
}
