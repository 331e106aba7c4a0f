Imports DralaTo

Partial Class KNNodePropertyPage
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents lblNewConditionColor As System.Windows.Forms.LinkLabel
    Friend WithEvents lblChangeConditionalColor As System.Windows.Forms.LinkLabel
    Friend WithEvents lblRemoveConditionalColor As System.Windows.Forms.LinkLabel
    Friend WithEvents ImageList2 As System.Windows.Forms.ImageList
    Friend WithEvents txtExpression As System.Windows.Forms.TextBox
    Friend WithEvents panelRange As System.Windows.Forms.Panel
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents lblInsertParameter As System.Windows.Forms.LinkLabel
    Friend WithEvents cboParameters As System.Windows.Forms.ComboBox
    Friend WithEvents knHistory As DralaToControl
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cboRatio As System.Windows.Forms.ComboBox
    Friend WithEvents m_conditionParamNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents m_conditionNameLabel As System.Windows.Forms.Label
    Friend WithEvents m_conditionLabel As System.Windows.Forms.Label
End Class
