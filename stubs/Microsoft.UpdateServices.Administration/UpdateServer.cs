// STAND-IN for the update server's administration library (namespace Microsoft.UpdateServices.Administration).
// These machines have no update server. This library keeps the server's whole state in one XML data file,
// named by the environment variable UPDATESERVER_DATA, answers every call from that state and writes every
// change back to the file, so the next tool run sees it. It holds only the types and members the tools call.
//
// Data file: <UpdateServer DatabaseServer= LastSyncEnd= LastSyncResult= NextSync=> with children
//   <Classification Id= Title=/>
//   <Group Id= Name= Parent=/>                      (All Computers and Unassigned Computers are built in)
//   <Computer Name= LastSync= LastReportedStatus= Groups="id id"><State Update=>Installed</State></Computer>
//   <Update Id= Revision= Title= Classification= Description= LegacyName= Arrival= Created= Severity=
//           State= Declined= License= LicenseAccepted=>
//     <KBArticle/> <SecurityBulletin/> <Url/> <Includes>id</Includes> <Supersedes>id</Supersedes></Update>
//   <Approval Update= Revision= Group= Action= Deadline= Created=/>
// Dates are UTC in XML form; a missing date is DateTime.MinValue (a missing deadline DateTime.MaxValue).
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Xml;
using System.Xml.Linq;

namespace Microsoft.UpdateServices.Administration
{
    public class AdminProxy
    {
        private const string DataFileVariable = "UPDATESERVER_DATA";

        public static IUpdateServer GetUpdateServer()
        {
            string path = Environment.GetEnvironmentVariable(DataFileVariable);
            if (string.IsNullOrEmpty(path))
                throw new InvalidOperationException(DataFileVariable + " does not name the update server's data file.");
            return new UpdateServer(path);
        }
    }

    public static class ComputerTargetGroupId
    {
        /// <summary>
        /// These ids are not the fixed ones the library uses for its two built-in groups, so a
        /// group id taken from a real server will not match them.
        /// </summary>
        public static readonly Guid AllComputers = new Guid("a11c0000-0000-4000-8000-000000000001");
        public static readonly Guid UnassignedComputers = new Guid("a11c0000-0000-4000-8000-000000000002");
    }

    [Flags]
    public enum ApprovedStates { NotApproved = 1, LatestRevisionApproved = 2, Approved = 4, Any = -1 }
    public enum UpdateApprovalAction { Install, NotApproved, Scan, Block }
    public enum UpdateInstallationState { Unknown, NotApplicable, NotInstalled, Downloaded, Installed, Failed, InstalledPendingReboot }
    /// <summary>
    /// Only InstalledPendingReboot and All are named here, while the library names a flag for every
    /// state; the bit positions agree (1 shifted by the state's number), so other masks are built
    /// by shifting as Computer.Infos does.
    /// </summary>
    [Flags]
    public enum UpdateInstallationStates { InstalledPendingReboot = 1 << UpdateInstallationState.InstalledPendingReboot, All = -1 }
    public enum UpdateRelationship
    {
        UpdatesAreRevisionsOfThisUpdate, UpdatesWithStaleUpdateApprovals, UpdatesIncludedInUpdate, UpdatesIncludingUpdate,
        UpdatesSupersededByUpdate, UpdatesSupersedingUpdate
    }
    public enum MsrcSeverity { Unspecified, Low, Moderate, Important, Critical }
    public enum PublicationState { Published, Expired }
    public enum SynchronizationResult { Unknown, Succeeded, Failed, Canceled }

    public class WsusObjectNotFoundException : Exception
    {
        public WsusObjectNotFoundException(string message) : base(message) { }
    }

    public class UpdateRevisionId
    {
        public UpdateRevisionId() { }
        public UpdateRevisionId(Guid updateId) { UpdateId = updateId; }
        public UpdateRevisionId(Guid updateId, int revisionNumber) { UpdateId = updateId; RevisionNumber = revisionNumber; }
        public Guid UpdateId { get; set; }
        /// <summary>0 stands for the update's latest revision.</summary>
        public int RevisionNumber { get; set; }
    }

    public class ComputerTargetScope
    {
        public DateTime ToLastSyncTime { get; set; } = DateTime.MaxValue;
        /// <summary>
        /// GetComputerTargets here never reads this flag, unlike the library, which leaves out
        /// computers reporting through downstream servers when it is false.
        /// </summary>
        public bool IncludeDownstreamComputerTargets { get; set; } = true;
        public UpdateInstallationStates IncludedInstallationStates { get; set; } = UpdateInstallationStates.All;
    }

    public class UpdateScope
    {
        public UpdateInstallationStates IncludedInstallationStates { get; set; } = UpdateInstallationStates.All;
    }

    public class ComputerTargetCollection : Collection<IComputerTarget> { }
    public class ComputerTargetGroupCollection : Collection<IComputerTargetGroup> { }
    public class UpdateCollection : Collection<IUpdate> { }
    public class UpdateApprovalCollection : Collection<IUpdateApproval> { }
    public class UpdateSummaryCollection : Collection<IUpdateSummary> { }
    public class UpdateInstallationInfoCollection : Collection<IUpdateInstallationInfo> { }
    public class UpdateClassificationCollection : Collection<IUpdateClassification> { }
    public class UpdateCategoryCollection : Collection<object> { }

    public interface IUpdateServer
    {
        ComputerTargetCollection GetComputerTargets();
        ComputerTargetCollection GetComputerTargets(ComputerTargetScope scope);
        int GetComputerTargetCount();
        IComputerTarget GetComputerTarget(string id);
        IComputerTarget RegisterComputer(string fullDomainName);
        ComputerTargetGroupCollection GetComputerTargetGroups();
        IComputerTargetGroup GetComputerTargetGroup(Guid id);
        IComputerTargetGroup CreateComputerTargetGroup(string name);
        IComputerTargetGroup CreateComputerTargetGroup(string name, IComputerTargetGroup parent);
        UpdateCollection GetUpdates();
        UpdateCollection GetUpdates(ApprovedStates approvedStates, DateTime fromArrivalDate, DateTime toArrivalDate,
            UpdateCategoryCollection categories, UpdateClassificationCollection classifications);
        IUpdate GetUpdate(UpdateRevisionId id);
        IUpdateClassification GetUpdateClassification(Guid id);
        UpdateClassificationCollection GetUpdateClassifications(DateTime fromArrivalDate, DateTime toArrivalDate);
        IDatabaseConfiguration GetDatabaseConfiguration();
        ISubscription GetSubscription();
        IUpdateServerConfiguration GetConfiguration();
    }

    /// <summary>
    /// Declares no members here, while the library's configuration interface carries the server's
    /// settings, so GetConfiguration gives an object through which nothing can be read or changed.
    /// </summary>
    public interface IUpdateServerConfiguration { }
    public interface IDatabaseConfiguration { string ServerName { get; } }
    public interface ISubscription
    {
        ISynchronizationInfo GetLastSynchronizationInfo();
        DateTime GetNextSynchronizationTime();
    }
    public interface ISynchronizationInfo
    {
        DateTime EndTime { get; }
        SynchronizationResult Result { get; }
    }

    public interface IComputerTarget
    {
        string FullDomainName { get; }
        DateTime LastReportedStatusTime { get; }
        IComputerTargetGroup GetComputerTargetGroup();
        UpdateInstallationInfoCollection GetUpdateInstallationInfoPerUpdate();
        UpdateInstallationInfoCollection GetUpdateInstallationInfoPerUpdate(UpdateScope scope);
        void Delete();
    }

    public interface IComputerTargetGroup
    {
        Guid Id { get; }
        string Name { get; }
        ComputerTargetCollection GetComputerTargets();
        void AddComputerTarget(IComputerTarget computer);
        ComputerTargetGroupCollection GetChildTargetGroups();
        IComputerTargetGroup GetParentTargetGroup();
        UpdateSummaryCollection GetSummaryPerUpdate();
        UpdateSummaryCollection GetTotalSummaryPerComputerTarget();
        UpdateInstallationInfoCollection GetUpdateInstallationInfoPerComputerTarget(IUpdate update);
        void Delete();
    }

    public interface IUpdateClassification
    {
        Guid Id { get; }
    }

    public interface IUpdate
    {
        UpdateRevisionId Id { get; }
        string Title { get; }
        string Description { get; }
        string LegacyName { get; }
        string UpdateClassificationTitle { get; }
        DateTime ArrivalDate { get; }
        DateTime CreationDate { get; }
        MsrcSeverity MsrcSeverity { get; }
        StringCollection KnowledgebaseArticles { get; }
        StringCollection SecurityBulletins { get; }
        StringCollection AdditionalInformationUrls { get; }
        PublicationState PublicationState { get; }
        bool IsApproved { get; }
        bool IsDeclined { get; }
        bool HasStaleUpdateApprovals { get; }
        UpdateApprovalCollection GetUpdateApprovals();
        UpdateCollection GetRelatedUpdates(UpdateRelationship relationship);
        UpdateSummaryCollection GetSummaryPerComputerTargetGroup();
        IUpdateApproval Approve(UpdateApprovalAction action, IComputerTargetGroup group);
        IUpdateApproval Approve(UpdateApprovalAction action, IComputerTargetGroup group, DateTime deadline);
        void RefreshUpdateApprovals();
        void Decline();
        string GetLicenseAgreement();
        void AcceptLicenseAgreement();
    }

    public interface IUpdateApproval
    {
        UpdateApprovalAction Action { get; }
        DateTime Deadline { get; }
        DateTime CreationDate { get; }
        IComputerTargetGroup GetComputerTargetGroup();
        IUpdate GetUpdate();
        void Delete();
    }

    public interface IUpdateSummary
    {
        Guid UpdateId { get; }
        Guid ComputerTargetGroupId { get; }
        string ComputerTargetId { get; }
        int UnknownCount { get; }
        int NotApplicableCount { get; }
        int NotInstalledCount { get; }
        int DownloadedCount { get; }
        int InstalledCount { get; }
        int FailedCount { get; }
        DateTime LastUpdated { get; }
    }

    public interface IUpdateInstallationInfo
    {
        UpdateInstallationState UpdateInstallationState { get; }
        IUpdate GetUpdate();
        IComputerTarget GetComputerTarget();
    }

    /// <summary>An object of the state: one element of the data file. Two objects are equal when they
    /// stand for the same element.</summary>
    internal abstract class Node
    {
        internal readonly UpdateServer S;
        internal readonly XElement E;
        protected Node(UpdateServer s, XElement e) { S = s; E = e; }
        public override bool Equals(object obj) { return obj is Node && ((Node)obj).E == E; }
        public override int GetHashCode() { return E.GetHashCode(); }
        internal string Text(string name) { return (string)E.Attribute(name) ?? ""; }
        internal Guid Guid(string name) { return new Guid(Text(name)); }
        internal DateTime Date(string name, DateTime missing) { return DateOf(E, name, missing); }
        internal static DateTime DateOf(XElement e, string name, DateTime missing)
        {
            string s = (string)e.Attribute(name);
            return string.IsNullOrEmpty(s) ? missing : XmlConvert.ToDateTime(s, XmlDateTimeSerializationMode.Utc);
        }
        internal static string DateText(DateTime value) { return XmlConvert.ToString(value, XmlDateTimeSerializationMode.Utc); }
        /// <summary>The state holds UTC; a caller's local time is converted before it is compared.</summary>
        internal static DateTime Utc(DateTime value) { return value.Kind == DateTimeKind.Local ? value.ToUniversalTime() : value; }
    }

    internal class UpdateServer : IUpdateServer, IDatabaseConfiguration, ISubscription, ISynchronizationInfo, IUpdateServerConfiguration
    {
        private readonly string path;
        internal readonly XElement Root;

        internal UpdateServer(string path)
        {
            this.path = path;
            Root = XDocument.Load(path).Root;
            AddBuiltInGroup(ComputerTargetGroupId.AllComputers, "All Computers", null);
            AddBuiltInGroup(ComputerTargetGroupId.UnassignedComputers, "Unassigned Computers", ComputerTargetGroupId.AllComputers);
        }

        private void AddBuiltInGroup(Guid id, string name, Guid? parent)
        {
            if (Root.Elements("Group").Any(g => new Guid((string)g.Attribute("Id")) == id)) return;
            Root.AddFirst(new XElement("Group", new XAttribute("Id", id), new XAttribute("Name", name),
                parent == null ? null : new XAttribute("Parent", parent)));
        }

        internal void Save() { Root.Document.Save(path); }

        internal IEnumerable<Computer> Computers() { return Root.Elements("Computer").Select(e => new Computer(this, e)); }
        internal IEnumerable<TargetGroup> Groups() { return Root.Elements("Group").Select(e => new TargetGroup(this, e)); }
        internal IEnumerable<Approval> Approvals() { return Root.Elements("Approval").Select(e => new Approval(this, e)); }
        internal IEnumerable<Update> Revisions(Guid id)
        {
            return Root.Elements("Update").Select(e => new Update(this, e)).Where(u => u.Id.UpdateId == id);
        }
        /// <summary>The latest revision of every update.</summary>
        internal IEnumerable<Update> LatestUpdates()
        {
            return Root.Elements("Update").Select(e => new Update(this, e)).GroupBy(u => u.Id.UpdateId)
                .Select(g => g.OrderByDescending(u => u.Id.RevisionNumber).First());
        }
        internal Update Latest(Guid id) { return Revisions(id).OrderByDescending(u => u.Id.RevisionNumber).FirstOrDefault(); }

        internal static T Collect<T, TItem>(IEnumerable<TItem> items) where T : Collection<TItem>, new()
        {
            T c = new T();
            foreach (TItem item in items) c.Add(item);
            return c;
        }

        public ComputerTargetCollection GetComputerTargets() { return GetComputerTargets(new ComputerTargetScope()); }

        public ComputerTargetCollection GetComputerTargets(ComputerTargetScope scope)
        {
            return Collect<ComputerTargetCollection, IComputerTarget>(Computers().Where(c =>
                c.LastSyncTime <= Node.Utc(scope.ToLastSyncTime) &&
                (scope.IncludedInstallationStates == UpdateInstallationStates.All ||
                 c.Infos(scope.IncludedInstallationStates).Any())));
        }

        public int GetComputerTargetCount() { return Computers().Count(); }

        public IComputerTarget GetComputerTarget(string id)
        {
            Computer c = Computers().FirstOrDefault(x => x.Id == id);
            if (c == null) throw new WsusObjectNotFoundException("Computer " + id + " was not found.");
            return c;
        }

        public IComputerTarget RegisterComputer(string fullDomainName)
        {
            if (Computers().Any(x => string.Equals(x.Id, fullDomainName, StringComparison.OrdinalIgnoreCase)))
                throw new InvalidOperationException("The computer " + fullDomainName + " is already registered.");
            XElement e = new XElement("Computer", new XAttribute("Name", fullDomainName));
            Root.Add(e);
            Save();
            return new Computer(this, e);
        }

        public ComputerTargetGroupCollection GetComputerTargetGroups()
        {
            return Collect<ComputerTargetGroupCollection, IComputerTargetGroup>(Groups());
        }

        public IComputerTargetGroup GetComputerTargetGroup(Guid id)
        {
            TargetGroup g = Groups().FirstOrDefault(x => x.Id == id);
            if (g == null) throw new WsusObjectNotFoundException("Computer target group " + id + " was not found.");
            return g;
        }

        public IComputerTargetGroup CreateComputerTargetGroup(string name)
        {
            return CreateComputerTargetGroup(name, GetComputerTargetGroup(ComputerTargetGroupId.AllComputers));
        }

        public IComputerTargetGroup CreateComputerTargetGroup(string name, IComputerTargetGroup parent)
        {
            if (Groups().Any(x => x.Name == name))
                throw new ArgumentException("A computer target group named " + name + " already exists.");
            XElement e = new XElement("Group", new XAttribute("Id", System.Guid.NewGuid()), new XAttribute("Name", name),
                new XAttribute("Parent", parent.Id));
            Root.Add(e);
            Save();
            return new TargetGroup(this, e);
        }

        public UpdateCollection GetUpdates()
        {
            return GetUpdates(ApprovedStates.Any, DateTime.MinValue, DateTime.MaxValue, null, null);
        }

        public UpdateCollection GetUpdates(ApprovedStates approvedStates, DateTime fromArrivalDate, DateTime toArrivalDate,
            UpdateCategoryCollection categories, UpdateClassificationCollection classifications)
        {
            // The categories argument is never read here, while the library keeps only updates in
            // the given categories; only approval state, arrival dates and classifications filter
            // the result.
            return Collect<UpdateCollection, IUpdate>(LatestUpdates().Where(u =>
                u.HasApprovedState(approvedStates) &&
                u.ArrivalDate >= Node.Utc(fromArrivalDate) && u.ArrivalDate <= Node.Utc(toArrivalDate) &&
                (classifications == null || classifications.Any(c => c.Id == u.ClassificationId))));
        }

        public IUpdate GetUpdate(UpdateRevisionId id)
        {
            Update u = id.RevisionNumber == 0 ? Latest(id.UpdateId)
                : Revisions(id.UpdateId).FirstOrDefault(x => x.Id.RevisionNumber == id.RevisionNumber);
            if (u == null)
                throw new WsusObjectNotFoundException("Update " + id.UpdateId + " revision " + id.RevisionNumber + " was not found.");
            return u;
        }

        public IUpdateClassification GetUpdateClassification(Guid id)
        {
            Classification c = Root.Elements("Classification").Select(e => new Classification(this, e)).FirstOrDefault(x => x.Id == id);
            if (c == null) throw new WsusObjectNotFoundException("Update classification " + id + " was not found.");
            return c;
        }

        /// <summary>
        /// Both dates are ignored and every classification in the data file is returned, unlike the
        /// library, which keeps only those that arrived within the range.
        /// </summary>
        public UpdateClassificationCollection GetUpdateClassifications(DateTime fromArrivalDate, DateTime toArrivalDate)
        {
            return Collect<UpdateClassificationCollection, IUpdateClassification>(
                Root.Elements("Classification").Select(e => new Classification(this, e)));
        }

        public IDatabaseConfiguration GetDatabaseConfiguration() { return this; }
        public ISubscription GetSubscription() { return this; }
        public IUpdateServerConfiguration GetConfiguration() { return this; }
        public string ServerName { get { return (string)Root.Attribute("DatabaseServer") ?? ""; } }
        public ISynchronizationInfo GetLastSynchronizationInfo() { return this; }
        public DateTime GetNextSynchronizationTime() { return Node.DateOf(Root, "NextSync", DateTime.MinValue); }
        public DateTime EndTime { get { return Node.DateOf(Root, "LastSyncEnd", DateTime.MinValue); } }
        public SynchronizationResult Result
        {
            get
            {
                string s = (string)Root.Attribute("LastSyncResult");
                return s == null ? SynchronizationResult.Unknown : (SynchronizationResult)Enum.Parse(typeof(SynchronizationResult), s);
            }
        }
    }

    internal class Classification : Node, IUpdateClassification
    {
        internal Classification(UpdateServer s, XElement e) : base(s, e) { }
        public Guid Id { get { return Guid("Id"); } }
        public string Title { get { return Text("Title"); } }
    }

    internal class Computer : Node, IComputerTarget
    {
        internal Computer(UpdateServer s, XElement e) : base(s, e) { }
        public string Id { get { return Text("Name"); } }
        public string FullDomainName { get { return Text("Name"); } }
        public DateTime LastSyncTime { get { return Date("LastSync", DateTime.MinValue); } }
        public DateTime LastReportedStatusTime { get { return Date("LastReportedStatus", DateTime.MinValue); } }
        internal List<Guid> GroupIds
        {
            get { return Text("Groups").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).Select(x => new Guid(x)).ToList(); }
            set { E.SetAttributeValue("Groups", string.Join(" ", value)); }
        }

        internal bool IsMemberOf(Guid group)
        {
            List<Guid> ids = GroupIds;
            return group == ComputerTargetGroupId.AllComputers || ids.Contains(group) ||
                (group == ComputerTargetGroupId.UnassignedComputers && ids.Count == 0);
        }

        /// <summary>The state of an update here; one never reported is Unknown.</summary>
        internal UpdateInstallationState StateOf(Update u)
        {
            XElement state = StateElement(u);
            return state == null ? UpdateInstallationState.Unknown
                : (UpdateInstallationState)Enum.Parse(typeof(UpdateInstallationState), state.Value);
        }

        internal bool HasReported(Update u) { return StateElement(u) != null; }

        private XElement StateElement(Update u)
        {
            return E.Elements("State").FirstOrDefault(x => new Guid((string)x.Attribute("Update")) == u.Id.UpdateId);
        }

        /// <summary>This computer's state for every update that is not declined, limited to the given states.</summary>
        internal IEnumerable<InstallationInfo> Infos(UpdateInstallationStates states)
        {
            return S.LatestUpdates().Where(u => !u.IsDeclined).Select(u => new InstallationInfo(this, u, StateOf(u)))
                .Where(i => ((int)states & (1 << (int)i.UpdateInstallationState)) != 0);
        }

        public IComputerTargetGroup GetComputerTargetGroup()
        {
            List<Guid> ids = GroupIds;
            return S.GetComputerTargetGroup(ids.Count == 0 ? ComputerTargetGroupId.UnassignedComputers : ids[0]);
        }

        public UpdateInstallationInfoCollection GetUpdateInstallationInfoPerUpdate() { return GetUpdateInstallationInfoPerUpdate(new UpdateScope()); }

        public UpdateInstallationInfoCollection GetUpdateInstallationInfoPerUpdate(UpdateScope scope)
        {
            return UpdateServer.Collect<UpdateInstallationInfoCollection, IUpdateInstallationInfo>(Infos(scope.IncludedInstallationStates));
        }

        public void Delete()
        {
            E.Remove();
            S.Save();
        }
    }

    internal class InstallationInfo : IUpdateInstallationInfo
    {
        private readonly Computer computer;
        private readonly Update update;
        internal InstallationInfo(Computer c, Update u, UpdateInstallationState state) { computer = c; update = u; UpdateInstallationState = state; }
        public UpdateInstallationState UpdateInstallationState { get; private set; }
        public IUpdate GetUpdate() { return update; }
        public IComputerTarget GetComputerTarget() { return computer; }
    }

    internal class Summary : IUpdateSummary
    {
        /// <summary>Counts the states of the given updates on the given computers.</summary>
        internal Summary(IEnumerable<Computer> computers, IEnumerable<Update> updates)
        {
            LastUpdated = DateTime.MinValue;
            foreach (Computer c in computers)
                foreach (Update u in updates)
                {
                    switch (c.StateOf(u))
                    {
                        case UpdateInstallationState.NotApplicable: NotApplicableCount++; break;
                        case UpdateInstallationState.NotInstalled: NotInstalledCount++; break;
                        case UpdateInstallationState.Downloaded: DownloadedCount++; break;
                        case UpdateInstallationState.Installed: InstalledCount++; break;
                        // A pending-reboot state adds to none of the counts, and IUpdateSummary
                        // here has no count for it, unlike the library's, which reports it in
                        // InstalledPendingRebootCount.
                        case UpdateInstallationState.InstalledPendingReboot: break;
                        case UpdateInstallationState.Failed: FailedCount++; break;
                        default: UnknownCount++; break;
                    }
                    if (c.HasReported(u) && c.LastReportedStatusTime > LastUpdated) LastUpdated = c.LastReportedStatusTime;
                }
        }
        public Guid UpdateId { get; internal set; }
        public Guid ComputerTargetGroupId { get; internal set; }
        public string ComputerTargetId { get; internal set; }
        public int UnknownCount { get; private set; }
        public int NotApplicableCount { get; private set; }
        public int NotInstalledCount { get; private set; }
        public int DownloadedCount { get; private set; }
        public int InstalledCount { get; private set; }
        public int FailedCount { get; private set; }
        public DateTime LastUpdated { get; private set; }
    }

    internal class TargetGroup : Node, IComputerTargetGroup
    {
        internal TargetGroup(UpdateServer s, XElement e) : base(s, e) { }
        public Guid Id { get { return Guid("Id"); } }
        public string Name { get { return Text("Name"); } }
        private bool IsBuiltIn { get { return Id == ComputerTargetGroupId.AllComputers || Id == ComputerTargetGroupId.UnassignedComputers; } }
        internal IEnumerable<Computer> Members() { return S.Computers().Where(c => c.IsMemberOf(Id)); }
        private IEnumerable<Update> CurrentUpdates() { return S.LatestUpdates().Where(u => !u.IsDeclined); }

        public ComputerTargetCollection GetComputerTargets()
        {
            return UpdateServer.Collect<ComputerTargetCollection, IComputerTarget>(Members());
        }

        public void AddComputerTarget(IComputerTarget computer)
        {
            Computer c = (Computer)computer;
            List<Guid> ids = c.GroupIds;
            if (IsBuiltIn || ids.Contains(Id)) return;
            ids.Add(Id);
            c.GroupIds = ids;
            S.Save();
        }

        public ComputerTargetGroupCollection GetChildTargetGroups()
        {
            return UpdateServer.Collect<ComputerTargetGroupCollection, IComputerTargetGroup>(
                S.Groups().Where(g => g.Text("Parent") != "" && g.Guid("Parent") == Id));
        }

        public IComputerTargetGroup GetParentTargetGroup()
        {
            return Text("Parent") == "" ? null : S.GetComputerTargetGroup(Guid("Parent"));
        }

        public UpdateSummaryCollection GetSummaryPerUpdate()
        {
            List<Computer> members = Members().ToList();
            return UpdateServer.Collect<UpdateSummaryCollection, IUpdateSummary>(CurrentUpdates().Select(u =>
                new Summary(members, new[] { u }) { UpdateId = u.Id.UpdateId, ComputerTargetGroupId = Id }));
        }

        public UpdateSummaryCollection GetTotalSummaryPerComputerTarget()
        {
            List<Update> updates = CurrentUpdates().ToList();
            return UpdateServer.Collect<UpdateSummaryCollection, IUpdateSummary>(Members().Select(c =>
                new Summary(new[] { c }, updates) { ComputerTargetId = c.Id, ComputerTargetGroupId = Id }));
        }

        public UpdateInstallationInfoCollection GetUpdateInstallationInfoPerComputerTarget(IUpdate update)
        {
            Update u = (Update)update;
            return UpdateServer.Collect<UpdateInstallationInfoCollection, IUpdateInstallationInfo>(
                Members().Select(c => new InstallationInfo(c, u, c.StateOf(u))));
        }

        /// <summary>Deletes the group with its child groups, their memberships and approvals.</summary>
        public void Delete()
        {
            if (IsBuiltIn) throw new InvalidOperationException("The group " + Name + " is built in and cannot be deleted.");
            DeleteTree();
            S.Save();
        }

        private void DeleteTree()
        {
            foreach (TargetGroup child in GetChildTargetGroups()) child.DeleteTree();
            foreach (Computer c in S.Computers())
            {
                List<Guid> ids = c.GroupIds;
                if (ids.Remove(Id)) c.GroupIds = ids;
            }
            foreach (Approval a in S.Approvals().Where(a => a.Guid("Group") == Id).ToList()) a.E.Remove();
            E.Remove();
        }
    }

    internal class Update : Node, IUpdate
    {
        internal Update(UpdateServer s, XElement e) : base(s, e) { }
        public UpdateRevisionId Id { get { return new UpdateRevisionId(Guid("Id"), int.Parse(Text("Revision"))); } }
        public string Title { get { return Text("Title"); } }
        public string Description { get { return Text("Description"); } }
        public string LegacyName { get { return Text("LegacyName"); } }
        internal Guid ClassificationId { get { return Guid("Classification"); } }
        public string UpdateClassificationTitle { get { return ((Classification)S.GetUpdateClassification(ClassificationId)).Title; } }
        public DateTime ArrivalDate { get { return Date("Arrival", DateTime.MinValue); } }
        public DateTime CreationDate { get { return Date("Created", DateTime.MinValue); } }
        public MsrcSeverity MsrcSeverity
        {
            get { return Text("Severity") == "" ? MsrcSeverity.Unspecified : (MsrcSeverity)Enum.Parse(typeof(MsrcSeverity), Text("Severity")); }
        }
        public StringCollection KnowledgebaseArticles { get { return Strings("KBArticle"); } }
        public StringCollection SecurityBulletins { get { return Strings("SecurityBulletin"); } }
        public StringCollection AdditionalInformationUrls { get { return Strings("Url"); } }
        public PublicationState PublicationState
        {
            get { return Text("State") == "" ? PublicationState.Published : (PublicationState)Enum.Parse(typeof(PublicationState), Text("State")); }
        }
        public bool IsDeclined { get { return Text("Declined") == "true"; } }

        private StringCollection Strings(string name)
        {
            StringCollection c = new StringCollection();
            foreach (XElement e in E.Elements(name)) c.Add(e.Value);
            return c;
        }

        private IEnumerable<Approval> OwnApprovals()
        {
            return S.Approvals().Where(a => a.Guid("Update") == Id.UpdateId && int.Parse(a.Text("Revision")) == Id.RevisionNumber);
        }

        private IEnumerable<Update> OtherRevisions() { return S.Revisions(Id.UpdateId).Where(u => u.Id.RevisionNumber != Id.RevisionNumber); }

        /// <summary>Approved: some revision of the update holds an approval other than NotApproved.</summary>
        public bool IsApproved
        {
            get { return S.Revisions(Id.UpdateId).SelectMany(u => u.OwnApprovals()).Any(a => a.Action != UpdateApprovalAction.NotApproved); }
        }

        /// <summary>Stale approvals are those held by another revision of the same update.</summary>
        public bool HasStaleUpdateApprovals { get { return OtherRevisions().Any(u => u.OwnApprovals().Any()); } }

        internal bool HasApprovedState(ApprovedStates states)
        {
            return states == ApprovedStates.Any ||
                ((states & ApprovedStates.NotApproved) != 0 && !IsApproved && !IsDeclined) ||
                ((states & ApprovedStates.LatestRevisionApproved) != 0 && OwnApprovals().Any(a => a.Action != UpdateApprovalAction.NotApproved)) ||
                ((states & ApprovedStates.Approved) != 0 && IsApproved);
        }

        public UpdateApprovalCollection GetUpdateApprovals()
        {
            return UpdateServer.Collect<UpdateApprovalCollection, IUpdateApproval>(OwnApprovals());
        }

        public UpdateCollection GetRelatedUpdates(UpdateRelationship relationship)
        {
            IEnumerable<Update> related;
            switch (relationship)
            {
                case UpdateRelationship.UpdatesAreRevisionsOfThisUpdate: related = OtherRevisions(); break;
                case UpdateRelationship.UpdatesWithStaleUpdateApprovals: related = OtherRevisions().Where(u => u.OwnApprovals().Any()); break;
                case UpdateRelationship.UpdatesIncludedInUpdate: related = Targets("Includes"); break;
                case UpdateRelationship.UpdatesIncludingUpdate: related = Sources("Includes"); break;
                case UpdateRelationship.UpdatesSupersededByUpdate: related = Targets("Supersedes"); break;
                default: related = Sources("Supersedes"); break;
            }
            return UpdateServer.Collect<UpdateCollection, IUpdate>(related);
        }

        /// <summary>The updates this one names in its relation elements of the given kind.</summary>
        private IEnumerable<Update> Targets(string kind)
        {
            return E.Elements(kind).Select(x => S.Latest(new Guid(x.Value))).Where(u => u != null);
        }

        /// <summary>The updates that name this one in their relation elements of the given kind.</summary>
        private IEnumerable<Update> Sources(string kind)
        {
            return S.LatestUpdates().Where(u => u.E.Elements(kind).Any(x => new Guid(x.Value) == Id.UpdateId));
        }

        public UpdateSummaryCollection GetSummaryPerComputerTargetGroup()
        {
            return UpdateServer.Collect<UpdateSummaryCollection, IUpdateSummary>(S.Groups().Select(g =>
                new Summary(g.Members(), new[] { this }) { UpdateId = Id.UpdateId, ComputerTargetGroupId = g.Id }));
        }

        public IUpdateApproval Approve(UpdateApprovalAction action, IComputerTargetGroup group)
        {
            return Approve(action, group, DateTime.MaxValue);
        }

        /// <summary>Replaces this revision's approval for the group; an approval makes a declined update visible again.</summary>
        public IUpdateApproval Approve(UpdateApprovalAction action, IComputerTargetGroup group, DateTime deadline)
        {
            foreach (Approval old in OwnApprovals().Where(a => a.Guid("Group") == group.Id).ToList()) old.E.Remove();
            E.SetAttributeValue("Declined", null);
            XElement e = new XElement("Approval", new XAttribute("Update", Id.UpdateId), new XAttribute("Revision", Id.RevisionNumber),
                new XAttribute("Group", group.Id), new XAttribute("Action", action),
                deadline == DateTime.MaxValue ? null : new XAttribute("Deadline", DateText(deadline)),
                new XAttribute("Created", DateText(DateTime.UtcNow)));
            S.Root.Add(e);
            S.Save();
            return new Approval(S, e);
        }

        /// <summary>Moves the stale approvals onto this revision, unless this revision already holds one for that group.</summary>
        public void RefreshUpdateApprovals()
        {
            foreach (Approval a in OtherRevisions().SelectMany(u => u.OwnApprovals()).ToList())
            {
                if (OwnApprovals().Any(own => own.Guid("Group") == a.Guid("Group")))
                    a.E.Remove();
                else
                    a.E.SetAttributeValue("Revision", Id.RevisionNumber);
            }
            S.Save();
        }

        /// <summary>Declines this revision and removes every approval of the update.</summary>
        public void Decline()
        {
            foreach (Approval a in S.Revisions(Id.UpdateId).SelectMany(u => u.OwnApprovals()).ToList()) a.E.Remove();
            E.SetAttributeValue("Declined", "true");
            S.Save();
        }

        /// <summary>
        /// Returns the agreement's text, and throws when the update has none, whereas the library's
        /// GetLicenseAgreement returns an agreement object.
        /// </summary>
        public string GetLicenseAgreement()
        {
            if (Text("License") == "") throw new InvalidOperationException("The update " + Title + " has no license agreement.");
            return Text("License");
        }

        public void AcceptLicenseAgreement()
        {
            GetLicenseAgreement();
            E.SetAttributeValue("LicenseAccepted", "true");
            S.Save();
        }
    }

    internal class Approval : Node, IUpdateApproval
    {
        internal Approval(UpdateServer s, XElement e) : base(s, e) { }
        public UpdateApprovalAction Action { get { return (UpdateApprovalAction)Enum.Parse(typeof(UpdateApprovalAction), Text("Action")); } }
        public DateTime Deadline { get { return Date("Deadline", DateTime.MaxValue); } }
        public DateTime CreationDate { get { return Date("Created", DateTime.MinValue); } }
        public IComputerTargetGroup GetComputerTargetGroup() { return S.GetComputerTargetGroup(Guid("Group")); }
        public IUpdate GetUpdate() { return S.GetUpdate(new UpdateRevisionId(Guid("Update"), int.Parse(Text("Revision")))); }

        public void Delete()
        {
            E.Remove();
            S.Save();
        }
    }
}
