''' <summary>
''' Shows a document's revision history in a list view, displays the comment of the selected
''' revision, and downloads the selected revision on request. The Document property must be set
''' first: it stores the document and its history list, adds one row per entry in list order, and
''' selects the first row. Because rows are added in the same order as m_history, the selection
''' handler can use a row's index to find its history entry. The Get button treats row 0 as the
''' latest revision and downloads it only when a newer version exists. For any other row it fetches
''' that row's revision by its text.
''' </summary>
Friend Class frmDocumentHistory
    Inherits System.Windows.Forms.Form

    Private m_document As KNDocument
    Private m_history As ArrayList

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Language Strings
        ColumnHeader1.Text = Startup.GetLocalizedString("strRevision")
        ColumnHeader2.Text = Startup.GetLocalizedString("strDate")
        ColumnHeader3.Text = Startup.GetLocalizedString("strAuthor")
        Label1.Text = Startup.GetLocalizedString("strHistory")
        Label2.Text = Startup.GetLocalizedString("strComment")
        cmdGet.Text = Startup.GetLocalizedString("GetButton")
        cmdClose.Text = Startup.GetLocalizedString("CloseButton")
        Text = Startup.GetLocalizedString("strDocumentHistory")

    End Sub


    ''' <summary>
    ''' Both handlers below read m_history and m_document, so they depend on this setter having run,
    ''' and a Nothing value fails at GetHistory.
    ''' </summary>
    Public WriteOnly Property Document() As KNDocument
        Set(ByVal Value As KNDocument)
            Dim history As KNDocumentHistory
            m_document = Value
            m_history = Value.GetHistory

            lstHistory.Items.Clear()
            For Each history In m_history
                With lstHistory.Items.Add(history.Revision)
                    .SubItems.Add(CStr(history.RevDate))
                    .SubItems.Add(history.Author)
                End With
            Next

            ' Selecting row 0 raises SelectedIndexChanged, so the comment box fills at once; an
            ' empty history leaves it blank.
            If lstHistory.Items.Count > 0 Then
                lstHistory.Items(0).Selected = True
            End If

        End Set
    End Property


    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub lstHistory_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstHistory.SelectedIndexChanged
        If Not lstHistory.SelectedItems Is Nothing Then
            If lstHistory.SelectedItems.Count > 0 Then
                Dim histitm As KNDocumentHistory
                histitm = CType(m_history.Item(lstHistory.SelectedItems(0).Index), KNDocumentHistory)
                txtComment.Text = FormalizeCrLf(histitm.Comment)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Collapsing CRLF to LF first and then expanding every LF avoids doubled line breaks, e.g.
    ''' "a\r\nb\nc" becomes "a\nb\nc" and then "a\r\nb\r\nc"; a lone CR is left as it is.
    ''' </summary>
    Private Function FormalizeCrLf(ByVal in_str As String) As String
        ' formalize CRLF 2017/12/26
        Return in_str.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
    End Function

    Private Sub cdmGet_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdGet.Click
        Dim rev As String
        Dim item As ListViewItem
        If Not lstHistory.SelectedItems Is Nothing Then
            If lstHistory.SelectedItems.Count > 0 Then
                ' Disabled while a download runs so repeated clicks cannot start another.
                cmdGet.Enabled = False
                item = lstHistory.SelectedItems(0)
                ' When no newer version exists, nothing is downloaded and no message appears.
                If item.Index = 0 Then 'latest revision
                    If m_document.HasNewerVersion Then
                        m_document.GetLatestVersion(True)
                        KNMsgBox("LastestVersionDownloaded")
                    End If
                Else
                    rev = item.SubItems(0).Text
                    m_document.GetVersion(rev)
                    KNMsgBox("DocumentVersionDownloaded", rev)
                End If
                cmdGet.Enabled = True
            End If
        End If
    End Sub
End Class
