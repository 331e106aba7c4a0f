/*
 * Reads and writes the project-level settings that tie a local PW project to its service-side
 * project through m_wsgClient. CheckTransmittalProject turns a local integer id into a persistent
 * GUID and repository key, then asks the service for the project status. It narrows IsEnabled by
 * comparing the stored PWProjectId attribute with the local GUID, and attaches announcement
 * settings, which are cached per key in m_cachedProjectAnnouncements.
 * SetProjectSettingsInformation loads the project with its attributes and template sets and hands
 * the old and new info to ProjectInfoTranslator. SyncPWAttributes and UpdatePWAttributes write
 * back the path, name and URI attributes, but only when a value changed and the stored project id
 * is absent or matches.
 */
namespace Bentley.Deliverables.Gateway
{
  using System;
  using System.Collections.Generic;
  using System.Linq;

  using Bentley.Bts.Utilities;
  using Bentley.ConnectCoreLibs.Providers.Abstractions;
  using Bentley.Deliverables.Common.Helpers;
  using Bentley.Deliverables.Gateway;
  using Bentley.Deliverables.Gateway.Helpers;
  using Bentley.Deliverables.Gateway.Properties;
  using Bentley.Deliverables.Login;

  using BTSTypes;
  using static BTSTypes.Operations;
  using BTSTypes.PWAttributeTypes;

  using Microsoft.Extensions.Logging;

  using ProjectWise;

  using Project = BTSTypes.Project;

  public partial class TransmittalLibrary : ITransmittalLibrary
  {
    #region Fields

    #endregion

    #region Properties


    #endregion

    #region Methods

    /// <summary>
    /// Sets the project settings information.
    /// </summary>
    /// <param name="logScope">The log scope.</param>
    /// <param name="projectId">The project Id.</param>
    /// <param name="oldInfo">The previous project information.</param>
    /// <param name="newInfo">The new project information.</param>
    /// <param name="isSnapshotMissing">if set to <c>true</c> [is snapshot missing].</param>
    public void SetProjectSettingsInformation(ILogContext logScope, int projectId, Bentley.Deliverables.Gateway.TransmittalTypes.PWProjectInfo oldInfo, Bentley.Deliverables.Gateway.TransmittalTypes.PWProjectInfo newInfo, bool isSnapshotMissing)
    {
      var projectWiseScope = LogContextHelper.CreatePWProjectScope(logScope, "CheckTransmittalProject", projectId);
      // The same repository key is both the Get argument and the Uri filter below, and it is also
      // passed on to UpdateProject.
      var repositoryId = this.GetExistingBcProjectId(projectId);

      projectWiseScope.Log("Client.Projects.Get ({0})", repositoryId);
      // The projection loads only attribute names and ids, plus the template sets with each
      // template's attributes. These are the parts of myProj that UpdateProject receives.
      var myProj = this.m_wsgClient.Projects.Get(repositoryId, p => new
      {
        Attributes = p.Attributes.Select(a => new
        {
          Name = a.Name,
          Id = a.Id,
        }),
        PackageItemAttributeTemplatesSets = p.PackageItemAttributeTemplatesSets.Select(s => new
        {
          at = s,
          ItemAttributeTemplates = s.ItemAttributeTemplates.Select(at => new
          {
            at = at,
            Attributes = at.Attributes,
          }),
        }),
      }, x => x.Uri == repositoryId);

      // A null result means no project matched the key. This is reported as a plain Exception
      // carrying a 404-style message.
      if (myProj == null)
      {
        throw new Exception("404 - Not Found");
      }

      // The enabled check runs only after the fetch succeeds, so a missing project reports "not
      // found" rather than "disabled".
      if (!myProj.IsEnabled)
      {
        throw new Exception(Resources.TransmittalLibrary_Editing_Settings_Disabled);
      }

      // All comparison and writing of settings is delegated to ProjectInfoTranslator.
      // isSnapshotMissing is passed through unchanged.
      ProjectInfoTranslator.UpdateProject(projectWiseScope, repositoryId, this.m_wsgClient, oldInfo, newInfo, myProj, isSnapshotMissing);
    }

    /// <summary>
    /// Gets a value to if PW project is marked or not
    /// </summary>
    /// <param name="logScope">The log scope.</param>
    /// <param name="projectId">The project.</param>
    /// <returns>The transmittal project status.</returns>
    public Bentley.Deliverables.Gateway.TransmittalTypes.PWTrProjectStatus CheckTransmittalProject(ILogContext logScope, int projectId)
    {
      // The local integer id is resolved in three steps: first to the datasource's persistent
      // GUID, then to the repository key, and finally the overload below does the actual check. If
      // GetBCProjectId yields null or a non-GUID string, that overload returns a bare status.
      var projectWise = this.GetActiveProjectWiseDatasource();
      var projectGuid = projectWise.Projects.MakeFromLocalId(projectId).PersistentId;
      var repositoryId = GetBCProjectId(projectWise, new ProjectId(projectGuid));
      return this.CheckTransmittalProject(LogContextHelper.CreatePWProjectScope(logScope, "CheckTransmittalProject", projectId), repositoryId, projectGuid);
    }

    /// <summary>
    /// Gets a value to if PW project is marked or not
    /// </summary>
    /// <param name="logScope">The log scope.</param>
    /// <param name="bcProjectId">The PW project identifier.</param>
    /// <param name="projectGuid">Project GUID</param>
    /// <returns>The transmittal project status.</returns>
    public Bentley.Deliverables.Gateway.TransmittalTypes.PWTrProjectStatus CheckTransmittalProject(ILogContext logScope, string bcProjectId, Guid projectGuid)
    {
      // The logger scope wraps every exit path of the check, including the early returns.
      using (this.m_logger.BeginScope("CheckTransmittalProject"))
      {
        // A missing or unparsable key does not throw; it returns a newly constructed status with
        // none of its properties set here.
        if (bcProjectId == null || !Guid.TryParse(bcProjectId, out var bcKey))
        {
          return new Bentley.Deliverables.Gateway.TransmittalTypes.PWTrProjectStatus();
        }

        logScope.Log("Client.Operations.CheckProject ({0})", bcKey);
        // One service call supplies existence, the enabled flag, access and issue rights, and both
        // homepage URLs.
        var response = this.m_wsgClient.Operations.CheckProject(bcKey);

        var pwdmUriIsValidWebAddress = Uri.TryCreate(response.PWDMProjectHomepageUrl, UriKind.Absolute, out var pwdmUrl) && (pwdmUrl.Scheme == Uri.UriSchemeHttp || pwdmUrl.Scheme == Uri.UriSchemeHttps);
        var ppdUriIsValidWebAddress = Uri.TryCreate(response.PPDProjectHomepageUrl, UriKind.Absolute, out var ppdUrl) && (ppdUrl.Scheme == Uri.UriSchemeHttp || ppdUrl.Scheme == Uri.UriSchemeHttps);

        // IsEnabled requires both the service's enabled flag and access. For example, IsEnabled
        // true with HaveAccess false gives IsEnabled false, while HaveAccess itself is still
        // reported.
        var status = new Bentley.Deliverables.Gateway.TransmittalTypes.PWTrProjectStatus
        {
          Exists = response.Exists,
          IsEnabled = response.IsEnabled && response.HaveAccess,
          HaveAccess = response.HaveAccess,
          CanIssue = response.CanIssue,

          PWDMProjectHomepageUrl = pwdmUriIsValidWebAddress ? response.PWDMProjectHomepageUrl : null,
          PPDProjectHomepageUrl = ppdUriIsValidWebAddress ? response.PPDProjectHomepageUrl : null,
        };

        // For a missing, disabled or inaccessible project, the flags and URLs are returned as they
        // are, without the attribute check or announcements.
        if (!response.Exists || !response.IsEnabled || !response.HaveAccess)
        {
          return status;
        }

        logScope.Log("GetPWProjectAttributes ({0})", bcKey);
        // This calls the Guid overload, which performs no parsing.
        var attributes = this.GetPWProjectAttributes(bcKey);

        // A null attribute collection discards the flags gathered above and returns a bare status.
        if (attributes == null)
        {
          return new Bentley.Deliverables.Gateway.TransmittalTypes.PWTrProjectStatus();
        }

        // Guid.Empty stands for "no PWProjectId attribute". Under the rule below, that leaves
        // IsEnabled unchanged.
        Guid attributeProjectGuid = Guid.Empty;
        if (attributes.Any(x => x.Name == PWAttributeNames.PWProjectId))
        {
          // Attribute names must be unique here, because ToDictionary throws ArgumentException on
          // duplicate keys.
          var idString = attributes.ToDictionary(x => x.Name)[PWAttributeNames.PWProjectId].Value;
          // A stored id that cannot be parsed logs an error and returns a bare status, rather than
          // throwing as UpdatePWAttributes does.
          if (!Guid.TryParse(idString, out attributeProjectGuid))
          {
            this.m_logger.LogError("GetPWProjectAttributes retrieved ({WorkAreaId}) successfully but was not able to parse it to Guid", idString);
            return new TransmittalTypes.PWTrProjectStatus();
          }
        }

        // Exists && isActive true AND project guid match (attached to this project).
        // Or guid doesn't exist (project created with a version that didn't support this feature).
        status.IsEnabled &= attributeProjectGuid == Guid.Empty || attributeProjectGuid == projectGuid;

        // The result is null when the announcement lookup fails. In that case the status keeps
        // whatever announcement values it was created with.
        var projectAnnouncementSettings = this.GetProjectAnnouncementSettings(logScope, bcKey);
        if (projectAnnouncementSettings != null)
        {
          // Use the project announcement settings to set the announcement and period.
          if (projectAnnouncementSettings.DisplayMessageInSettingsPeriod > 0 && !string.IsNullOrWhiteSpace(projectAnnouncementSettings.DisplayMessageInSettingsUri))
          {
            // Both a positive period and a non-blank URI are needed. A period of 3600 becomes an
            // ExpirationPeriod of one hour. A period of 0, or a blank URI, leaves the setting
            // untouched.
            logScope.Log($"Announcement in settings enabled every {projectAnnouncementSettings.DisplayMessageInSettingsPeriod} s - {projectAnnouncementSettings.DisplayMessageInSettingsUri}");
            status.AnnouncementInSettings.ExpirationPeriod = TimeSpan.FromSeconds(projectAnnouncementSettings.DisplayMessageInSettingsPeriod);
            status.AnnouncementInSettings.AnnouncementUrl = projectAnnouncementSettings.DisplayMessageInSettingsUri;
          }

          // The same rule as above applies to the announcement shown on access, using its own
          // period and URI.
          if (projectAnnouncementSettings.DisplayMessageOnAccessPeriod > 0 && !string.IsNullOrWhiteSpace(projectAnnouncementSettings.DisplayMessageOnAccessUri))
          {
            logScope.Log($"Announcement on access  enabled every {projectAnnouncementSettings.DisplayMessageOnAccessPeriod} s - {projectAnnouncementSettings.DisplayMessageOnAccessUri}");
            status.AnnouncementOnAccess.ExpirationPeriod = TimeSpan.FromSeconds(projectAnnouncementSettings.DisplayMessageOnAccessPeriod);
            status.AnnouncementOnAccess.AnnouncementUrl = projectAnnouncementSettings.DisplayMessageOnAccessUri;
          }
        }

        return status;
      }
    }

    /// <summary>
    /// Gets a value indicating whether is Project Insights supported
    /// </summary>
    public bool GetPIEnabled(int projectId)
    {
      // Maps the local id to the service key and checks it with the access token saved by the
      // OidcLogin singleton. The token is read anew on each call.
      var bcKey = this.GetExistingBcProjectId(projectId);

      var token = OidcLogin.Instance.SavedToken.AccessToken;
      return InsightsStateChecker.Instance.InsightsEnabled(bcKey, token);
    }

    /// <summary>
    /// Gets the project announcement settings.
    /// </summary>
    /// <param name="bcKey">The bc project identifier.</param>
    /// <returns>The project announcement settings.</returns>
    private GetClientAnnouncementResponse GetProjectAnnouncementSettings(ILogContext logScope, Guid bcKey)
    {
      using (this.m_logger.BeginScope("GetProjectAnnouncementSettings"))
      {
        // Only a successful lookup is stored, so a failure returns null and is tried again on the
        // next call. A null response from a successful call is stored as well, and is returned
        // later without a new request.
        if (!this.m_cachedProjectAnnouncements.ContainsKey(bcKey))
        {
          try
          {
            logScope.Log("Client.Operations.GetClientAnnouncement ({0})", bcKey);
            this.m_cachedProjectAnnouncements[bcKey] = this.m_wsgClient.Operations.GetClientAnnouncement(bcKey);
          }
          catch (Exception ex)
          {
            // The exception is logged with the key and swallowed, so callers see only the null
            // result.
            this.m_logger.LogError(ex, "{bcKey}", bcKey);
            return null;
          }
        }

        return this.m_cachedProjectAnnouncements[bcKey];
      }
    }

    /// <summary>
    /// Gets the PW project attributes.
    /// </summary>
    /// <param name="projectId">ReadId or Work area Id</param>
    /// <returns>The project attributes.</returns>
    public ICollection<PWAttribute> GetPWProjectAttributes(int projectId)
    {
      // Guid.Parse throws FormatException if the repository key is not a GUID.
      var bcKey = Guid.Parse(this.GetExistingBcProjectId(projectId, out var projectGuid));
      this.m_logger.LogTrace("Client.Operations.GetPWProjectAttributes({ConnectProjectId})", bcKey);
      return this.m_wsgClient.Operations.GetPWProjectAttributes(bcKey);
    }

    /// <summary>
    /// Gets the PW project attributes.
    /// </summary>
    /// <param name="bcKey">The PW project identifier.</param>
    /// <returns>The project attributes.</returns>
    public ICollection<PWAttribute> GetPWProjectAttributes(string bcKey)
    {
      using (this.m_logger.BeginScope("GetPWProjectAttributes"))
      {
        this.m_logger.LogTrace("Client.Operations.GetPWProjectAttributes({ConnectProjectId})", bcKey);
        // Unlike CheckTransmittalProject, this overload throws FormatException for a non-GUID key
        // rather than returning a default.
        if (!Guid.TryParse(bcKey, out var bcKeyGuid))
        {
          this.m_logger.LogError("Could not call GetPWProjectAttributes since bcKey ({BentleyConnectKey}) could not be parsed to Guid", bcKey);
          throw new FormatException(Properties.Resources.Failed_To_Parse_Guid);
        }

        return this.m_wsgClient.Operations.GetPWProjectAttributes(bcKeyGuid);
      }
    }

    /// <summary>
    /// Gets the PW project attributes.
    /// </summary>
    /// <param name="bcKey">The PW project identifier.</param>
    /// <returns>The project attributes.</returns>
    public ICollection<PWAttribute> GetPWProjectAttributes(Guid bcKey)
    {
      this.m_logger.LogTrace("Client.Operations.GetPWProjectAttributes({ConnectProjectId})", bcKey);
      // No parsing is needed, so this overload adds nothing beyond a trace log.
      return this.m_wsgClient.Operations.GetPWProjectAttributes(bcKey);
    }

    public void SyncPWAttributes(int projectId, string currentPath, string currentName, string currentUri)
    {
      // projectGuid is the local project's persistent GUID. UpdatePWAttributes uses it to decide
      // whether the service project belongs to this local project.
      var bcKey = this.GetExistingBcProjectId(projectId, out var projectGuid);

      // Write back the current PW Attribute values.
      this.UpdatePWAttributes(bcKey, projectGuid, currentPath, currentName, currentUri);
    }

    /// <summary>
    /// Updates the PW attributes.
    /// </summary>
    /// <param name="bcKey">The bc project identifier.</param>
    /// <param name="projectGuid">Project GUID</param>
    /// <param name="currentPath">The current PW project path.</param>
    /// <param name="currentName">The current PW project name.</param>
    /// <param name="currentUri">The current PW project URI.</param>
    public void UpdatePWAttributes(string bcKey, Guid projectGuid, string currentPath, string currentName, string currentUri)
    {
      using (this.m_logger.BeginScope("UpdatePWAttributes"))
      {
        this.m_logger.LogTrace("({BentleyConnectKey}, {ProjectGuid}, {CurrentPWProjectPath}, {CurrentPWProjectName}, {CurrentPWProjectUri})", bcKey, projectGuid, currentPath, currentName, currentUri);
        this.m_logger.LogTrace("Client.Operations.GetPWProjectAttributes({BentleyConnectKey})", bcKey);
        // This goes through the string overload, so a non-GUID bcKey throws FormatException before
        // anything is written.
        var attributes = this.GetPWProjectAttributes(bcKey);

        Guid guid = Guid.Empty;
        if (attributes.Any(x => x.Name == PWAttributeNames.PWProjectId))
        {
          var id = attributes.ToDictionary(x => x.Name)[PWAttributeNames.PWProjectId].Value;
          // An unparsable stored id stops the whole update with FormatException.
          if (!Guid.TryParse(id, out guid))
          {
            this.m_logger.LogError("GetPWProjectAttributes retrieved ({WorkAreaId}) successfully but was not able to parse it to Guid", id);
            throw new FormatException(Properties.Resources.Failed_To_Parse_Guid);
          }
        }

        // If the stored id belongs to a different local project, nothing is written. If no id is
        // stored, the update goes ahead.
        if (guid != projectGuid && guid != Guid.Empty)
        {
          return;
        }

        // Each attribute that is not stored yields null, which forces that value to be written
        // below.
        var attributePath = attributes.Any(x => x.Name == PWAttributeNames.PWProjectPath) ? attributes.ToDictionary(x => x.Name)[PWAttributeNames.PWProjectPath].Value : null;
        var attributeName = attributes.Any(x => x.Name == PWAttributeNames.PWProjectName) ? attributes.ToDictionary(x => x.Name)[PWAttributeNames.PWProjectName].Value : null;
        var attributeUri = attributes.Any(x => x.Name == PWAttributeNames.PWProjectUri) ? attributes.ToDictionary(x => x.Name)[PWAttributeNames.PWProjectUri].Value : null;

        ICollection<PWAttribute> values = new List<PWAttribute>();

        // A value is written when it differs from the stored one or when nothing is stored. For
        // example, stored "A\B" with current "A\B" is skipped, while stored null is written even
        // if the current value is also null.
        if (currentPath != attributePath || attributePath == null)
        {
          values.Add(new PWAttribute { Name = PWAttributeNames.PWProjectPath, Value = currentPath });
        }

        if (currentName != attributeName || attributeName == null)
        {
          values.Add(new PWAttribute { Name = PWAttributeNames.PWProjectName, Value = currentName });
        }

        if (currentUri != attributeUri || attributeUri == null)
        {
          values.Add(new PWAttribute { Name = PWAttributeNames.PWProjectUri, Value = currentUri });
        }

        // When all three stored values already match, no service call is made.
        if (values.Count == 0)
        {
          // Write back not needed.
          return;
        }

        // Only the changed attributes are sent. Guid.Parse cannot fail here because the string
        // overload above already parsed the same key.
        this.m_wsgClient.Operations.SyncPWProjectAttributes(values, Guid.Parse(bcKey));
      }
    }

    #endregion
  }
}
