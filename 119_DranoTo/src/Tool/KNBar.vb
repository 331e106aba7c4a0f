' Represents one named bar whose enabled and selected state lives in its KNToolBox; ToolBox must
' be assigned before Enabled or Selected, which both go through that reference.
Namespace Tool
Public Class KNBar
	Dim m_toolBox As KNToolBox
	Public Name As String
	Friend Sub New(ByVal in_name As String)
		Name = in_name
	End Sub

	Public Property ToolBox() As KNToolBox
		Get
			Return Me.m_toolBox
		End Get
		Set(ByVal In_toolbox As KNToolBox)
			Me.m_toolBox = In_toolbox
			' A bar named Draw tags the toolbox item keyed btnDraw with itself.
			CType(In_toolbox.ToolBox.Items("btn" & Name), DevComponents.DotNetBar.ButtonItem).Tag = Me
		End Set
	End Property

	Public Property Enabled() As Boolean
		Get
			Return m_toolBox.BarEnabled(Me)
		End Get
		Set(ByVal Value As Boolean)
			If Value = True Then
				m_toolBox.EnableBar(Me)
			Else
				m_toolBox.DisableBar(Me)
			End If
		End Set
	End Property

	Public Property Selected() As Boolean
		Get
			Return m_toolBox.SelectedBar Is Me
		End Get
		Set(ByVal Value As Boolean)
			' Assigning False leaves the selection unchanged.
			If Value Then
				m_toolBox.SelectedBar = Me
			End If
		End Set
	End Property

End Class
End Namespace
