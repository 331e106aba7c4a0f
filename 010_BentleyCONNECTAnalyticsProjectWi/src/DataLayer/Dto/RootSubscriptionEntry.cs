/*
 * Carries one root subscription row as immutable data: the constructor sets every property, and
 * all setters are private.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto
{

  using Bentley.CONNECT;
  using Bentley.CONNECT.Analytics.UploadClient;
  using System;

  public class RootSubscriptionEntry
  {
    /// <summary>
    /// The modRevision argument is stored as UpdateRevision and subsribtionId as SubscriptionId.
    /// startTime is nullable, unlike updateTime.
    /// </summary>
    public RootSubscriptionEntry(
      ulong rowId,
      Guid subsribtionId,
      string name,
      Guid rootObjectGuid,
      bool isEnabled,
      bool isReady,
      bool isActive,
      bool isPublished,
      ulong modRevision,
      UtcDateTime updateTime,
      UtcDateTime? startTime
    )
    {
      IsPublished = isPublished;
      StartTime = startTime;
      UpdateRevision = modRevision;
      RootObjectGuid = rootObjectGuid;
      Name = name;
      IsEnabled = isEnabled;
      IsReady = isReady;
      IsActive = isActive;
      SubscriptionId = subsribtionId;
      RowId = rowId;
      UpdateTime = updateTime;
    }

    public ulong RowId { get; private set; }
    public Guid RootObjectGuid { get; private set; }
    public Guid SubscriptionId { get; private set; }
    public string Name { get; private set; }
    /// <summary>
    /// IsEnabled, IsReady, IsActive and IsPublished are independent flags; nothing here links them
    /// or checks their combinations.
    /// </summary>
    public bool IsEnabled { get; private set; }
    public bool IsReady { get; private set; }
    public bool IsActive { get; private set; }
    public bool IsPublished { get; private set; }
    public ulong UpdateRevision { get; private set; }
    public UtcDateTime UpdateTime { get; private set; }
    public UtcDateTime? StartTime { get; private set; }
  }

}
