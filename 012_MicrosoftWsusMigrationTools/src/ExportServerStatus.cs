/*===================================================================================*\
* 
* File:          ExportServerStatus.cs
* Description:   Code for Exporting Approval and Target Group data
\*===================================================================================*/

using System;
using System.Xml;
using System.IO;
using System.Collections;
using Microsoft.UpdateServices.Administration;

namespace Microsoft.WsusMigrationTools
{
    /// <summary>
    /// Summary description for ExportServerStatus
    /// </summary>
    public class ExportServerStatus
    {
        public ExportServerStatus()
        {
        }

        /// <summary>
        /// Writes the Approval and Target Group data into an xml file
        /// </summary>
        public void DumpData( XmlTextWriter dataWriter )
        {              
            // The server connection serves both passes: the target group tree is read first, then
            // the update list.
            IUpdateServer updateServer = AdminProxy.GetUpdateServer();

            // Writes the XML declaration, which has to come before any element; it is paired with
            // WriteEndDocument at the end of this method.
            dataWriter.WriteStartDocument();

            // The MigrationInfo root stays open until the end of the method, so the ServerStatus,
            // TargetGroup and UpdateApprovalStatus elements all become its children, in that
            // order.
            dataWriter.WriteStartElement( MigrationToolConstants.MigrationInfoNode );           
            // ServerStatus holds only the fixed ServerRelease value and is closed right away, so
            // the elements after it are its siblings.
            dataWriter.WriteStartElement( MigrationToolConstants.ServerStatusNode );        
            dataWriter.WriteElementString( MigrationToolConstants.ServerReleaseNode, MigrationToolConstants.ServerReleaseValue );
            dataWriter.WriteEndElement();

            // The walk starts at All Computers, passed as both parent and current group. That
            // group is not written itself, so its children come out first, without a ParentName
            // attribute.
            IComputerTargetGroup rootGroup = updateServer.GetComputerTargetGroup( ComputerTargetGroupId.AllComputers );            
            ExportTargetGroupTree( dataWriter, rootGroup, rootGroup );         
                       
            // Copy Approvals            
            foreach( IUpdate update in updateServer.GetUpdates() )
            {
                // Opened before the try so the finally always closes it. This holds on both
                // continue paths and if an exception is thrown, which keeps each update's element
                // balanced.
                dataWriter.WriteStartElement( MigrationToolConstants.UpdateApprovalStatusNode );

                try
                {                                                                        
                    // UpdateId plus RevisionNumber identify the exact revision that this element
                    // describes.
                    dataWriter.WriteElementString( MigrationToolConstants.UpdateIdNode, update.Id.UpdateId.ToString() );
                    dataWriter.WriteElementString( MigrationToolConstants.RevisionNumberNode, update.Id.RevisionNumber.ToString() );
                    if( update.IsDeclined )
                    {
                        // The text of Declined is the revision number, not a flag. The continue
                        // still runs the finally, which closes the element.
                        dataWriter.WriteElementString( MigrationToolConstants.DeclinedNode, update.Id.RevisionNumber.ToString() );
                        // we don't deal with declined updates
                        // so we skip the rest
                        continue;
                    }
                    // An update that is unapproved but has stale approvals falls through, so the
                    // approvals of its other revisions can still be exported under it.
                    if( !update.IsApproved && update.HasStaleUpdateApprovals == false )
                    {
                        // An empty NoApprovals element marks an update with neither current nor
                        // stale approvals.
                        dataWriter.WriteStartElement( MigrationToolConstants.NoApprovalsNode );
                        dataWriter.WriteEndElement();
                        continue;
                    }
                    // The approvals are collected into one list first, so that current and stale
                    // approvals are written by the same loop below.
                    ArrayList approvals = new ArrayList();
                    foreach( IUpdateApproval approval in update.GetUpdateApprovals() )
                    {
                        approvals.Add( approval );
                    }
                    // Approvals of the update's other revisions are appended after its own, so the
                    // list can mix revisions; each Approval element records its own revision for
                    // that reason.
                    if( update.HasStaleUpdateApprovals )
                    {                               
                        foreach( IUpdate relatedUpdate in update.GetRelatedUpdates( UpdateRelationship.UpdatesWithStaleUpdateApprovals ) )
                        { 
                            // A related update with the same revision number is skipped, so that
                            // revision does not add its approvals a second time.
                            if( relatedUpdate.Id.RevisionNumber != update.Id.RevisionNumber )
                            {
                                foreach( IUpdateApproval approval in relatedUpdate.GetUpdateApprovals() )
                                {
                                    approvals.Add( approval );
                                }
                            }                                               
                        }
                    }
                    foreach( IUpdateApproval updateApproval in approvals )                                            
                    {
                        dataWriter.WriteStartElement( MigrationToolConstants.ApprovalNode );
                                                    
                        dataWriter.WriteElementString( MigrationToolConstants.ApprovalActionNode, updateApproval.Action.ToString() );
                        // The "u" pattern gives a sortable date and time ending in Z. It formats
                        // the value as it is and does not convert it to UTC.
                        dataWriter.WriteElementString( MigrationToolConstants.DeadlineNode, updateApproval.Deadline.ToString( "u" ) );
                        // The revision is read from the approval's own update rather than from the
                        // outer update, because stale approvals come from other revisions.
                        dataWriter.WriteElementString( MigrationToolConstants.RevisionNumberNode, updateApproval.GetUpdate().Id.RevisionNumber.ToString() );

                        // The built-in All Computers and Unassigned Computers groups are written
                        // by their Id GUID. Other groups are written by name, which matches the
                        // text of the TargetGroup elements exported earlier.
                        if (updateApproval.GetComputerTargetGroup().Id == ComputerTargetGroupId.AllComputers ||
                            updateApproval.GetComputerTargetGroup().Id == ComputerTargetGroupId.UnassignedComputers)
                        {
                            dataWriter.WriteElementString(MigrationToolConstants.ApprovalGroupNode, updateApproval.GetComputerTargetGroup().Id.ToString());
                        }
                        else
                        {
                            dataWriter.WriteElementString(MigrationToolConstants.ApprovalGroupNode, updateApproval.GetComputerTargetGroup().Name);
                        }
                                                                                                                 
                        dataWriter.WriteEndElement();
                    }
                }
                finally
                {
                    // Closes UpdateApprovalStatus on every path, including the continue branches
                    // above.
                    dataWriter.WriteEndElement();
                }
            }             
            // Closes the MigrationInfo root opened at the start.
            dataWriter.WriteEndElement();                        
            dataWriter.WriteEndDocument();
        }
        /// <summary>
        /// Traverses the target group tree and writes the values into the xml file
        /// </summary>

        private void ExportTargetGroupTree( XmlTextWriter dataWriter, IComputerTargetGroup parentGroup, IComputerTargetGroup rootGroup )
        {
            // only export non-default target groups
            if( rootGroup.Id != ComputerTargetGroupId.AllComputers &&
                rootGroup.Id != ComputerTargetGroupId.UnassignedComputers )
            {
                // A group whose parent is a custom group records that parent's name. For example,
                // group Servers under custom group Prod is written as <TargetGroup
                // ParentName="Prod">Servers</TargetGroup>.
                if( parentGroup.Id != ComputerTargetGroupId.AllComputers &&
                    parentGroup.Id != ComputerTargetGroupId.UnassignedComputers )
                {
                    dataWriter.WriteStartElement( MigrationToolConstants.TargetGroupNode );         
                    dataWriter.WriteAttributeString( MigrationToolConstants.ParentTargetGroupNameAttribute, parentGroup.Name );
                    dataWriter.WriteValue( rootGroup.Name );
                    dataWriter.WriteEndElement();
                }
                else
                {
                    // The direct children of a built-in group are written as plain elements with
                    // no ParentName.
                    dataWriter.WriteElementString( MigrationToolConstants.TargetGroupNode, rootGroup.Name );
                }
            }

            // The walk is depth-first and pre-order: each group is written before its children, so
            // a parent's element always comes before its child's in the file. The built-in groups
            // are skipped for writing, but their children are still visited.
            foreach( IComputerTargetGroup subGroup in rootGroup.GetChildTargetGroups() )
            {
                // The group being visited becomes the parent argument, and each child becomes the
                // group visited next.
                ExportTargetGroupTree( dataWriter, rootGroup, subGroup );
            }                        
        }
    }
}
