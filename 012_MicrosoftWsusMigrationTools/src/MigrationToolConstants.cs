/*===================================================================================*\
* 
* File:          MigrationToolConstants.cs
* Description:   Constants used for migration
\*===================================================================================*/


namespace Microsoft.WsusMigrationTools
{
    /// <summary>
    /// Summary description for MigrationToolConstants
    /// </summary>
    public class MigrationToolConstants
    {
        /// <summary>
        /// Written verbatim as the text of ServerRelease inside ServerStatus.
        /// </summary>
        public const string ServerReleaseValue = "3.0";

        // KEY elements used in exporting and importing a migration file
        public const string MigrationInfoNode = "MigrationInfo";
        /// <summary>
        /// In the export, ServerStatus wraps only the ServerRelease element.
        /// </summary>
        public const string ServerStatusNode = "ServerStatus";
        public const string ServerReleaseNode = "ServerRelease";
        public const string TargetNode = "Target";
        /// <summary>
        /// The text of a TargetGroup element is the group's name, one element per custom group in
        /// tree order.
        /// </summary>
        public const string TargetGroupNode = "TargetGroup";
        /// <summary>
        /// This attribute is present only when the group's parent is itself a custom group.
        /// Children of built-in groups carry no attribute.
        /// </summary>
        public const string ParentTargetGroupNameAttribute = "ParentName";
        /// <summary>
        /// One UpdateApprovalStatus element is written per update. It holds UpdateId,
        /// RevisionNumber, and then either Declined, NoApprovals, or zero or more Approval
        /// elements.
        /// </summary>
        public const string UpdateApprovalStatusNode = "UpdateApprovalStatus";
        /// <summary>
        /// Each Approval element holds ApprovalStatus, Deadline, RevisionNumber and ApprovalGroup,
        /// in that order.
        /// </summary>
        public const string ApprovalNode = "Approval";
        /// <summary>
        /// Despite the constant's name, the element written is ApprovalStatus, and it carries the
        /// approval action's enum name as text.
        /// </summary>
        public const string ApprovalActionNode = "ApprovalStatus";
        /// <summary>
        /// Holds a group Id GUID for All Computers or Unassigned Computers, and the group name for
        /// any other group.
        /// </summary>
        public const string ApprovalGroupNode = "ApprovalGroup";
        /// <summary>
        /// Its text uses the sortable "u" date pattern, ending in Z.
        /// </summary>
        public const string DeadlineNode = "Deadline";
        /// <summary>
        /// RevisionNumber appears at two levels: directly under UpdateApprovalStatus for the update
        /// itself, and inside each Approval for the approval's own revision.
        /// </summary>
        public const string RevisionNumberNode = "RevisionNumber";
        public const string UpdateIdNode = "UpdateId";
        /// <summary>
        /// The text of Declined is the revision number rather than a true or false value.
        /// </summary>
        public const string DeclinedNode = "Declined";
        public const string NotApprovedNode = "NotApproved";
        /// <summary>
        /// Written as an empty element for updates with no current or stale approvals.
        /// </summary>
        public const string NoApprovalsNode = "NoApprovals";
        public const string ServerConfigurationNode = "ServerConfiguration";
        public const string ClientEventExpirationTimeNode = "ClientEventExpirationTime";
        public const string ServerEventExpirationTimeNode = "ServerEventExpirationTime";
        public const string ExpiredEventDetectionPeriodNode = "ExpiredEventDetectionPeriod";
        public const string TargetingModeNode = "TargetingMode";
        public const string SyncFromMicrosoftUpdateNode = "SyncFromMicrosoftUpdate";
        public const string HostBinariesOnMicrosoftUpdateNode = "HostBinariesOnMicrosoftUpdate";
        public const string UpstreamServerNameNode = "UpstreamServerName";
        public const string UpstreamServerPortNumberNode = "UpstreamServerPortNumber";
        public const string UpstreamServerUseSslNode = "UpstreamServerUseSsl";
        public const string UseProxyNode = "UseProxy";
        public const string ProxyNameNode = "ProxyName";
        public const string ProxyServerPortNode = "ProxyServerPort";
        public const string AnonymousProxyAccessNode = "AnonymousProxyAccess";
        public const string ProxyUserNameNode = "ProxyUserName";
        public const string ProxyUserDomainNode = "ProxyUserDomain";
        public const string AllowProxyCredentialsOverNonSslNode = "AllowProxyCredentialsOverNonSsl";
        public const string AllUpdateLanguagesEnabledNode = "AllUpdateLanguagesEnabled";
        public const string AutoRefreshUpdateApprovalsNode = "AutoRefreshUpdateApprovals";
        public const string AutoApproveInfrastructureUpdatesNode = "AutoApproveInfrastructureUpdates";
        public const string DownloadUpdateBinariesAsNeededNode = "DownloadUpdateBinariesAsNeeded";
        public const string DownloadExpressPackagesNode = "DownloadExpressPackages";
        public const string SupportedLanguagesNode = "SupportedLanguages";
        public const string SupportedLanguageNode = "SupportedLanguage";
        public const string ServerSubscriptionNode = "ServerSubscription";
        public const string SynchronizeAutomaticallyNode = "SynchronizeAutomatically";
        public const string SynchronizeAutomaticallyTimeOfDayNode = "SynchronizeAutomaticallyTimeOfDay";
        public const string UpdateCategoriesNode = "UpdateCategories";
        public const string UpdateCategoryNode = "UpdateCategory";
        public const string UpdateClassificationsNode = "UpdateClassifications";
        public const string UpdateClassificationNode = "UpdateClassification";
        public const string TitleNode = "Title";
        public const string AutomaticApprovalRuleForScanNode = "AutomaticApprovalRuleForScan";
        public const string AutomaticApprovalRuleForInstallNode = "AutomaticApprovalRuleForInstall";
        public const string TargetGroupsNode = "TargetGroups";
        public const string TargetGroupNameNode = "TargetGroupName";
        public const string TargetGroupIdNode = "TargetGroupId";
    }
}
