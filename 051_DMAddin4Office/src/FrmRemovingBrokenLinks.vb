''' <summary>
''' Modal progress dialog for removing invalid links. DoRemoveLinks sets the localized title and
''' message and shows the form modally. Once the form is shown, it calls BreakInvalidLinks(False)
''' and closes itself, so the caller waits until removal ends. Errors from removal are swallowed,
''' and the form still closes.
''' </summary>
Public Class FrmRemovingBrokenLinks
    Private m_sharedDoc As KNAddinShared.KNAddinDocument

    Public Shared Sub DoRemoveLinks(ByVal sharedDoc As KNAddinShared.KNAddinDocument, ByVal resMgr As PWOfficeAddInImpl.ResourceManager)
        System.Windows.Forms.Application.EnableVisualStyles()

        Dim frm As New FrmRemovingBrokenLinks
        frm.m_sharedDoc = sharedDoc
        frm.Text = resMgr.GetLocalizedString("msgBoxTitle")
        frm.lblPleaseWait.Text = resMgr.GetLocalizedString("msgInvalidLegacyObjsDetected")

        frm.ShowDialog()
        frm.Dispose()
    End Sub

    Private Sub OnShow(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Try
            m_sharedDoc.BreakInvalidLinks(False)
        Catch ex As Exception
        Finally
            Me.Close()
        End Try
    End Sub

End Class
