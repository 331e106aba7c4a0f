using BRIRIBEX.Audit;
using BRIRIBEX.Model.Enum;
using BTSTypes;
using System;
using System.Collections.Generic;

namespace TransmittalLib.Helpers
{
  /// <summary>
  /// Contains some helpful data and maps for converting log entries into human readable description.
  /// This data is retrieved and cached when needed for faster resolving during record -> details translation. 
  /// </summary>
  public class AuditTrailDetailsContext
  {
    internal SaveDraft LastSavedState { get; set; }
    internal SaveRFIDraft LastSavedRFIState { get; set; }
    internal SaveRFIDraft.Question LastSavedRFIQuestion { get; set; }
    internal AuditTrailRecord CurrentIssueOperation { get; set; }
   
    public bool IsExporting { get; set; }

    internal Dictionary<Guid, string> RecipientNames = new Dictionary<Guid, string>();
    internal Dictionary<Guid, string> FileNames = new Dictionary<Guid, string>();
    internal Dictionary<Guid, string> ItemNames = new Dictionary<Guid, string>();
    internal Dictionary<Guid, Dictionary<Guid, string>> ItemAttributes = new Dictionary<Guid, Dictionary<Guid, string>>();
    internal Dictionary<Guid, Guid> ItemIdByAttributeId = new Dictionary<Guid, Guid>();
    internal Dictionary<Guid, string> FolderNames = new Dictionary<Guid, string>();
    internal Dictionary<Guid, Guid> FolderParents = new Dictionary<Guid, Guid>();
  }

  /// <summary>
  /// Represents one entry in Audit Trail.
  /// </summary>
  public class AuditTrailRecord
  {
    /// <summary>
    /// Create audit trail record based on log entry.
    /// </summary>
    public AuditTrailRecord(string name, DateTime time, AuditOperationType operation, string details)
    {
      UserName = name;
      TimeStamp = DateTime.SpecifyKind(time, DateTimeKind.Utc);
      TimeSortKey = time.Ticks.ToString("D20"); // adding prefix "0" to ensure string comparison works properly on UI 
      Action = AuditTrailCollector.GetOperationName(operation);
      Details = details;
    }

    public string UserName { get; set; }
    public string Action { get; set; }
    public DateTime TimeStamp { get; set; }
    public string Details { get; set; }
    public string TimeSortKey { get; set; }
  }
}
