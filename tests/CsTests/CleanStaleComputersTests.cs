/*
 * Runs CleanStaleComputers.exe on a fresh copy of the sample data through the shared Run helper,
 * then reads the data file back as XML to see what changed. Computers are found by their Name
 * attribute. Membership is read from a computer's Groups attribute and compared with the Id of the
 * group named Stale Computers.
 */
using System.Linq;
using System.Xml.Linq;
using Xunit;
using static CsTests.Tool;

namespace CsTests
{
    /// <summary>CleanStaleComputers against the sample server, whose old01 last synced in May.</summary>
    public class CleanStaleComputersTests
    {
        const string Exe = "CleanStaleComputers.exe";

        static XElement Computer(string dir, string name)
        {
            // SingleOrDefault yields null once the computer is deleted, which the delete test
            // checks, and throws if two computers share a name.
            return XDocument.Load(DataFile(dir)).Root.Elements("Computer").SingleOrDefault(c => c.Attribute("Name").Value == name);
        }

        static string StaleGroupId(string dir)
        {
            return XDocument.Load(DataFile(dir)).Root.Elements("Group").Single(g => g.Attribute("Name").Value == "Stale Computers").Attribute("Id").Value;
        }

        [Fact]
        public void MoveMode_CreatesStaleGroupMovesOnceAndSkipsMembers()
        {
            string dir = NewFolder();
            string first = Run(dir, "002_CleanStaleComputers", Exe, "/DAYS:30 /DELETE:NO /PROMPT:NO");
            Assert.Contains("Moving computer: old01.contoso.com", first);
            // old01 starts with no Groups attribute, so a value equal to the stale group's id
            // shows that the group was created and the move took place.
            Assert.Equal(StaleGroupId(dir), Computer(dir, "old01.contoso.com").Attribute("Groups").Value);
            Assert.Equal("9e000000-0000-4000-8000-000000000001", Computer(dir, "ws01.contoso.com").Attribute("Groups").Value);
            string second = Run(dir, "002_CleanStaleComputers", Exe, "/DAYS:30 /DELETE:NO /PROMPT:NO");
            // The second run's output must carry this wording, since old01 is by then a member.
            Assert.Contains("not already in the Stale Computers group", second);
        }

        [Fact]
        public void DeleteMode_DeletesAfterYesOnly()
        {
            string dir = NewFolder();
            // The unknown answer x is rejected with the tool's own spelling, then N declines, so
            // old01 must survive.
            string answered = Run(dir, "002_CleanStaleComputers", Exe, "/DAYS:30 /DELETE:YES /PROMPT:YES", "x\nN\n");
            Assert.Contains("Invalid reponse", answered);
            Assert.NotNull(Computer(dir, "old01.contoso.com"));
            // Empty input gives no answer at all, and the computer must still be kept.
            Run(dir, "002_CleanStaleComputers", Exe, "/DAYS:30 /DELETE:YES /PROMPT:YES", "");
            Assert.NotNull(Computer(dir, "old01.contoso.com"));
            Run(dir, "002_CleanStaleComputers", Exe, "/DAYS:30 /DELETE:YES /PROMPT:YES", "y\n");
            Assert.Null(Computer(dir, "old01.contoso.com"));
            Assert.NotNull(Computer(dir, "ws02.contoso.com"));
        }

        [Theory]
        [InlineData("/DAYS:0 /DELETE:NO /PROMPT:NO")]
        [InlineData("/DAYS:30 /DELETE:MAYBE /PROMPT:NO")]
        [InlineData("/DAYS:30 /DELETE:NO /PROMPT:SOMETIMES")]
        [InlineData("/DAYS:30 /DELETE:NO")]
        public void BadArguments_PrintUsageAndChangeNothing(string args)
        {
            string dir = NewFolder();
            // The last case omits /PROMPT, so a missing switch is also rejected; old01 still
            // lacking a Groups attribute proves that nothing was moved.
            Assert.Contains("USAGE:", Run(dir, "002_CleanStaleComputers", Exe, args));
            Assert.Null(Computer(dir, "old01.contoso.com").Attribute("Groups"));
        }
    }
}
