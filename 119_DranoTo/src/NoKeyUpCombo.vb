''' <summary>
''' A combo box that runs base pre-processing first, then reports any message whose WParam low word
''' equals Keys.Tab as handled; other messages keep the base result.
''' </summary>
Public Class NoKeyUpCombo
    Inherits System.Windows.Forms.ComboBox

    Private WM_KEYUP As Integer = 257

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If (m.Msg = WM_KEYUP) Then
        End If
        MyBase.WndProc(m)   'normal processing
    End Sub

    Public Overrides Function PreProcessMessage(ByRef msg As System.Windows.Forms.Message) As Boolean
        Dim keyCode As Integer = msg.WParam.ToInt32() And &HFFFF

        Dim handled As Boolean = MyBase.PreProcessMessage(msg)
        If keyCode = Keys.Tab Then
            Return True
        End If
        Return handled
    End Function

End Class
