''' <summary>
''' Dialog that shows documents in a checked list and returns the ones the user leaves checked. The
''' caller assigns a list of KNDocument to Docs, shows the form, and after OK reads Docs again to
''' get the selection. The getter returns the selection, not the list the caller passed in.
''' </summary>
Friend Class frmSelectDocuments


#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        Label1.Text = GetLocalizedString("strAssocDocsToCheckIn")
        cmdOK.Text = GetLocalizedString("OKButton")
        Button1.Text = GetLocalizedString("CancelButton")
        Me.Text = GetLocalizedString("strCheckInAssocDocs")

    End Sub

#End Region

    Private m_docs As ArrayList
    Private m_selectedDocs As New ArrayList


    ''' <summary>
    ''' Reading Docs gives the selection from the most recent OK click, which stays empty until OK
    ''' is first clicked.
    ''' </summary>
    Public Property Docs() As ArrayList
        Get
            Return m_selectedDocs
        End Get
        Set(ByVal Value As ArrayList)
            lstDocs.Items.Clear()
            For Each doc As KNDocument In Value
                ' Every entry starts checked, so clicking OK without changes selects all the
                ' documents.
                lstDocs.Items.Add(doc.DisplayName, True)
            Next
            m_docs = Value
        End Set
    End Property

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        m_selectedDocs.Clear()
        Dim i As Integer
        Dim currentDoc As KNDocument
        For i = 0 To lstDocs.CheckedIndices.Count - 1
            ' Items were added in the same order as the documents, so each checked index maps to its document by position.
            currentDoc = CType(m_docs(lstDocs.CheckedIndices.Item(i)), KNDocument)
            If currentDoc IsNot Nothing Then
                m_selectedDocs.Add(currentDoc)
            End If
        Next
        DialogResult = System.Windows.Forms.DialogResult.OK
        ' The form is hidden rather than closed so the caller can still read Docs afterwards.
        Me.Visible = False
    End Sub

    ''' <summary>
    ''' Returns the first document whose DisplayName matches exactly, or Nothing when no document
    ''' matches.
    ''' </summary>
    Private Function GetDoc(ByVal in_docName As String) As KNDocument
        For Each doc As KNDocument In m_docs
            If doc.DisplayName = in_docName Then
                Return doc
            End If
        Next
        Return Nothing
    End Function

End Class
