/*
 * Base class for transmittal phase-two event processors that adds the subscription hierarchy and
 * helpers for building identity Guids of related objects. Most helpers read a row id from a named
 * column of a distribution record's data. They then combine it with the context Guid and the
 * object type of a hooked table looked up in HookedTableCollection.Tms by name, through
 * UniqueIdentifier.FromNamespaceAndIds. The project URI helpers instead parse the id out of a URI
 * string, and the ProjectAd and ProjectOwner helpers key on a ProjectWise project Guid instead of
 * an integer row id. Malformed input surfaces as exceptions from parsing, conversion or regex
 * matching rather than as fallback values.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using System;
using System.Linq;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using System.Text.RegularExpressions;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals.Phase2
{
   internal abstract class TrPhaseTwoEventProcessorAbc : PhaseTwoEventProcessorAbc
   {
      /// <summary>
      /// Set once by the constructor and read-only to other code.
      /// </summary>
      public HierarchyType SubscriptionHierarchy { get; private set; }


      protected TrPhaseTwoEventProcessorAbc(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer, HierarchyType subscriptionHierarchy)
         : base(tableEntry, privateDataLayer)
      {
         SubscriptionHierarchy = subscriptionHierarchy;
      }

      /// <summary>
      /// Each access builds a new Guid with the same fixed value.
      /// </summary>
      public static Guid UnclaimedProjects { get { return new Guid("281fc0f1-e3db-4070-a28a-c528eee208df");  } }
      /// <summary>
      /// Convert.ToInt32 accepts numeric values or numeric strings, so a column holding "42" gives
      /// row id 42; a null value gives 0, and a non-numeric string throws.
      /// </summary>
      protected Guid GetProjectGuid(DistributionRecordEntry revRecord, Guid uniqueContext, string columnName)
      {
         var projectRowId = Convert.ToInt32(revRecord.Record.Content.Data[columnName]);
         var projectObjectType = HookedTableCollection.Tms["drs_projects"].ObjectType;
         return UniqueIdentifier.FromNamespaceAndIds(uniqueContext, projectObjectType, projectRowId);
      }

      /// <summary>
      /// The row id is read the same way as in GetProjectGuid, but it is paired with the "projects"
      /// object type rather than "drs_projects".
      /// </summary>
      protected Guid GetEbProjectGuid(DistributionRecordEntry revRecord, Guid uniqueContext, string columnName)
      {
         var projectRowId = Convert.ToInt32(revRecord.Record.Content.Data[columnName]);
         return UniqueIdentifier.FromNamespaceAndIds(uniqueContext, HookedTableCollection.Tms["projects"].ObjectType, projectRowId);
      }

      protected Guid GetEbProjectGuidFromUri(DistributionRecordEntry revRecord, Guid uniqueContext)
      {
         // The cast throws if project_uri holds a non-string value, and Regex.Match throws if it
         // is null.
         var ebProjectGuidStr = (string)revRecord.Record.Content.Data["project_uri"];
         var ebProjectGuidRegex = new Regex(@"(?:^eb://0+/9/)(.*)(?:$)");
         Match ebProjectGuidGroups = ebProjectGuidRegex.Match(ebProjectGuidStr);
         if (!ebProjectGuidGroups.Success)
            throw new Exception("Wrong eb project uri");

         // int.Parse throws if the captured tail is empty or not an integer, such as "12a".
         var projectRowId = int.Parse(ebProjectGuidGroups.Groups[1].Value);
         return UniqueIdentifier.FromNamespaceAndIds(uniqueContext, HookedTableCollection.Tms["projects"].ObjectType, projectRowId);
      }

      protected Guid GetPwProjectGuid(DistributionRecordEntry revRecord, Guid uniqueContext)
      {
         var pwProjectGuidStr = (string)revRecord.Record.Content.Data["pw_project_uri"];

         var pwProjectGuidRegex = new Regex(@"(?:^pw://[^:/\\]+:[^/\\]+/Documents/P{)(.*)(?:}/$)");
         Match pwProjectGuidGroups = pwProjectGuidRegex.Match(pwProjectGuidStr);
         if (!pwProjectGuidGroups.Success)
            throw new Exception("Invalid project guid identifier");

         // Groups includes the whole match at index 0; dropping it leaves only the captured text,
         // which new Guid parses and which throws FormatException if it is not Guid-shaped.
         return new Guid(string.Join("", pwProjectGuidGroups.Groups.Cast<Group>().Where((g, i2) => i2 != 0).Select(g => g.ToString())));
      }

      /// <summary>
      /// These two helpers are static and key on the ProjectWise project Guid rather than a row id.
      /// </summary>
      protected internal static Guid GetProjectAdGuid(Guid pwProjGuid, Guid uniqueContext)
      {
         return UniqueIdentifier.FromNamespaceAndIds(uniqueContext, HookedTableCollection.Tms["%BentleyTransmittals.ProjectAd%"].ObjectType, pwProjGuid);
      }
      
      protected internal static Guid GetProjectOwnerGuid(Guid pwProjGuid, Guid uniqueContext)
      {
         return UniqueIdentifier.FromNamespaceAndIds(uniqueContext, HookedTableCollection.Tms["%BentleyTransmittals.ProjectOwner%"].ObjectType, pwProjGuid);
      }

      /// <summary>
      /// Same column-to-row-id pattern as GetProjectGuid, using the "drs_packages" object type.
      /// </summary>
      protected Guid GetPackageGuid(DistributionRecordEntry revRecord, Guid uniqueContext, string columnName)
      {
         var packageRowId = Convert.ToInt32(revRecord.Record.Content.Data[columnName]);
         var packageObjectType = HookedTableCollection.Tms["drs_packages"].ObjectType;
         return UniqueIdentifier.FromNamespaceAndIds(uniqueContext, packageObjectType, packageRowId);
      }

      /// <summary>
      /// Same pattern as GetProjectGuid, using the "drs_response_types" object type.
      /// </summary>
      protected Guid GetResponseTypeGuid(DistributionRecordEntry revRecord, Guid uniqueContext, string columnName)
      {
         var responseTypeRowId = Convert.ToInt32(revRecord.Record.Content.Data[columnName]);
         var responseTypeObjectType = HookedTableCollection.Tms["drs_response_types"].ObjectType;
         return UniqueIdentifier.FromNamespaceAndIds(uniqueContext, responseTypeObjectType, responseTypeRowId);
      }

      /// <summary>
      /// Same pattern as GetProjectGuid, using the "drs_responses" object type.
      /// </summary>
      protected Guid GetResponseGuid(DistributionRecordEntry revRecord, Guid uniqueContext, string columnName)
      {
         var responseRowId = Convert.ToInt32(revRecord.Record.Content.Data[columnName]);
         var responseObjectType = HookedTableCollection.Tms["drs_responses"].ObjectType;
         return UniqueIdentifier.FromNamespaceAndIds(uniqueContext, responseObjectType, responseRowId);
      }

      /// <summary>
      /// Same pattern as GetProjectGuid, using the "drs_accounts" object type.
      /// </summary>
      protected Guid GetAccountGuid(DistributionRecordEntry revRecord, Guid uniqueContext, string columnName)
      {
         var accountRowId = Convert.ToInt32(revRecord.Record.Content.Data[columnName]);
         var accountObjectType = HookedTableCollection.Tms["drs_accounts"].ObjectType;
         return UniqueIdentifier.FromNamespaceAndIds(uniqueContext, accountObjectType, accountRowId);
      }
   }
}
