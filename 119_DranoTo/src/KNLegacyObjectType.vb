' Describes a legacy object type, either an action or a linker named by a class name, and mirrors
' it to the NorteVo service object through Stub. For linkers, assigning SetupData parses a
' pipe-separated list of node type numbers into m_nodeTypes, which GetDefaultNodeType and
' GetAvailableNodeTypes read. The parse checks Type, so Type must be set before SetupData; Stub's
' setter keeps that order.
Imports System.Collections
Imports DranoTo.NorteVo

Public Class KNLegacyObjectType
  Public Const CLASS_QUESTION_ANSWER As String = "KNQAAction.ActionQuestionAnswer"
  Public Const CLASS_WORD_LINKER As String = "ApplicationLinker.WordLinker"
  Public Const CLASS_EXCEL_LINKER As String = "ApplicationLinker.ExcelLinker"
  Public Const CLASS_PWDOC_LINKER As String = "ObbeRix.PWDocLinker"
  Public Const CLASS_GENERAL_FILE_LINKER As String = "ApplicationLinker.GeneralFileLinker"

  Public Const TYPE_ACTION As String = "Action"
  Public Const TYPE_LINKER As String = "Linker"

  Public Const ORIGINAL_TYPE_COM As String = "COM"

  Public ID As String
  Public Name As String

  Public ClassName As String
  Public DocumentID As String
  Public OriginalType As String
  Public Type As String

  Protected m_setupData As String
  Public Property SetupData() As String
    Get
      SetupData = m_setupData
    End Get
    Set(ByVal Value As String)
      m_setupData = Value

      ' parse node types
      m_nodeTypes = Nothing
      ' Example: with Type "Linker" and setup "03|x|7", "03" is normalised to key "3", "x" fails
      ' conversion and is skipped, and 7 is looked up; entries not found are skipped as well.
      If (m_setupData IsNot Nothing) AndAlso (KNLegacyObjectType.TYPE_LINKER = Type) Then
        Dim arSetupData As String() = m_setupData.Split(New Char() {"|"c})
        Dim i As Integer
        For i = 0 To arSetupData.Length - 1

          Try
            Dim nt As KNNodeType
            nt = g_nodeTypes()(Convert.ToInt32(arSetupData(i)).ToString)
            If nt IsNot Nothing Then
              ' The list is created only when at least one entry resolves, so an empty or fully
              ' invalid string leaves it Nothing.
              If m_nodeTypes Is Nothing Then m_nodeTypes = New ArrayList
              m_nodeTypes.Add(nt)
            End If
          Catch ex As System.Exception
          End Try

        Next i
      End If
    End Set
  End Property

  Friend Property Stub() As DranoTo.NorteVo.LegacyObjectType
    Get
      Dim lot As New DranoTo.NorteVo.LegacyObjectType

      With lot
        .type = Type
        .className = ClassName
        .documentID = DocumentID
        .ID = ID
        .name = Name
        .originalType = OriginalType
        .setupData = SetupData
      End With ' lot

      Return lot
    End Get
    Set(ByVal Value As DranoTo.NorteVo.LegacyObjectType)
      ' A Nothing stub is ignored and the current values stay.
      If Value IsNot Nothing Then
        With Value
          Type = .type
          ClassName = .className
          DocumentID = .documentID
          ID = .ID
          Name = .name
          OriginalType = .originalType
          ' Assigned last so that the parse sees the new Type.
          SetupData = .setupData
        End With ' Value
      End If
    End Set
  End Property

  ' node types
  Protected m_nodeTypes As ArrayList

  ' constructor
  Public Sub New()
    m_nodeTypes = Nothing
    ID = "KNDB0"
  End Sub

  ' get default nodetype -> null for actions
  Public Function GetDefaultNodeType() As KNNodeType
    ' Actions, linkers with no parsed types and linkers with an empty list all give Nothing;
    ' otherwise the first parsed type is the default.
    If (KNLegacyObjectType.TYPE_LINKER <> Type) Or (m_nodeTypes Is Nothing) Then
      GetDefaultNodeType = Nothing
    Else
      If m_nodeTypes.Count = 0 Then
        GetDefaultNodeType = Nothing
      Else
        GetDefaultNodeType = CType(m_nodeTypes(0), KNNodeType)
      End If
    End If
  End Function

  ' get list of available node types
  Public Function GetAvailableNodeTypes() As ArrayList
    If KNLegacyObjectType.TYPE_LINKER <> Type Then
      GetAvailableNodeTypes = Nothing
    Else
      ' Returns the stored list itself, so changes made by the caller alter this type's node
      ' types; it may be Nothing.
      GetAvailableNodeTypes = m_nodeTypes
    End If
  End Function

End Class
