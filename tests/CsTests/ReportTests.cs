/*
 * Runs two report programs end to end and checks the files they leave behind. Each test gets a
 * fresh temp folder holding a copy of the sample data from NewFolder. It then runs the program
 * there with Run, which waits for the process to exit, so the output files are complete before
 * they are read.
 */
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;
using static CsTests.Tool;

namespace CsTests
{
    /// <summary>The C# report tools, each run as a user starts it in an empty folder.</summary>
    public class ReportTests
    {
        [Fact]
        public void ComputersNeedingReboot_ListsComputersWithUpdatesPendingReboot()
        {
            string dir = NewFolder();
            Run(dir, "009_ComputersNeedingReboot", "ComputersNeedingReboot.exe");
            // Output requires exactly one file to match the pattern, so the test fails if the
            // report wrote no file or more than one.
            string html = File.ReadAllText(Output(dir, "Computers Requiring Reboot Report - *.html"));
            Assert.Contains("There are 1 out of 4 computers that require a reboot", html);
            Assert.Contains("<tr><td>ws02.contoso.com</td><td >2</td>", html);
            Assert.Contains("<tr><td>Security Update for Windows (KB900001)</td></tr><tr><td>Critical Update for Windows (KB900002)</td></tr>", html);
        }

        [Fact]
        public void UpdatesToXML_WritesDetailsAndRelationships()
        {
            string dir = NewFolder();
            Run(dir, "010_UpdatesToXML", "UpdatesToXML.exe");
            var updates = XDocument.Load(Path.Combine(dir, "UpdateDetails.xml")).Root.Elements("Update")
                .ToDictionary(u => u.Attribute("Title").Value.Substring(u.Attribute("Title").Value.Length - 9, 8));
            Assert.Equal(5, updates.Count);
            XElement kb1 = updates["KB900001"];
            // Upper-casing the literal means the XML must hold the ID in upper case.
            Assert.Equal("00000001-0000-4000-8000-000000000000".ToUpper(), kb1.Attribute("UpdateID").Value);
            Assert.Equal("Critical", kb1.Attribute("MsrcSeverity").Value);
            Assert.Equal("MS26-001", kb1.Element("SecurityBulletins").Element("SecurityBulletin").Attribute("Number").Value);
            Assert.Equal("900001", kb1.Element("KBArticles").Element("KBArticle").Attribute("ArticleNumber").Value);
            // The null-conditional makes Related return null when the list element is absent,
            // which the last assertion relies on. Only the first Update in a list is compared.
            string Related(string kb, string list) => updates[kb].Element(list)?.Element("Update").Attribute("Title").Value;
            Assert.Equal("Update for Windows (KB900005)", Related("KB900003", "UpdatesIncludedByThisUpdate"));
            Assert.Equal("Update for Windows (KB900003)", Related("KB900005", "UpdatesThatIncludThisUpdate"));
            Assert.Equal("Update for Windows (KB900004)", Related("KB900003", "UpdatesSupersededByThisUpdate"));
            Assert.Equal("Update for Windows (KB900003)", Related("KB900004", "UpdatesThatSupersedeThisUpdate"));
            Assert.Null(Related("KB900001", "UpdatesSupersededByThisUpdate"));
        }
    }
}
