/*
 * A WinForms dialog that lists the links of a master file and lets the user map each one to a
 * document in DS storage. The constructor copies the incoming lists, auto-resolves links from the
 * master file's folder, builds the header, fills the list and snapshots each link for Reset All.
 * Double-click, Enter or the list's button call SelectLink, which gets a replacement document,
 * rejects one already linked, clears any auto-resolved link to it and auto-resolves again from its
 * folder. UpdateLinks reorders m_links in place, and UpdatedLinks returns that list.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.IO;

namespace PWRevitIntegr
{
  /// <summary>
  /// Wrapper window for links
  /// </summary>
  public class RevitResolveLinksDialog : Form
  {
    private LinksListBox lstLinks;

    private System.Windows.Forms.RichTextBox rtfSelectDocuments;
    private System.Windows.Forms.Label lbStatus;
    private System.Windows.Forms.Button btnOK;
    private System.Windows.Forms.Button btnCancel;

    private System.Windows.Forms.Button btnResetAll;
    private System.Windows.Forms.ToolTip toolTip;

    private System.ComponentModel.IContainer components;

    private string m_masterFileName;
    private string m_masterFilePath;

    /// <summary>
    /// Returns the working list itself; its Link objects are the ones passed to the constructor
    /// (only the list was copied), so edits made here show through the caller's objects too.
    /// </summary>
    public List<Link> UpdatedLinks
    {
      get { return m_links; }
    }
    private List<Link> m_links;
    /// <summary>
    /// Links resolved outside this dialog; IsDocumentResolved searches them together with m_links.
    /// </summary>
    private List<Link> m_alreadyResolvedLinks;

    /// <summary>
    /// Clones of each link's state after the initial auto-resolution; m_linksBackupOrder holds the
    /// same Link references in that moment's order, so index i in both lists refers to one link
    /// even after UpdateLinks reorders m_links.
    /// </summary>
    private List<Link> m_linksBackup;
    private List<Link> m_linksBackupOrder;



    public RevitResolveLinksDialog(string masterFilePath, List<Link> links, List<Link> alreadyResolvedLinks)
    {
      try
      {
        // Cancel is the default, so every close except through btnOK reports Cancel.
        DialogResult = DialogResult.Cancel;
        m_masterFilePath = masterFilePath;
        m_masterFileName = Path.GetFileName(masterFilePath);
        m_alreadyResolvedLinks = new List<Link>(alreadyResolvedLinks);
        m_links = new List<Link>(links);

        AutoResolveLinks(Path.GetDirectoryName(m_masterFilePath));

        // The UI culture is switched to PWCulture only while InitializeComponent loads its
        // localized resources, then restored.
        System.Globalization.CultureInfo saveCulture = System.Threading.Thread.CurrentThread.CurrentUICulture;

        System.Threading.Thread.CurrentThread.CurrentUICulture = DS.DocStorage.Instance.PWCulture;
        InitializeComponent();
        System.Threading.Thread.CurrentThread.CurrentUICulture = saveCulture;

        // The markers wrap the master file name in the localized message; after the plain text is
        // converted to RTF by a temporary RichTextBox they become RTF bold on/off words, e.g.
        // "::B::plan.rvt::B0::" becomes "\b plan.rvt \b0\f0", so only the name is bold.
        string strBoldStart = "::B::";
        string strBoldEnd = "::B0::";

        string strToPlace = String.Format(DS.LocalizedStrings.ResolveLocalLinks, strBoldStart, m_masterFileName, strBoldEnd);

        System.Windows.Forms.RichTextBox rtf = new System.Windows.Forms.RichTextBox();
        rtf.Text = strToPlace;
        string rtfText = rtf.Rtf;

        string strBoldStartRtf = @"\b ";
        string strBoldEndRtf = @" \b0\f0";

        rtfText = rtfText.Replace(strBoldStart, strBoldStartRtf);
        rtfText = rtfText.Replace(strBoldEnd, strBoldEndRtf);

        rtfSelectDocuments.Rtf = rtfText;
        // Applying the box's ForeColor to the whole selection gives all the text one colour.
        rtfSelectDocuments.SelectAll();
        System.Drawing.Color color = rtfSelectDocuments.ForeColor;
        rtfSelectDocuments.SelectionColor = color;

        lstLinks.Initialize(toolTip);

        UpdateLinks();

        // Taken after UpdateLinks, so the backup already holds the auto-resolved state and the
        // sorted order.
        m_linksBackup = new List<Link>();
        m_linksBackupOrder = new List<Link>(m_links);
        foreach (Link link in m_links)
        {
          m_linksBackup.Add((Link)link.Clone());
        }

        // A zero width or height means no size was saved and the designer's size and position
        // stay; otherwise the saved location is used only if its top-left corner lies inside the
        // primary screen's working area, else it is reset to (0,0).
        if (DS.Configuration.ResolveLinksDialogSize.Width == 0 || DS.Configuration.ResolveLinksDialogSize.Height == 0)
        {
          return;
        }
        else
        {
          ClientSize = DS.Configuration.ResolveLinksDialogSize;
          System.Drawing.Rectangle screen = Screen.PrimaryScreen.WorkingArea;
          if (DS.Configuration.ResolveLinksDialogLocation.X < 0
              || DS.Configuration.ResolveLinksDialogLocation.X >= screen.Width
              || DS.Configuration.ResolveLinksDialogLocation.Y < 0
              || DS.Configuration.ResolveLinksDialogLocation.Y >= screen.Height)
          {
            DS.Configuration.ResolveLinksDialogLocation = new System.Drawing.Point(0, 0);
          }

          StartPosition = FormStartPosition.Manual;
          Location = DS.Configuration.ResolveLinksDialogLocation;
        }
      }
      catch (Exception)
      {
        // The form is disposed before rethrowing because the caller never receives a reference it
        // could dispose.
        base.Dispose(true);
        throw;
      }
    }

    /// <summary>
    /// Stacks the header, status label and list vertically, using the header's X offset as the
    /// margin. Example: margin 8, font height 13, 2 lines gives a header 13*2+16 = 42 high, the
    /// label at y=42 and, with a label 15 high, the list top at 42+15+8 = 65, the list filling down
    /// to leave room for btnOK plus two margins.
    /// </summary>
    protected override void OnLayout(LayoutEventArgs e)
    {
      base.OnLayout(e);

      int linesCount = rtfSelectDocuments.GetLineFromCharIndex(rtfSelectDocuments.TextLength) + 1;
      int verareLeft = rtfSelectDocuments.Location.X;
      int verareRight = verareLeft * 2;

      int richHeight = rtfSelectDocuments.Font.Height * linesCount + verareRight;

      int listTop = lbStatus.Height + richHeight + verareLeft;

      lbStatus.Location = new System.Drawing.Point(lbStatus.Location.X, richHeight);

      lstLinks.Height = ClientSize.Height - verareRight - listTop - btnOK.Height;

      lstLinks.Location = new System.Drawing.Point(lstLinks.Location.X, listTop);
    }

    /// <summary>
    /// Leaves every field null and creates no controls.
    /// </summary>
    public RevitResolveLinksDialog()
    {
    }

    private void DisposeComponents()
    {
      if (null != components)
      {
        components.Dispose();
      }
    }

    /// <summary>
    /// The components container owns the tooltip; base.Dispose still runs if disposing it throws.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      if (disposing)
      {
        try
        {
          DisposeComponents();
        }
        finally
        {
          base.Dispose(true);
        }
      }
      else
      {
        base.Dispose(false);
      }
    }

    #region Windows Form Designer generated code
    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      this.components = new System.ComponentModel.Container();
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(RevitResolveLinksDialog));
      this.toolTip = new System.Windows.Forms.ToolTip(this.components);
      this.lstLinks = new PWRevitIntegr.LinksListBox();
      this.rtfSelectDocuments = new System.Windows.Forms.RichTextBox();
      this.lbStatus = new System.Windows.Forms.Label();
      this.btnOK = new System.Windows.Forms.Button();
      this.btnCancel = new System.Windows.Forms.Button();
      this.btnResetAll = new System.Windows.Forms.Button();
      this.SuspendLayout();
      // 
      // lstLinks
      // 
      resources.ApplyResources(this.lstLinks, "lstLinks");
      this.lstLinks.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
      this.lstLinks.FormattingEnabled = true;
      this.lstLinks.Name = "lstLinks";
      this.lstLinks.OnLinkButtonClick += new PWRevitIntegr.LinkButtonEventHandler(this.lstLinks_OnLinkButtonClick);
      this.lstLinks.KeyDown += new System.Windows.Forms.KeyEventHandler(this.lstLinks_KeyDown);
      this.lstLinks.MouseDoubleClick += new System.Windows.Forms.MouseEventHandler(this.lstLinks_MouseDoubleClick);
      // 
      // rtfSelectDocuments
      // 
      resources.ApplyResources(this.rtfSelectDocuments, "rtfSelectDocuments");
      this.rtfSelectDocuments.BorderStyle = System.Windows.Forms.BorderStyle.None;
      this.rtfSelectDocuments.Name = "rtfSelectDocuments";
      // 
      // lbStatus
      // 
      resources.ApplyResources(this.lbStatus, "lbStatus");
      this.lbStatus.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(153)))), ((int)(((byte)(153)))), ((int)(((byte)(153)))));
      this.lbStatus.Name = "lbStatus";
      // 
      // btnOK
      // 
      resources.ApplyResources(this.btnOK, "btnOK");
      this.btnOK.Name = "btnOK";
      this.btnOK.UseVisualStyleBackColor = true;
      this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
      // 
      // btnCancel
      // 
      resources.ApplyResources(this.btnCancel, "btnCancel");
      this.btnCancel.Name = "btnCancel";
      this.btnCancel.UseVisualStyleBackColor = true;
      this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
      // 
      // btnResetAll
      // 
      resources.ApplyResources(this.btnResetAll, "btnResetAll");
      this.btnResetAll.Name = "btnResetAll";
      this.btnResetAll.UseVisualStyleBackColor = true;
      this.btnResetAll.Click += new System.EventHandler(this.btnResetAll_Click);
      // 
      // RevitResolveLinksDialog
      // 
      resources.ApplyResources(this, "$this");
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.Controls.Add(this.lbStatus);
      this.Controls.Add(this.lstLinks);
      this.Controls.Add(this.btnResetAll);
      this.Controls.Add(this.btnCancel);
      this.Controls.Add(this.btnOK);
      this.Controls.Add(this.rtfSelectDocuments);
      this.KeyPreview = true;
      this.MaximizeBox = false;
      this.MinimizeBox = false;
      this.Name = "RevitResolveLinksDialog";
      this.ShowIcon = false;
      this.ShowInTaskbar = false;
      this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show;
      this.ResumeLayout(false);

    }
    #endregion

    protected override void OnKeyPress(KeyPressEventArgs e)
    {
      // ESC closes with DialogResult still Cancel, so OnClosing may ask for confirmation.
      if ('\x1b' == e.KeyChar) // ESC
      {
        this.Close();
      }
    }

    protected override void OnClosed(EventArgs e)
    {
      // Location and client size are saved on every close, whether confirmed or cancelled.
      DS.Configuration.ResolveLinksDialogLocation = Location;
      DS.Configuration.ResolveLinksDialogSize = ClientSize;
      DS.Configuration.Save();
    }

    protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
    {
      // btnResetAll is enabled only after a manual link choice, so confirmation is asked only when
      // cancelling would drop such changes; answering No keeps the dialog open.
      if (DialogResult.Cancel == this.DialogResult && this.btnResetAll.Enabled)
      {
        if (DialogResult.No == MessageBox.Show(DS.LocalizedStrings.ConfirmCancelMessage, DS.LocalizedStrings.GeneralDlgTitle,
          MessageBoxButtons.YesNo, MessageBoxIcon.Question))
        {
          e.Cancel = true;
        }
      }
    }

    // Open Browse for Links WIndow

    private void lstLinks_MouseDoubleClick(object sender, MouseEventArgs e)
    {
      int pos = lstLinks.IndexFromPoint(e.Location);
      // A double-click below the last item gives NoMatches and is ignored.
      if (ListBox.NoMatches != pos)
      {
        this.SelectLink();
      }
    }

    private void lstLinks_KeyDown(object sender, KeyEventArgs e)
    {
      if (Keys.Return == e.KeyCode)
      {
        this.SelectLink();
      }
    }

    private void lstLinks_OnLinkButtonClick()
    {
      this.SelectLink();
    }

    private void btnOK_Click(object sender, EventArgs e)
    {
      DialogResult = DialogResult.OK;
      this.Close();
    }

    private void btnCancel_Click(object sender, EventArgs e)
    {
      this.Close();
    }

    private void btnResetAll_Click(object sender, EventArgs e)
    {
      if (DialogResult.No == MessageBox.Show(DS.LocalizedStrings.ConfirmResetMessage, DS.LocalizedStrings.GeneralDlgTitle,
        MessageBoxButtons.YesNo, MessageBoxIcon.Question))
      {
        return;
      }

      // Restores each link from its clone by pairing index i in the two backup lists; the writes
      // go into the same objects held in m_links, which UpdateLinks then re-sorts.
      for (int i = 0; i < m_linksBackupOrder.Count; ++i)
      {
        m_linksBackupOrder[i].OdmaId = m_linksBackup[i].OdmaId;
        m_linksBackupOrder[i].PathPW = m_linksBackup[i].PathPW;
        m_linksBackupOrder[i].PathPWMoniker = m_linksBackup[i].PathPWMoniker;
        m_linksBackupOrder[i].IsAutoResolved = m_linksBackup[i].IsAutoResolved;
      }
      this.UpdateLinks();
      this.btnResetAll.Enabled = false;
    }




    /// <summary>
    /// The list is disabled while DocStorage is asked for a replacement. The loop repeats while the
    /// returned document is already used by another link resolved by hand and is not this link's
    /// current target; such a document is closed with CloseLeaveCopy and a warning shown. Any
    /// status other than OK re-enables the list and leaves every link unchanged.
    /// </summary>
    private void SelectLink()
    {
      DS.DsDocument dsDoc = null;
      int index = lstLinks.SelectedIndex;
      if (ListBox.NoMatches != index)
      {
        Link link = (Link)this.lstLinks.Items[index];
        dsDoc = null;
        lstLinks.Enabled = false;
        DS.ErrStatus errorStatus = DS.DocStorage.Instance.SelectLinkToReplace(ref dsDoc, m_masterFilePath, link.PathFilesystem, link.OdmaId);
        while (DS.ErrStatus.OK == errorStatus)
        {
          if (ArePathsEqual(dsDoc.AppFilePath, link.PathPW) || !IsDocumentResolved(dsDoc.AppFilePath, false))
          {
            break;
          }

          dsDoc.CloseLeaveCopy();

          MessageBox.Show(RevitPlugin.Instance.GetAppWindow(), DS.LocalizedStrings.AlreadyLinkedDocumentMessage, DS.LocalizedStrings.GeneralDlgTitle,
            MessageBoxButtons.OK, MessageBoxIcon.Exclamation);

          errorStatus = DS.DocStorage.Instance.SelectLinkToReplace(ref dsDoc, m_masterFilePath, link.PathFilesystem, link.OdmaId);
        }

        if (DS.ErrStatus.OK != errorStatus)
        {
          lstLinks.Enabled = true;
          lstLinks.Focus();
          return;
        }

        // An auto-resolved link that already points at the chosen document is cleared first, so no
        // two links map to one document.
        ResetAutoResolvedLink(dsDoc.AppFilePath);

        lstLinks.Enabled = true;
        lstLinks.Focus();

        // The list index equals the m_links index because UpdateLinks writes m_links in the order
        // it hands to the list.
        m_links[index].OdmaId = dsDoc.DocumentODMAID;
        m_links[index].PathPW = dsDoc.AppFilePath;
        m_links[index].PathPWMoniker = dsDoc.ServerMoniker;
        m_links[index].IsAutoResolved = false;

        // The chosen document's folder is then searched for the links still unresolved or
        // auto-resolved.
        AutoResolveLinks(Path.GetDirectoryName(dsDoc.AppFilePath));

        UpdateLinks();

        btnResetAll.Enabled = true;

      }
    }

    private void AutoResolveLinks(string localDirectoryPW)
    {
      for (int i = 0; i < m_links.Count; ++i)
      {
        // Only links with no PW path or an automatic one are considered, so a manual choice is
        // never overwritten.
        if (!(null == m_links[i].PathPW || m_links[i].IsAutoResolved))
        {
          continue;
        }

        // The candidate is accepted when it exists in storage, is not the master file and is not
        // already used by any link, manual or automatic.
        string maybeLocal = localDirectoryPW + "\\" + m_links[i].Name;
        if (DS.DocStorage.Instance.IsDocumentExists(maybeLocal)
          && !ArePathsEqual(m_masterFilePath, maybeLocal)
          && !IsDocumentResolved(maybeLocal, true))
        {
          // Automatically resolve local link to document

          m_links[i].OdmaId = DS.DocStorage.Instance.GetDocumentODMAID(maybeLocal);
          m_links[i].PathPW = maybeLocal;
          m_links[i].PathPWMoniker = DS.DocStorage.Instance.GetDocumentMoniker(m_links[i].OdmaId);
          m_links[i].IsAutoResolved = true;
        }
      }
    }

    /// <summary>
    /// Both paths are resolved against the master file path, so relative paths count from its
    /// location, then compared case-insensitively as full paths; a null on either side gives false.
    /// </summary>
    private bool ArePathsEqual(string sPath1, string sPath2)
    {
      if (null != sPath1 && null != sPath2)
      {
        System.Uri BaseUri = new System.Uri(m_masterFilePath);
        System.Uri uri1 = new System.Uri(BaseUri, sPath1);
        System.Uri uri2 = new System.Uri(BaseUri, sPath2);
        return System.IO.Path.GetFullPath(uri1.AbsolutePath).ToLower() == System.IO.Path.GetFullPath(uri2.AbsolutePath).ToLower();
      }
      return false;
    }

    /// <summary>
    /// Empty names sort first (~0 is -1), then shorter names before longer ones, and equal lengths
    /// by lowercase comparison, e.g. "b.rvt" comes before "aa.rvt".
    /// </summary>
    private static int SortByName(Link pLink1, Link pLink2)
    {
      if (String.IsNullOrEmpty(pLink1.Name))
      {
        if (String.IsNullOrEmpty(pLink2.Name))
        {
          return 0;
        }
        else
        {
          return ~0;
        }
      }
      else if (string.IsNullOrEmpty(pLink2.Name))
      {
        return 1;
      }
      else
      {
        int result = pLink1.Name.Length.CompareTo(pLink2.Name.Length);
        if (0 == result)
        {
          return pLink1.Name.ToLower().CompareTo(pLink2.Name.ToLower());
        }
        return result;
      }
    }

    /// <summary>
    /// An empty or null list returns without touching the list box.
    /// </summary>
    private void UpdateLinks()
    {
      if (null == m_links || 0 == m_links.Count)
      {
        return;
      }

      string currentLinkName = "";
      if (-1 != lstLinks.SelectedIndex)
      {
        // Read before reordering, while the selected index still matches the m_links order.
        currentLinkName = m_links[lstLinks.SelectedIndex].Name;
      }

      this.SuspendLayout();

      UpdateLinkCountStatus();

      List<Link> sorted = new List<Link>(m_links);

      sorted.Sort(SortByName);

      const int unresolved = 1;
      const int autoresolved = 2;
      const int resolved = 3;

      int count = 0;
      int selectedIndex = -1;

      // Writes links back into m_links grouped as unresolved (no moniker), auto-resolved, then
      // resolved by hand, each group in name order; each link falls in exactly one group, so all
      // m_links.Count slots are rewritten.
      for (int state = 1; state <= resolved; ++state)
      {
        foreach (Link link in sorted)
        {
          int mystate;
          if (String.IsNullOrEmpty(link.PathPWMoniker))
          {
            mystate = unresolved;
          }
          else
          {
            mystate = link.IsAutoResolved ? autoresolved : resolved;
          }

          if (mystate == state)
          {
            if (link.Name == currentLinkName)
            {
              selectedIndex = count;
            }
            int pos = count++;
            m_links[pos] = link;
          }
        }
      }

      lstLinks.AddLinks(m_links);

      // The previous selection is restored by name, otherwise the first item.
      lstLinks.SelectedIndex = (-1 != selectedIndex) ? selectedIndex : 0;

      lstLinks.Refresh();

      this.ResumeLayout(false);
    }

    public bool IsDocumentResolved(string pathPW, bool orAuto)
    {
      // Family documents always report false, so the same family can be chosen for several links.
      DS.DocType finType = DS.DocStorage.Instance.GetTypeByExtension(System.IO.Path.GetExtension(pathPW));
      if (DS.DocType.Family == finType)
      {
        return false;
      }

      List<Link> allResolvedLinks = new List<Link>(m_links);
      allResolvedLinks.InsertRange(0, m_alreadyResolvedLinks);

      foreach (Link link in allResolvedLinks)
      {
        // orAuto decides whether links that were only auto-resolved also count as using the path.
        if (!String.IsNullOrEmpty(link.PathPW) && ArePathsEqual(link.PathPW, pathPW) && (orAuto || !link.IsAutoResolved))
        {
          return true;
        }
      }
      return false;
    }

    public void ResetAutoResolvedLink(string pathPW)
    {
      for (int i = 0; i < m_links.Count; ++i)
      {
        // Only the first matching auto-resolved link is cleared, with a warning naming the file.
        if (ArePathsEqual(pathPW, m_links[i].PathPW) && m_links[i].IsAutoResolved)
        {
          m_links[i].OdmaId = null;
          m_links[i].PathPW = null;
          m_links[i].PathPWMoniker = null;
          m_links[i].IsAutoResolved = false;
          MessageBox.Show(RevitPlugin.Instance.GetAppWindow(),
            String.Format(DS.LocalizedStrings.AutoResolvedLinkReplacedWarning, Path.GetFileName(pathPW)),
            DS.LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
          break;
        }
      }
    }

    public void UpdateLinkCountStatus()
    {
      int unresolvedCount = 0;
      int autoResolvedCount = 0;

      // A link counts as auto-resolved whatever its path, as unresolved when it is not automatic
      // and has no PW path, and as resolved otherwise. Example: 5 links, 1 automatic and 2 without
      // a path pass 5, 2, 2 and 1 to the format string.
      foreach (Link link in m_links)
      {
        if (link.IsAutoResolved)
        {
          ++autoResolvedCount;
        }
        else if (String.IsNullOrEmpty(link.PathPW))
        {
          ++unresolvedCount;
        }
      }

      this.lbStatus.Text = String.Format(DS.LocalizedStrings.ResolvedLinksStatus,
        m_links.Count, m_links.Count - autoResolvedCount - unresolvedCount, unresolvedCount, autoResolvedCount);
    }
}
}
