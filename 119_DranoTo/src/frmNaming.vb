' Edits the prefix part of a requirement naming scheme written as
' "[prefix][separator][start^stop]". Setting RequirementScheme parses it into a RequirementNaming
' and shows its prefix. OK validates the typed prefix, rebuilds the scheme while keeping the
' separator and number range from the current RequirementNaming, and hides the form. The text box
' filters leading digits and illegal characters as they are typed. DefInstance supplies a shared
' default form, creating it again whenever it is missing or disposed.
Option Strict Off
Option Explicit On
Friend Class frmNaming
    Inherits System.Windows.Forms.Form
	
	Private Shared m_vb6FormDefInstance As frmNaming
	''' <summary>
	''' Set only while DefInstance builds a new form, so the constructor knows to register itself as
	''' the default instance.
	''' </summary>
	Private Shared m_InitializingDefInstance As Boolean
	Public Shared Property DefInstance() As frmNaming
		Get
			If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
				m_InitializingDefInstance = True
				m_vb6FormDefInstance = New frmNaming
				m_InitializingDefInstance = False
			End If
			DefInstance = m_vb6FormDefInstance
		End Get
		Set(ByVal Value As frmNaming)
			m_vb6FormDefInstance = Value
		End Set
	End Property
	
	Public m_requirementScheme As String = Nothing
	Public NodeRevision As String
    Private m_naming As RequirementNaming

    Private Const IllegalChars As String = ",'"";`~!@#$%^&*()-+=\|/?.><_"

    ''' <summary>
    ''' A form registers itself as default only when none exists and it is either built by
    ''' DefInstance or is the entry point's own type. Any reflection error is swallowed.
    ''' </summary>
    Public Sub New()
        If m_vb6FormDefInstance Is Nothing Then
            If m_InitializingDefInstance Then
                m_vb6FormDefInstance = Me
            Else
                Try
                    'For the start-up form, the first instance created is the default instance.
                    If System.Reflection.Assembly.GetExecutingAssembly.EntryPoint.DeclaringType Is Me.GetType Then
                        m_vb6FormDefInstance = Me
                    End If
                Catch
                End Try
            End If
        End If
        ' This call is required by the Windows Form Designer.

        m_naming = New RequirementNaming
        ' Gives m_naming a separator and number range before any caller sets RequirementScheme.
        m_naming.Scheme = "[MKT][.][0^99]"
        InitializeComponent()

        'Language Strings
        cmdCancel.Text = GetLocalizedString("CancelButton")
        cmdOK.Text = GetLocalizedString("OKButton")
        _Frame1_1.Text = GetLocalizedString("strNamingScheme")
        _Label1_0.Text = GetLocalizedString("strPrefix")
        Text = GetLocalizedString("strSetNamingScheme")

    End Sub

    Public Property RequirementScheme() As String
        Get
            Return m_requirementScheme
        End Get
        Set(ByVal Value As String)
            m_requirementScheme = Value
            m_naming = New RequirementNaming
            m_naming.Scheme = m_requirementScheme
            ' Assigning the text raises TextChanged, so the shown prefix passes through the same
            ' filtering as typed input.
            txtRequirementPrefix.Text = m_naming.Prefix
        End Set

    End Property

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		' Hiding rather than closing keeps the instance alive; after Cancel, RequirementScheme
		' keeps its previous value.
		Me.Hide()
    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim prefix As String
        Dim firstChar As String

        ' get prefix
        prefix = txtRequirementPrefix.Text.Trim()
        If prefix = "" Then
            KNMsgBox("FieldEmpty")
            txtRequirementPrefix.Focus()
            Exit Sub
        End If

		' prefix is non-empty here, so Substring cannot fail.
		firstChar = prefix.Substring(0, 1)
		If Not IsChar(firstChar) Then
			KNMsgBox("PrefixMustBeChar")
			txtRequirementPrefix.Focus()
			Exit Sub
		End If

        ' With prefix "REQ", separator "." and range 0 to 99, this gives "[REQ][.][0^99]".
        ' Assigning through the property re-parses the scheme into a fresh m_naming.
        RequirementScheme = "[" & prefix & "][" & m_naming.Seperator & "][" & m_naming.StartNumber & "^" & m_naming.StopNumber & "]"
		Me.Hide()
    End Sub

    Private Sub frmNaming_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
    End Sub

    Private Sub txtRequirementPrefix_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtRequirementPrefix.TextChanged
        Dim value As String
        Dim pos As Integer

        value = Me.txtRequirementPrefix.Text
        pos = value.IndexOfAny("0123456789".ToCharArray)
        ' pos is 0 only when the first character is a digit. The loop strips digits one at a time
        ' until the text starts with something else, e.g. "12ab" becomes "ab". Digits later in the
        ' text are kept.
        If pos = 0 Then

            KNMsgBox("SchemeCannotBeginWithNum")
            Do While pos = 0
                value = value.Remove(pos, 1)

                pos = value.IndexOfAny("0123456789".ToCharArray)

            Loop
        End If
        pos = value.IndexOfAny(IllegalChars.ToCharArray)

        If 0 <= pos Then
			
			KNMsgBox("IllegalChars", IllegalChars)
            ' Removes every illegal character wherever it occurs, e.g. "A-B.C" becomes "ABC". The
            ' message shows once per change.
            Do While 0 <= pos
                value = value.Remove(pos, 1)
				
                pos = value.IndexOfAny(IllegalChars.ToCharArray)
				
            Loop
		End If
		
		' Reassigning raises this handler again, and the comparison ends that second pass because
		' nothing is left to strip. SelectionStart 100 puts the caret after the filtered text.
		If Me.txtRequirementPrefix.Text <> value Then
            Me.txtRequirementPrefix.Text = value
            Me.txtRequirementPrefix.SelectionStart = 100
        End If
    End Sub
	
	''' <summary>
	''' The range cases compare strings, so a letter within "A" to "Z" or "a" to "z" passes, while
	''' digits and punctuation fail.
	''' </summary>
	Private Function IsChar(ByRef in_char As String) As Boolean
		
		Select Case in_char
			Case "A" To "Z", "a" To "z"
				IsChar = True
			Case Else
				IsChar = False
		End Select
		
	End Function
End Class
