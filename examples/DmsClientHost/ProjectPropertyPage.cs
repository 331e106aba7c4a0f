// Does the DMS client's part for the CONNECT page of a project's properties (088, whose native half is out): opens
// the page's model for the project as the native page did (PwProjectModel.Create with the project's GUID), and
// hands on what the page's buttons do: choose or remove the CONNECT project, OK (commit) and Cancel (revert). The
// page's WPF view (125's ProjectPropertiesPage.WpfUi) is not run (WPF cannot run under Mono).
extern alias main;
using System;
using System.Runtime.InteropServices;
using ConnectProjectsIntegration.Ui;
using main::ConnectProjectsIntegration.Main;

public class ProjectPropertyPage
{
    [DllImport("dmscli")]
    static extern bool aaApi_GetProjectGUIDsByIds(int count, ref int projectIds, out Guid projectGuids);

    private readonly IBentleyConnectAssociate m_model;

    public ProjectPropertyPage(int projectId)
    {
        Guid projectGuid;
        if (!aaApi_GetProjectGUIDsByIds(1, ref projectId, out projectGuid))
            throw new ArgumentException("No project " + projectId, "projectId");
        m_model = PwProjectModel.Create(projectGuid);
    }

    /// <summary>The CONNECT project the page shows (null: none).</summary>
    public Guid? ConnectProjectId
    {
        get { return m_model.ConnectProjectId; }
    }

    /// <summary>The page's chooser picked a CONNECT project (null: its Remove button).</summary>
    public void Associate(Guid? connectProjectId)
    {
        m_model.ConnectProjectId = connectProjectId;
    }

    /// <summary>OK: the association is stored; false where the DMS client refused it.</summary>
    public bool Ok()
    {
        return m_model.CommitChanges();
    }

    /// <summary>Cancel: back to the association stored.</summary>
    public void Cancel()
    {
        m_model.RevertChanges();
    }
}
