/*
 * Command-line entry point. It takes three positional arguments: the XML file, a SettingsToImport
 * name and an ImportOptions name. It parses them case-insensitively and runs one
 * ImportServerStatus over the file. Any exception from parsing or import is printed rather than
 * rethrown, and the reader is closed in finally. The two flag enums and the XML element and
 * attribute names used by the import are declared here too.
 */
using System;
using System.Data.SqlClient;
using System.Xml;
using System.IO;
using System.Xml.XPath;
using System.Reflection;
using Microsoft.UpdateServices.Administration;


namespace Microsoft.WsusMigrationTools
{
  /// <summary>
  /// All is 0x1F, which contains bits 4 and 8, so the constructor's bit test treats All as
  /// including both other values.
  /// </summary>
  public enum SettingsToImport { TargetGroups = 0x0004,
                          Approvals =   0x0008,
                          All =         0x001F };

  /// <summary>
  /// None is 1, not zero. Only bit 2 is tested by the import, so None,DeleteUnmatchedTargetGroups
  /// (3) still deletes.
  /// </summary>
  public enum ImportOptions { None = 0x0001,
                          DeleteUnmatchedTargetGroups = 0x0002 };



  public class WsusMigrationTool
  {
    public static void Usage()
    { 
      // The program name shown is the file name of the executing assembly's first module.
      string assemblyName = Path.GetFileName(Assembly.GetExecutingAssembly().GetModules()[0].FullyQualifiedName);

      string usage = "Usage: {0} <input-settings-xml-file> <{1}> <{2}>";
      string[] names;

      names = Enum.GetNames(typeof(SettingsToImport));
      string targetStatistics = null;

      // Joins the enum names with commas and breaks before a trailing one, for example
      // TargetGroups,Approvals,All.
      for (int i = 0; i < names.Length; ++i)
      {
        targetStatistics += names[i];
        if (i + 1 == names.Length) break;
        targetStatistics += ",";
      }

      names = Enum.GetNames(typeof(ImportOptions));
      string importOptions = null;

      for (int i = 0; i < names.Length; ++i)
      {
        importOptions += names[i];
        if (i + 1 == names.Length) break;
        importOptions += ",";
      }

      Console.WriteLine(usage, assemblyName, targetStatistics, importOptions);
    }

    public static void Main(string[] args)
    {
      string srcFile = null;
      string importSettings = null;
      string importOptions = null;

      SettingsToImport settingsToImport = SettingsToImport.All;
      ImportOptions optionsToUse = ImportOptions.None;

      XmlTextReader srcXml = null;

      try
      {
        // Fewer than three arguments prints usage and exits with code 0.
        if (args.Length < 3)
        {
          Usage();
          Environment.Exit(0);
        }

        foreach(string arg in args)
        {
          // Any argument that contains /? anywhere prints usage and exits, even when three
          // arguments are given.
          if (arg.IndexOf("/?") != -1)
          {
            Usage();
            Environment.Exit(0);
          }
        }


        srcFile = args[0];
        importSettings = args[1];
        // Enum.Parse also accepts comma-separated names or numbers. For example,
        // targetgroups,approvals gives 12. An unknown name throws and is reported by the catch
        // below.
        settingsToImport = (SettingsToImport)Enum.Parse(typeof(SettingsToImport), importSettings, true);
        importOptions = args[2];
        optionsToUse = (ImportOptions)Enum.Parse(typeof(ImportOptions), importOptions, true);
        srcXml = new XmlTextReader(srcFile);

        ImportServerStatus import = new ImportServerStatus(settingsToImport, optionsToUse);
        import.ImportData(srcXml);
      }
      catch (Exception ex)
      {
        Console.WriteLine("WsusMigration failed with the below exception!");
        Console.WriteLine(ex.ToString());
      }
      finally
      {
        // The reader is null when argument parsing failed before it was created.
        if (srcXml != null)
        {
          srcXml.Close();
        }
      }
    }
  }

  /// <summary>
  /// Names are matched exactly against reader.Name, so they are case-sensitive in the input file.
  /// </summary>
  public class MigrationToolConstants
  {
    public const string ServerReleaseValue = "3.0";
    public const string MigrationInfoNode = "MigrationInfo";
    public const string ServerStatusNode = "ServerStatus";
    public const string ServerReleaseNode = "ServerRelease";
    public const string TargetNode = "Target";

    public const string TargetGroupNode = "TargetGroup";
    public const string ParentTargetGroupNameAttribute = "ParentName";

    public const string UpdateApprovalStatusNode = "UpdateApprovalStatus";
    public const string ApprovalNode = "Approval";
    public const string ApprovalActionNode = "ApprovalStatus";
    public const string ApprovalGroupNode = "ApprovalGroup";
    public const string DeadlineNode = "Deadline";
    public const string RevisionNumberNode = "RevisionNumber";
    public const string UpdateIdNode = "UpdateId";
    public const string DeclinedNode = "Declined";
    /// <summary>
    /// Also used as the action name for Block entries, so it must stay a valid UpdateApprovalAction
    /// name.
    /// </summary>
    public const string NotApprovedNode = "NotApproved";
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
