/*
 * Replays an exported XML description of target groups and update approvals onto the update server
 * that AdminProxy returns. The constructor turns the chosen SettingsToImport flags into a set of
 * element names. ImportData walks the reader, sends start tags in that set to ProcessNode and end
 * tags to ProcessEndElement, and skips other elements whole. An UpdateApprovalStatus element fixes
 * requiredUpdate, its Approval children fill requiredApprovals, and its closing tag reconciles the
 * server's approvals against that list. The targetGroups cache also decides which groups survive
 * the optional final deletion.
 */
using System;
using System.Collections;
using System.Data.SqlClient;
using System.Xml;
using System.Xml.XPath;
using Microsoft.UpdateServices.Administration;

using System.Collections.Generic;

namespace Microsoft.WsusMigrationTools
{
    public class ImportServerStatus
    {
        private string serverRelease;
        /// <summary>
        /// Update named by the UpdateApprovalStatus element being read. It is null when that
        /// revision is not on the server, which makes the Declined, NotApproved, NoApprovals and
        /// Approval handlers and the closing-tag handler do nothing for that element.
        /// </summary>
        private IUpdate requiredUpdate;
        private IUpdateServer updateServer;
        private IUpdateServerConfiguration serverConfiguration;

        /// <summary>
        /// Each list holds ServerStatus so the reader descends into that element instead of
        /// skipping its whole subtree, and the nested elements become reachable.
        /// </summary>
        string[] ImportTargetGroupsNodeList = new string[] {
            MigrationToolConstants.ServerStatusNode,
            MigrationToolConstants.TargetGroupNode
        };

        string[] ImportApprovalsNodeList = new string[] { 
            MigrationToolConstants.ServerStatusNode,
            MigrationToolConstants.UpdateApprovalStatusNode,
            MigrationToolConstants.ApprovalNode,
            MigrationToolConstants.DeclinedNode,
            MigrationToolConstants.NotApprovedNode,
            MigrationToolConstants.NoApprovalsNode
        };

        string[] ImportAllNodeList = new string[] 
        { 
            MigrationToolConstants.ServerStatusNode,
            MigrationToolConstants.TargetGroupNode,
            MigrationToolConstants.UpdateApprovalStatusNode,
            MigrationToolConstants.ApprovalNode,
            MigrationToolConstants.DeclinedNode,
            MigrationToolConstants.NotApprovedNode,
            MigrationToolConstants.NoApprovalsNode
        };

        /// <summary>
        /// Entries are string[4] holding action name, deadline in "u" format, revision number and
        /// group name, in that order. The list is cleared at each UpdateApprovalStatus start tag.
        /// </summary>
        ArrayList requiredApprovals = new ArrayList();
        /// <summary>
        /// Cache from group name to group. Every group found or created by name during the import
        /// is added here, and at the end only groups whose names are keys survive
        /// DeleteUnmatchedTargetGroups.
        /// </summary>
        Hashtable targetGroups = new Hashtable();
        /// <summary>
        /// Element names ImportData hands on. With All the same name is added up to three times,
        /// which Contains ignores.
        /// </summary>
        ArrayList nodesToProcess = new ArrayList();
        SettingsToImport settingsToImport;
        ImportOptions importOptions;
        ArrayList importOptionsList = new ArrayList();
        /// <summary>
        /// Maps each single SettingsToImport value to its list of element names, so the flag loop
        /// below can look each one up.
        /// </summary>
        Hashtable nodesForModes = new Hashtable();

        public ImportServerStatus(SettingsToImport settingsToImport, ImportOptions importOptions)
        {
            this.settingsToImport = settingsToImport;
            this.importOptions = importOptions;

            Array.Sort(ImportTargetGroupsNodeList);
            Array.Sort(ImportApprovalsNodeList);
            Array.Sort(ImportAllNodeList);

            nodesForModes.Add(SettingsToImport.TargetGroups, ImportTargetGroupsNodeList);
            nodesForModes.Add(SettingsToImport.Approvals, ImportApprovalsNodeList);
            nodesForModes.Add(SettingsToImport.All, ImportAllNodeList);

            // A value is included when all its bits are set. For All (0x1F) this holds for 4, 8
            // and 0x1F, so all three lists are merged. For 12 (TargetGroups|Approvals) only the
            // first two are merged. For 4, only TargetGroups is used.
            foreach (SettingsToImport setting in Enum.GetValues(typeof(SettingsToImport)))
            {
                if ((settingsToImport & setting) == setting)
                {
                    string[] nodes = (string[])nodesForModes[setting];
                    foreach (string item in nodes)
                    {
                        nodesToProcess.Add(item);
                    }
                }
            }
        }

        public void ImportData(XmlTextReader reader)
        {
            // The cache is rebuilt on each call. The two built-in groups are seeded under the
            // ToString of their ids rather than their names, and the deletion step excludes them
            // by id.
            targetGroups = new Hashtable();
            updateServer = AdminProxy.GetUpdateServer();
            serverConfiguration = updateServer.GetConfiguration();
            // special case
            targetGroups.Add(ComputerTargetGroupId.AllComputers.ToString(), updateServer.GetComputerTargetGroup(ComputerTargetGroupId.AllComputers));
            targetGroups.Add(ComputerTargetGroupId.UnassignedComputers.ToString(), updateServer.GetComputerTargetGroup(ComputerTargetGroupId.UnassignedComputers));

            // With whitespace dropped, MoveToContent stops on the root element. The loop's first
            // Read then enters the root's children, so the root's own name is never checked.
            reader.WhitespaceHandling = WhitespaceHandling.None;
            reader.MoveToContent();

            bool skip = false;
            // Skip already leaves the reader on the node after the skipped subtree. The skip flag
            // stops the loop from calling Read again, which would step over that node unseen.
            while (skip || reader.Read())
            {
                skip = false;
                switch (reader.NodeType)
                {
                    case XmlNodeType.Element:
                        if (nodesToProcess.Contains(reader.Name))
                        {
                            ProcessNode(reader);
                        }
                        else
                        {
                            reader.Skip();
                            skip = true;
                        }
                        break;
                    case XmlNodeType.EndElement:
                        // Only the closing UpdateApprovalStatus tag does work in
                        // ProcessEndElement. Other listed end tags pass through it.
                        if (nodesToProcess.Contains(reader.Name))
                        {
                            ProcessEndElement(reader);
                        }
                        break;
                }
            }

            // Runs after the whole file is read, so a group named anywhere in it counts as
            // matched, including one only used as a parent or approval group. Example: a server
            // group Lab that the file never mentions is deleted.
            if((importOptions & ImportOptions.DeleteUnmatchedTargetGroups)== ImportOptions.DeleteUnmatchedTargetGroups)
            {
                // delete unmarked target groups that were not part of the import file.
                ArrayList marked = new ArrayList();
                // Groups are collected first, so the enumeration of the server's group collection
                // ends before any Delete call.
                foreach (IComputerTargetGroup targetGroup in updateServer.GetComputerTargetGroups())
                {
                    if (targetGroup.Id != ComputerTargetGroupId.UnassignedComputers &&
                        targetGroup.Id != ComputerTargetGroupId.AllComputers &&
                        !targetGroups.ContainsKey(targetGroup.Name))
                    {
                        marked.Add(targetGroup);
                    }
                }

                foreach (IComputerTargetGroup group in marked)
                {
                    // The name is read before Delete so the log line can still report it.
                    string groupName = group.Name;
                    group.Delete();
                    Console.WriteLine("Deleted targetgroup {0} as it did not exist in the xml.", groupName);
                }
            }
        }

        private void ProcessEndElement(XmlTextReader reader)
        {
            // Runs once the start tag and all Approval children of an UpdateApprovalStatus element
            // have been read, so requiredUpdate and requiredApprovals are complete.
            if (reader.Name == MigrationToolConstants.UpdateApprovalStatusNode)
            {
                // An unknown update, or an element with no kept Approval entries, leaves the
                // server as it is here. A NoApprovals element has already cleared approvals in
                // ProcessNode.
                if (requiredUpdate == null || requiredApprovals.Count == 0)
                {
                    return;
                }

                ArrayList destApprovals = new ArrayList();
                ArrayList staleApprovals = new ArrayList();
                ArrayList approvedApprovals = new ArrayList();

                foreach (IUpdateApproval approval in requiredUpdate.GetUpdateApprovals())
                {
                    destApprovals.Add(approval);
                }

                // Approvals left on other revisions of the same update are gathered too. Any of
                // them not listed in the file is deleted with the rest.
                if (requiredUpdate.HasStaleUpdateApprovals)
                {
                    foreach (IUpdate update in requiredUpdate.GetRelatedUpdates(UpdateRelationship.UpdatesWithStaleUpdateApprovals))
                    {
                        if (update.Id.RevisionNumber != requiredUpdate.Id.RevisionNumber)
                        {
                            foreach (IUpdateApproval approval in update.GetUpdateApprovals())
                            {
                                destApprovals.Add(approval);
                            }
                        }
                    }
                }

                // A server approval matches the first entry with the same action, the same group
                // id (a group that can't be found matches nothing) and the same revision.
                foreach (IUpdateApproval srcApproval in destApprovals)
                {
                    bool found = false;
                    foreach (string[] approvalString in requiredApprovals)
                    {
                        UpdateApprovalAction action = (UpdateApprovalAction)Enum.Parse(typeof(UpdateApprovalAction), approvalString[0]);
                        DateTime deadline = DateTime.ParseExact(approvalString[1], "u", null);
                        int revision = Convert.ToInt32(approvalString[2]);
                        string groupName = approvalString[3];
                        if (srcApproval.Action == action &&
                            srcApproval.GetComputerTargetGroup().Id == FindTargetGroupByName(groupName)?.Id &&
                            srcApproval.GetUpdate().Id.RevisionNumber == revision)
                        {
                            // Deadlines are compared as "u" strings, which keeps only whole
                            // seconds. For example, 12:00:00.4Z and 12:00:00Z match.
                            if (srcApproval.Deadline.ToString("u") == deadline.ToString("u"))
                            {
                                found = true;
                                approvedApprovals.Add(approvalString);
                                break;
                            }
                        }
                    }

                    // A server approval that no entry matched is deleted.
                    if(!found)
                    {
                        staleApprovals.Add(srcApproval);
                    }
                }

                foreach (IUpdateApproval approval in staleApprovals)
                {
                    approval.Delete();
                    Console.WriteLine("Removed '{0}' approval on update {1}/{2} for revision '{3}'", 
                        approval.Action,
                        requiredUpdate.Title,
                        requiredUpdate.Id.UpdateId,
                        approval.GetUpdate().Id.RevisionNumber);
                }

                // Reported only for an expired update with at least one entry that did not match
                // an existing approval.
                if (requiredUpdate.PublicationState == PublicationState.Expired && requiredApprovals.Count != approvedApprovals.Count)
                {
                    Console.WriteLine("Update '{0}' ({1}) is in expired state", requiredUpdate.Title, requiredUpdate.Id.UpdateId);
                }

                // now add anyting that is in the xml that should be there
                foreach (string[] approvalString in requiredApprovals)
                {
                    // Contains compares array references. This works because approvedApprovals
                    // holds the same string[] instances taken from requiredApprovals.
                    if (!approvedApprovals.Contains(approvalString))
                    {
                        UpdateApprovalAction action = (UpdateApprovalAction)Enum.Parse(typeof(UpdateApprovalAction), approvalString[0]);
                        DateTime deadline = DateTime.ParseExact(approvalString[1], "u", null);
                        int revision = Convert.ToInt32(approvalString[2]);
                        string groupName = approvalString[3];
                        IUpdate targetUpdate = requiredUpdate;
                        try
                        {
                            // An entry for another revision of the same update is applied to that
                            // revision. If the server lacks it, the entry is skipped with a
                            // message.
                            if (targetUpdate.Id.RevisionNumber != revision)
                            {
                                // is the update available on this server. If not index out of sync
                                UpdateRevisionId UpdateRevisionId = new UpdateRevisionId(requiredUpdate.Id.UpdateId, revision);
                                targetUpdate = updateServer.GetUpdate(UpdateRevisionId);
                            }
                        }
                        catch (WsusObjectNotFoundException)
                        {
                            Console.WriteLine("Update '{0}' ({1}) with revision {2} not found. Server is out of sync with parent.", requiredUpdate.Title, requiredUpdate.Id.UpdateId, revision);
                            continue;
                        }

                        try
                        {
                            IComputerTargetGroup parentGroup = FindTargetGroupByName(groupName);
                            // A group that is neither cached nor on the server skips only this
                            // entry.
                            if (parentGroup == null)
                            {
                                Console.WriteLine("Could not approve update {0}/{1} revision {2} as target group '{3}' was not found.", requiredUpdate.Title, requiredUpdate.Id.UpdateId, revision, groupName);
                                continue;
                            }

                            // check if the license agreement needs to be accepted
                            try
                            {
                                // Install approvals first accept the license agreement.
                                // InvalidOperationException from these calls is swallowed so the
                                // approval is still tried.
                                if (action == UpdateApprovalAction.Install)
                                {
                                    targetUpdate.GetLicenseAgreement();
                                    targetUpdate.AcceptLicenseAgreement();
                                }
                            }
                            catch (InvalidOperationException)
                            { 
                            }

                            // check if the deadline is null
                            if (deadline.ToString("u") == DateTime.MaxValue.ToString("u"))
                            {
                                // Reached when the deadline text equals DateTime.MaxValue in "u"
                                // form. MaxValue prints as 9999-12-31 23:59:59Z, and parsing that
                                // back loses the fraction of a second, so the code compares
                                // strings instead of values. Such entries are approved with no
                                // deadline.
                                targetUpdate.Approve(action, parentGroup);
                                Console.WriteLine("Update '{0}' ({1}) revision '{2}' is approved for targetgroup '{3}' with action '{4}'",
                                    targetUpdate.Title,
                                    targetUpdate.Id.UpdateId,
                                    targetUpdate.Id.RevisionNumber,
                                    parentGroup.Name,
                                    action);
                            }
                            else
                            {
                                targetUpdate.Approve(action, parentGroup, deadline);
                                Console.WriteLine("Update '{0}' ({1}) revision '{2}' is approved for targetgroup '{3}' with action '{4}' with deadline {5}",
                                    targetUpdate.Title,
                                    targetUpdate.Id.UpdateId,
                                    targetUpdate.Id.RevisionNumber,
                                    parentGroup.Name,
                                    action,
                                    deadline.ToLocalTime());
                            }
                        }
                        catch (Exception exception)
                        {
                            // Any failure is printed and the loop goes on to the next entry.
                            Console.WriteLine("=============================================================================");
                            Console.WriteLine("Approval failed for update {0}/{1} revision {2} for action '{3}'",
                                targetUpdate.Title,
                                targetUpdate.Id.UpdateId,
                                targetUpdate.Id.RevisionNumber,
                                action);
                            Console.WriteLine("Due to exception:");
                            Console.WriteLine(exception);
                            Console.WriteLine("=============================================================================");
                        }
                    }
                }

            }
        }

        private void ProcessNode(XmlTextReader reader)
        {
            // Reads the ServerRelease child. This leaves the reader on the element after it, which
            // the following checks can handle in this same call.
            if (reader.Name == MigrationToolConstants.ServerStatusNode)
            {
                reader.Read();
                serverRelease = reader.ReadElementString(MigrationToolConstants.ServerReleaseNode);
            }

            // These checks are separate ifs on the current reader.Name, not else-ifs. An element
            // the reader has just moved onto in an earlier block is handled without returning to
            // ImportData.
            if (reader.Name == MigrationToolConstants.TargetGroupNode)
            {
                string parentName = null;
                IComputerTargetGroup parent = null;

                // The parent is looked up by name, so it must already exist on the server or come
                // from an earlier TargetGroup element. Without the attribute, the group goes under
                // All Computers.
                if (reader.MoveToAttribute(MigrationToolConstants.ParentTargetGroupNameAttribute))
                {
                    parentName = reader.Value;
                    parent = FindTargetGroupByName(parentName);
                }
                else
                {
                    parent = updateServer.GetComputerTargetGroup(ComputerTargetGroupId.AllComputers);
                    parentName = parent.Name;
                }


                string newTargetGroupName = reader.ReadString();

                // A group found here is cached by the lookup, so a kept group is protected from
                // the final unmatched-group deletion.
                IComputerTargetGroup currentTargetGroup = FindTargetGroupByName(newTargetGroupName);
                if (currentTargetGroup != null)
                {
                    // Parents are compared by name. A group under a different parent is deleted
                    // and dropped from the cache, then recreated below under the parent from the
                    // file.
                    if (currentTargetGroup.GetParentTargetGroup().Name != parent.Name)
                    {
                        currentTargetGroup.Delete();
                        targetGroups.Remove(newTargetGroupName);
                        currentTargetGroup = null;
                        Console.WriteLine("Deleted targetgroup '{0}' due to nesting mismatch", newTargetGroupName);
                    }

                }

                if (currentTargetGroup == null)
                {
                    currentTargetGroup = updateServer.CreateComputerTargetGroup(newTargetGroupName, parent);
                    Console.WriteLine("Created targetgroup '{0}' with parent '{1}'", newTargetGroupName, parentName);
                    targetGroups.Add(newTargetGroupName, currentTargetGroup);
                }
                else
                {
                    Console.WriteLine("Targetgroup '{0}' with parent {1} already exists.", newTargetGroupName, parentName);
                }
            }

            // Starts a new update: clears the previous update's state, then reads UpdateId and
            // RevisionNumber, which must be the first two children in that order.
            if (reader.Name == MigrationToolConstants.UpdateApprovalStatusNode)
            {
                string updateId = null;
                string revisionNumber = null;

                // update info
                requiredUpdate = null;
                requiredApprovals.Clear();

                reader.Read();

                updateId = reader.ReadElementString(MigrationToolConstants.UpdateIdNode);
                revisionNumber = reader.ReadElementString(MigrationToolConstants.RevisionNumberNode);
                try
                {
                    UpdateRevisionId revId = new UpdateRevisionId(new Guid(updateId), Convert.ToInt32(revisionNumber));
                    requiredUpdate = updateServer.GetUpdate(revId);
                }
                catch (WsusObjectNotFoundException)
                {
                    // requiredUpdate stays null, so the rest of this element's handlers do
                    // nothing.
                    Console.WriteLine("Update '{0}' with revision {1} does not exist. Server is out-of-sync with the parent.", updateId, revisionNumber);
                    requiredUpdate = null;
                }
            }

            if (reader.Name == MigrationToolConstants.DeclinedNode)
            {
                if (requiredUpdate == null)
                {
                    return;
                }

                // Declining is done only when the update is not already declined, so importing the
                // same file twice prints nothing the second time.
                if (!requiredUpdate.IsDeclined)
                {
                    requiredUpdate.Decline();
                    Console.WriteLine("Update '{0}' is declined", requiredUpdate.Title);
                }
            }

            if (reader.Name == MigrationToolConstants.NotApprovedNode || reader.Name == MigrationToolConstants.NoApprovalsNode)
            {
                if (requiredUpdate == null)
                {
                    return;
                }

                // Creates a NotApproved approval on Unassigned Computers and deletes it at once.
                // The log line reports this as turning the declined update visible again.
                if (requiredUpdate.IsDeclined)
                {
                    IUpdateApproval action = requiredUpdate.Approve(UpdateApprovalAction.NotApproved, updateServer.GetComputerTargetGroup(ComputerTargetGroupId.UnassignedComputers));
                    action.Delete();
                    Console.WriteLine("Changed update {0}/{1} revision {2} to visible from declined.", requiredUpdate.Title, requiredUpdate.Id.UpdateId, requiredUpdate.Id.RevisionNumber);
                }
                else if (requiredUpdate.IsApproved)
                {
                    // For an approved update, every approval is removed, including those on every
                    // revision with stale approvals. Unlike the closing-tag handler, this does not
                    // filter by revision number.
                    ArrayList destApprovals = new ArrayList();

                    // remove all approvals
                    foreach (IUpdateApproval approval in requiredUpdate.GetUpdateApprovals())
                    {
                        destApprovals.Add(approval);
                    }

                    if (requiredUpdate.HasStaleUpdateApprovals)
                    {
                        foreach (IUpdate update in requiredUpdate.GetRelatedUpdates(UpdateRelationship.UpdatesWithStaleUpdateApprovals))
                        {
                            foreach (IUpdateApproval approval in update.GetUpdateApprovals())
                            {
                                destApprovals.Add(approval);
                            }
                        }
                    }

                    foreach (IUpdateApproval approval in destApprovals)
                    {
                        // The update is fetched before Delete so the log line can still report it.
                        IUpdate approvalUpdate = approval.GetUpdate();
                        approval.Delete();
                        Console.WriteLine("Removed '{0}' approval on update {1}/{2} for revision '{3}'", 
                                    approval.Action,
                                    approvalUpdate.Title,
                                    approvalUpdate.Id.UpdateId,
                                    approvalUpdate.Id.RevisionNumber);
                    }
                }
            }

            // ReadElementString with a name requires the children in the order ApprovalStatus,
            // Deadline, RevisionNumber, ApprovalGroup. A different order throws.
            if (reader.Name == MigrationToolConstants.ApprovalNode)
            {
                if (requiredUpdate == null)
                {
                    return;
                }
                reader.Read();
                string[] approvalString = new string[4]; // approvalEntry, deadlineEntry, revisionEntry, groupName
                string actionString = reader.ReadElementString(MigrationToolConstants.ApprovalActionNode);
                // Any action containing block, in any case, is stored as NotApproved, which is
                // then parsed as an UpdateApprovalAction name.
                if (actionString.ToLower().Contains("block")) actionString = MigrationToolConstants.NotApprovedNode;
                // Actions containing scan or bundle are not recorded, but their three remaining
                // children are still read so the reader ends in the same place.
                if (!(actionString.ToLower().Contains("scan") || actionString.ToLower().Contains("bundle")))
                {
                    approvalString[0] = actionString;
                    approvalString[1] = reader.ReadElementString(MigrationToolConstants.DeadlineNode);
                    approvalString[2] = reader.ReadElementString(MigrationToolConstants.RevisionNumberNode);
                    approvalString[3] = reader.ReadElementString(MigrationToolConstants.ApprovalGroupNode);
                    requiredApprovals.Add(approvalString);
                }
                else
                {
                    reader.ReadElementString(MigrationToolConstants.DeadlineNode);
                    reader.ReadElementString(MigrationToolConstants.RevisionNumberNode);
                    reader.ReadElementString(MigrationToolConstants.ApprovalGroupNode);
                }
            }
        }

        /// <summary>
        /// Checks the cache first, then scans every server group comparing names with
        /// case-sensitive equality. A hit is cached. Null means no group has that name.
        /// </summary>
        private IComputerTargetGroup FindTargetGroupByName(string targetGroupName)
        {
            if (targetGroups.Contains(targetGroupName))
            {
                return (IComputerTargetGroup)targetGroups[targetGroupName];
            }

            ComputerTargetGroupCollection groups = updateServer.GetComputerTargetGroups();
            foreach (IComputerTargetGroup candidate in groups)
            {
                if (candidate.Name == targetGroupName)
                {
                    targetGroups.Add(targetGroupName, candidate);
                    return candidate;
                }
            }

            return null;
        }
    }
}
