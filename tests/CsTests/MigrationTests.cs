/*
 * Builds two servers' data folders from the sample and exports A with WsusMigrationExport.exe.
 * That file is imported into B with WsusMigrationImport.exe in each mode. The result is judged by
 * exporting B again and comparing the exports element by element. Data files are edited in place
 * as XML before the tools run. Update 6 exists only on A, so comparisons of A's export with B's
 * drop the entries that mention it.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;
using static CsTests.Tool;

namespace CsTests
{
    /// <summary>
    /// Export from server A (the sample plus KB900006), import into server B, a copy of the sample whose groups
    /// and approvals differ, as two data files.
    /// </summary>
    public class MigrationTests
    {
        const string Export = "012_MicrosoftWsusMigrationTools", Import = "013_MicrosoftWsusMigrationTools";
        const string All = "a11c0000-0000-4000-8000-000000000001", Workstations = "9e000000-0000-4000-8000-000000000001";

        /// <summary>
        /// The id is matched on an eight-character prefix, so n must be a single digit; Last takes
        /// the final Update element with that id when several are present.
        /// </summary>
        static XElement Update(XDocument d, string n) { return d.Root.Elements("Update").Last(u => u.Attribute("Id").Value.StartsWith("0000000" + n)); }
        static XElement Approval(string n, string revision, string group, string action)
        {
            // Builds an approval in the data file's own shape, padding the update id out from the
            // digit and keeping the revision as text.
            return new XElement("Approval", new XAttribute("Update", "0000000" + n + "-0000-4000-8000-000000000000"),
                new XAttribute("Revision", revision), new XAttribute("Group", group), new XAttribute("Action", action));
        }
        /// <summary>
        /// Loads, changes and saves the data file so that the next tool run sees the edits.
        /// </summary>
        static void Edit(string dir, Action<XDocument> change)
        {
            XDocument d = XDocument.Load(DataFile(dir));
            change(d);
            d.Save(DataFile(dir));
        }

        static string ExportFrom(string dir)
        {
            string file = Path.Combine(dir, "export.xml");
            // The path is quoted so that a folder with spaces in its name reaches the tool as one
            // argument.
            Run(dir, Export, "WsusMigrationExport.exe", "\"" + file + "\"");
            return file;
        }

        static string ServerA()
        {
            string dir = NewFolder();
            Edit(dir, d =>
            {
                // The XElement copy constructor clones update 4 so the clone can take a new id;
                // setting State to null drops that attribute, and the Install approval sits on
                // revision 400.
                XElement kb6 = new XElement(Update(d, "4"));
                kb6.SetAttributeValue("Id", "00000006-0000-4000-8000-000000000000");
                kb6.SetAttributeValue("State", null);
                d.Root.Add(kb6, Approval("6", "400", Workstations, "Install"));
            });
            return dir;
        }

        static string ServerB()
        {
            string dir = NewFolder();
            Edit(dir, d =>
            {
                // B differs from the export in several ways: Finance's parent, an extra Lab group,
                // dropped approvals for update 1 and revision 300, two added approvals, and
                // swapped declines on updates 3 and 5.
                d.Root.Elements("Group").Single(g => g.Attribute("Name").Value == "Finance").SetAttributeValue("Parent", All);
                d.Root.Add(new XElement("Group", new XAttribute("Id", "9e000000-0000-4000-8000-000000000009"), new XAttribute("Name", "Lab"), new XAttribute("Parent", All)));
                d.Root.Elements("Approval").Where(a => a.Attribute("Update").Value.StartsWith("00000001") || a.Attribute("Revision").Value == "300").Remove();
                d.Root.Add(Approval("1", "101", "9e000000-0000-4000-8000-000000000009", "Install"), Approval("4", "400", All, "Install"));
                Update(d, "5").SetAttributeValue("Declined", null);
                Update(d, "3").SetAttributeValue("Declined", "true");
            });
            return dir;
        }

        /// <summary>The export's group tree and each update's approval status, one string per element.</summary>
        static string[] Contents(string exportFile)
        {
            // DisableFormatting keeps each element on one line, so whole-array comparisons catch
            // any change in order, attributes or text.
            return XDocument.Load(exportFile).Root.Elements().Select(e => e.ToString(SaveOptions.DisableFormatting)).ToArray();
        }

        [Fact]
        public void Export_WritesGroupTreeAndApprovalsAsUtf16()
        {
            string file = ExportFrom(NewFolder());
            byte[] bytes = File.ReadAllBytes(file);
            // FF FE is the UTF-16 little-endian byte order mark.
            Assert.Equal(new byte[] { 0xFF, 0xFE }, bytes.Take(2));
            string[] c = Contents(file);
            // Element 0 is skipped; only Finance, whose parent is Workstations, gets a ParentName
            // attribute.
            Assert.Equal(new[] { "<TargetGroup>Workstations</TargetGroup>", "<TargetGroup ParentName=\"Workstations\">Finance</TargetGroup>", "<TargetGroup>Servers</TargetGroup>" }, c.Skip(1).Take(3));
            Assert.Contains("<Approval><ApprovalStatus>Install</ApprovalStatus><Deadline>2026-12-20 18:00:00Z</Deadline><RevisionNumber>101</RevisionNumber><ApprovalGroup>Workstations</ApprovalGroup></Approval>", c[4]);
            // KB900002's approval sits on its stale revision 200 and names the built-in group by id.
            Assert.Contains("<RevisionNumber>201</RevisionNumber><Approval><ApprovalStatus>Install</ApprovalStatus><Deadline>9999-12-31 23:59:59Z</Deadline><RevisionNumber>200</RevisionNumber><ApprovalGroup>" + All + "</ApprovalGroup>", c[5]);
            // Element 6 has no approvals, and element 8 is declined at revision 500.
            Assert.EndsWith("<NoApprovals /></UpdateApprovalStatus>", c[6]);
            Assert.EndsWith("<Declined>500</Declined></UpdateApprovalStatus>", c[8]);
        }

        [Fact]
        public void ImportAll_MakesServerBMatchServerA()
        {
            string a = ExportFrom(ServerA()), b = ServerB();
            // All with DeleteUnmatchedTargetGroups lets the import rebuild Finance under its
            // exported parent and remove Lab, which the export lacks.
            string printed = Run(b, Import, "WsusMigrationImport.exe", "\"" + a + "\" All DeleteUnmatchedTargetGroups");
            Assert.Contains("Deleted targetgroup 'Finance' due to nesting mismatch", printed);
            Assert.Contains("Created targetgroup 'Finance' with parent 'Workstations'", printed);
            Assert.Contains("Update 'Update for Windows (KB900005)' is declined", printed);
            Assert.Contains("Changed update Update for Windows (KB900003)/00000003-0000-4000-8000-000000000000 revision 300 to visible from declined.", printed);
            // Update 6 is missing on B, so the import reports it and carries on.
            Assert.Contains("Update '00000006-0000-4000-8000-000000000000' with revision 400 does not exist", printed);
            Assert.Contains("Deleted targetgroup Lab as it did not exist in the xml.", printed);
            string[] expected = Contents(a).Where(e => !e.Contains("00000006")).ToArray();
            // Once update 6 is dropped, B's fresh export must equal A's exactly.
            Assert.Equal(expected, Contents(ExportFrom(b)));
        }

        [Fact]
        public void ImportTargetGroups_ChangesGroupsOnly()
        {
            string a = ExportFrom(ServerA()), b = ServerB();
            // Approval entries are captured first, to show that the groups-only import leaves them
            // untouched.
            string[] before = Contents(ExportFrom(b)).Where(e => e.StartsWith("<UpdateApprovalStatus>")).ToArray();
            Run(b, Import, "WsusMigrationImport.exe", "\"" + a + "\" TargetGroups None");
            string[] after = Contents(ExportFrom(b));
            // With None, Lab is kept and exported last, while Finance is rebuilt under
            // Workstations.
            Assert.Equal(new[] { "<TargetGroup>Workstations</TargetGroup>", "<TargetGroup ParentName=\"Workstations\">Finance</TargetGroup>", "<TargetGroup>Servers</TargetGroup>", "<TargetGroup>Lab</TargetGroup>" },
                after.Where(e => e.StartsWith("<TargetGroup")));
            Assert.Equal(before, after.Where(e => e.StartsWith("<UpdateApprovalStatus>")));
        }

        [Fact]
        public void ImportApprovals_ChangesApprovalsOnly()
        {
            string a = ExportFrom(ServerA()), b = ServerB();
            // Groups are captured first, since the approvals-only import must leave them as they
            // were even though Finance's parent differs from A.
            string[] groupsBefore = Contents(ExportFrom(b)).Where(e => e.StartsWith("<TargetGroup")).ToArray();
            string printed = Run(b, Import, "WsusMigrationImport.exe", "\"" + a + "\" Approvals None");
            // An Install approval that B holds on KB900001, and the export lacks, is removed.
            Assert.Contains("Removed 'Install' approval on update Security Update for Windows (KB900001)", printed);
            Assert.Contains("is approved for targetgroup 'Workstations' with action 'Install' with deadline", printed);
            string[] after = Contents(ExportFrom(b));
            Assert.Equal(groupsBefore, after.Where(e => e.StartsWith("<TargetGroup")));
            Assert.Equal(Contents(a).Where(e => e.StartsWith("<UpdateApprovalStatus>") && !e.Contains("00000006")), after.Where(e => e.StartsWith("<UpdateApprovalStatus>")));
        }

        [Fact]
        public void ImportApprovals_ForAGroupNotOnTheServer_SaysSoAndGoesOn()
        {
            string a = ExportFrom(ServerA()), b = ServerB();
            // The export's Workstations approvals are renamed to a group B lacks; writing with
            // Encoding.Unicode keeps the UTF-16 form with its byte order mark.
            File.WriteAllText(a, File.ReadAllText(a).Replace("<ApprovalGroup>Workstations</ApprovalGroup>", "<ApprovalGroup>Testing</ApprovalGroup>"), System.Text.Encoding.Unicode);
            string printed = Run(b, Import, "WsusMigrationImport.exe", "\"" + a + "\" Approvals None");
            Assert.Contains("Removed 'Install' approval on update Security Update for Windows (KB900001)", printed);
            // The missing group is reported with the approval's revision and the import goes on,
            // as the update 6 message also appearing shows.
            Assert.Contains("revision 101 as target group 'Testing' was not found.", printed);
            Assert.Contains("Update '00000006-0000-4000-8000-000000000000' with revision 400 does not exist", printed);
        }

        [Fact]
        public void Usage_OnMissingArgumentsOrHelp_AndFailureOnBadMode()
        {
            string dir = NewFolder();
            Assert.StartsWith("Usage: WsusMigrationExport.exe <filepath>", Run(dir, Export, "WsusMigrationExport.exe"));
            Assert.StartsWith("Usage: WsusMigrationExport.exe", Run(dir, Export, "WsusMigrationExport.exe", "/?"));
            // Two arguments are too few for the import, which needs a file, a mode and an option.
            Assert.StartsWith("Usage: WsusMigrationImport.exe <input-settings-xml-file> <TargetGroups,Approvals,All> <None,DeleteUnmatchedTargetGroups>", Run(dir, Import, "WsusMigrationImport.exe", "file.xml All"));
            Assert.StartsWith("Usage: WsusMigrationImport.exe", Run(dir, Import, "WsusMigrationImport.exe", "file.xml All /?"));
            // An unknown mode ends in the failure banner rather than the usage text.
            Assert.StartsWith("WsusMigration failed with the below exception!", Run(dir, Import, "WsusMigrationImport.exe", "file.xml Everything None"));
        }
    }
}
