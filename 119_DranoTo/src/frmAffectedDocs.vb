''' <summary>
''' Shows the documents a caller passed in, split into those that still need a checkout (a checkbox
''' list) and those already modifiable, and lets the user check out the pending ones with OK or back
''' out with Cancel. The Docs setter fills both lists and the pending collection that the OK handler
''' later works through. Canceled reports the outcome once the form hides itself. NeedShowUp says
''' whether any document still needs a checkout, so the caller can skip showing the form.
''' </summary>
Friend Class frmAffectedDocs
    Inherits System.Windows.Forms.Form
    Private m_docs As System.collections.Arraylist
    Private m_cancel As Boolean

    Public ReadOnly Property Canceled() As Boolean
        Get
            Canceled = m_cancel
        End Get
    End Property

    Public ReadOnly Property NeedShowUp() As Boolean
        Get
            NeedShowUp = (lstAffectedDocuments.Items.Count > 0)
        End Get
    End Property

    Public WriteOnly Property Docs() As System.collections.Arraylist
        Set(ByVal value As System.collections.Arraylist)
            ' Each assignment starts a fresh pending collection and clears the cancel flag; rows
            ' already in the list views stay.
            m_cancel = False
            m_docs = New System.collections.Arraylist
            Dim doc As KNDocument
            Dim lvItem As ListViewItem

            For Each doc In value
                If Not doc Is Nothing Then

                    doc.Editor = Nothing
                    Dim editor As String = doc.Editor

                    If Not doc.CanModify() Then
                        lvItem = lstAffectedDocuments.Items.Add(doc.DisplayName)
                        lvItem.SubItems.Add(doc.Editor)
                        lvItem.SubItems.Add(doc.CheckOutMachine)
                        lvItem.Checked = True
                        m_docs.Add(doc)

                        ' OK is disabled when a pending document has an editor and either that
                        ' editor or its checkout machine differs from the current user and
                        ' machine; for example, the same user on another machine still blocks OK.
                        If lvItem.Checked And _
                            doc.Editor <> vbNullString And _
                            (doc.Editor <> g_currentUser.Name Or doc.CheckOutMachine <> g_system.MachineName) Then
                            cmdOK.Enabled = False
                        End If
                    Else
                        lstCheckedoutDocuments.Items.Add(doc.DisplayName)
                    End If
                End If 'doc Is nothing
            Next 'doc
        End Set
    End Property

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim doc As KNDocument
        Dim removes As New System.collections.Arraylist

        cmdOK.Enabled = False
        Me.Cursor = Cursors.WaitCursor

        ' Every checkout is attempted first; only documents that CanModify afterwards leave the
        ' pending list.
        For Each doc In m_docs
            doc.CheckOut()
        Next

        For Each doc In m_docs
            If doc.CanModify Then
                lstCheckedoutDocuments.Items.Add(doc.DisplayName)

                If GetIndexOf(doc.DisplayName) <> -1 Then
                    lstAffectedDocuments.Items.RemoveAt(GetIndexOf(doc.DisplayName))
                End If

                removes.Add(doc)
            End If
        Next

        ' Removal waits until after the loop because an ArrayList cannot change while For Each
        ' enumerates it.
        For Each doc In removes
            m_docs.Remove(doc)
        Next

        Me.Cursor = Cursors.Arrow
        cmdOK.Enabled = True

        ' The form hides itself with Canceled false only once no pending document remains.
        If lstAffectedDocuments.Items.Count = 0 Then
            m_cancel = False
            Me.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Linear search returning the first matching row's index, or -1 when none matches.
    ''' </summary>
    Private Function GetIndexOf(ByVal in_str As String) As Integer
        Dim lvItem As ListViewItem

        For Each lvItem In lstAffectedDocuments.Items
            If lvItem.Text = in_str Then
                GetIndexOf = lvItem.Index
                Exit Function
            End If
        Next

        GetIndexOf = -1
    End Function


    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        m_cancel = True
        Me.Visible = False
    End Sub

    Private Sub frmAffectedDocs_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' Defaults to canceled, so closing the form without OK reports a cancel.
        m_cancel = True
        Label1.Text = GetLocalizedString("strDocsNeedCheckout")
        cmdOK.Text = GetLocalizedString("OKButton")
        cmdCancel.Text = GetLocalizedString("CancelButton")
        Label2.Text = GetLocalizedString("strDocsAlreadyCheckedOut")
        ColumnHeader1.Text = GetLocalizedString("strName")
        ColumnHeader2.Text = GetLocalizedString("strCOedBy")
        ColumnHeader3.Text = GetLocalizedString("strMachine")
        Me.Text = GetLocalizedString("strAffectedDocs")
    End Sub
End Class
