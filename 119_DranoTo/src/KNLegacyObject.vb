' Wraps one legacy object record (ID, link status, reference, optional document and type) and
' converts it to and from the NorteVo service object through Stub. Link queries and status changes
' go through the client returned by g_client(). Copies can be made in test mode, with a cloned
' test document, or in consistency-check mode, sharing the document. BreakLink picks an
' application linker from the type's class name and pushes node parameters into it. Depending on
' the outcome it marks the object broken, break-pending or removed, and then detaches it from the
' node.
Imports DranoTo.NorteVo

<System.CLSCompliant(True)> _
Public Class KNLegacyObject
  Public ID As String
  Public LinkStatus As String
  Public Reference As String
  Private m_legacyObjectType As KNLegacyObjectType
  Private m_document As KNDocument

  Private m_testMode As Boolean = False
  Private m_consitencyCheckMode As Boolean = False

  Public Property IsTestMode() As Boolean
    Get
      IsTestMode = m_testMode
    End Get
    Set(ByVal Value As Boolean)
      m_testMode = Value
    End Set
  End Property

  Public ReadOnly Property IsReadOnlyMode() As Boolean
    Get
      ' Only CreateConsistencyCheckLegacyObject turns this on, so read-only mode means a
      ' consistency-check copy.
      IsReadOnlyMode = m_consitencyCheckMode
    End Get
  End Property

  Friend Property Stub() As DranoTo.NorteVo.LegacyObject
    Get
      ' A fresh service object is built on each read; a missing document or type is left unset on
      ' it rather than stubbed.
      Dim lo As New DranoTo.NorteVo.LegacyObject
      With lo
        If m_document IsNot Nothing Then .document = m_document.Stub
        .ID = ID
        .LinkStatus = LinkStatus
        If m_legacyObjectType IsNot Nothing Then .legacyObjectType = m_legacyObjectType.Stub
        .reference = Reference
      End With ' lo
      Return lo
    End Get
    Set(ByVal Value As DranoTo.NorteVo.LegacyObject)
      With Value
        If .document IsNot Nothing Then
          ' The repository's existing document for that ID wins; a new KNDocument is built from
          ' the stub only when the repository returns Nothing. A stub without a document leaves
          ' m_document unchanged.
          m_document = g_repository.GetDocument(.document.ID)
          If m_document Is Nothing Then
            m_document = New KNDocument
            m_document.Stub = .document
          End If
        End If
        ID = .ID
        LinkStatus = .LinkStatus
        If .legacyObjectType IsNot Nothing Then
          ' Unlike the document, the type is always rebuilt from the stub, never looked up.
          m_legacyObjectType = New KNLegacyObjectType
          m_legacyObjectType.Stub = .legacyObjectType
        End If
        Reference = .reference
      End With ' Value
    End Set
  End Property

  Public Property LegacyObjectType() As KNLegacyObjectType
    Get
      ' Reads fall back to the system default when no type is set, so assigning Nothing restores
      ' the default instead of leaving it empty.
      If m_legacyObjectType Is Nothing Then
        LegacyObjectType = KNSystem.DefaultLegacyObjectType
      Else
        LegacyObjectType = m_legacyObjectType
      End If
    End Get
    Set(ByVal Value As KNLegacyObjectType)
      m_legacyObjectType = Value
    End Set
  End Property

  Public Property Document() As KNDocument
    Get
      Document = m_document
    End Get
    Set(ByVal Value As KNDocument)
      m_document = Value
    End Set
  End Property

  Public Sub SetOfflineDocument(ByVal document As KNDocument)
    m_document = document
  End Sub

  Public Function GetFirstLinkedNode() As KNNode
    Dim dmnodes As DranoTo.NorteVo.DesignMapNode()
    Dim node As KNNode = Nothing

    dmnodes = g_client().GetLinkedDesignMapNodes(ID)
    Try
      ' If the service returns Nothing, UBound throws and the catch leaves the result Nothing;
      ' only the first linked node is wrapped.
      If UBound(dmnodes) >= 0 Then
        node = New KNNode
        node.Stub = dmnodes(0)
      End If
    Catch ex As System.Exception
    End Try

    GetFirstLinkedNode = node
  End Function

  Public Function GetLinkedNodes() As KNNode()
    Dim dmnodes As DranoTo.NorteVo.DesignMapNode()
    ' Starts as an empty array, which is returned when the service gives Nothing and ReDim's
    ' UBound call throws.
    Dim nodes(-1) As KNNode

    dmnodes = g_client().GetLinkedDesignMapNodes(ID)
    Try
      ReDim nodes(UBound(dmnodes))
      Dim i As Integer
      For i = 0 To UBound(dmnodes)
        nodes(i) = New KNNode
        nodes(i).Stub = dmnodes(i)
      Next
    Catch ex As System.Exception
    End Try

    GetLinkedNodes = nodes
  End Function

  Friend Function CreateTestLegacyObject(ByVal in_testKey As String, Optional ByVal in_createTestDoc As Boolean = True) As KNLegacyObject
    Dim nlo As New KNLegacyObject

    With nlo
      .m_testMode = True
      .ID = ID
      ' Goes through the property, so a source without its own type gives the copy the system
      ' default as an explicit type. LinkStatus is not copied, so the copy keeps the constructor's
      ' Linked.
      .LegacyObjectType = LegacyObjectType
      .Reference = Reference
      If in_createTestDoc Then
        ' With in_createTestDoc true but no source document, the copy has no document.
        If m_document IsNot Nothing Then
          .m_document = m_document.CreateTestDocument(in_testKey)
        End If
      Else
        .m_document = m_document
      End If
    End With

    CreateTestLegacyObject = nlo
  End Function

  Friend Function CreateConsistencyCheckLegacyObject() As KNLegacyObject
    Dim nlo As New KNLegacyObject

    With nlo
      .m_testMode = False
      .m_consitencyCheckMode = True
      .ID = ID
      .LegacyObjectType = LegacyObjectType
      .Reference = Reference
      ' The document is shared by reference, not cloned as in test copies.
      .m_document = m_document
    End With

    CreateConsistencyCheckLegacyObject = nlo
  End Function

  Public Sub New()
    ID = "KNDB0"
    LinkStatus = ObbeRix.LegacyObjLinkStatus.Linked
  End Sub

  Public Sub SetBrokenStatus()
    ' A DeletePending object is deleted from the database outright instead of being marked broken.
    If ObbeRix.LegacyObjLinkStatus.DeletePending = LinkStatus Then
      g_client().RemoveLegacyObjectFromDB(ID)
    Else
      g_client().SetLegacyObjectStatusToBroken(ID)
    End If
  End Sub

  Public Function BreakLink(ByVal in_node As KNNode) As Boolean
    Dim linker As ApplicationLinker

    ' instantiate linker corresponding to legacy object class
    linker = g_applicationLinkers.CreateApplicationObj(LegacyObjectType.ClassName)
    ' No linker for this class name means the link cannot be broken by the application, so it is
    ' marked broken at once and reported as success.
    If linker Is Nothing Then
      ' can't break link -> set status to broken
      SetBrokenStatus()
      ' remove reference from node
      If in_node IsNot Nothing Then in_node.SetLegacyObjectSilently(Nothing)
      BreakLink = True
      Exit Function
    End If

    ' set parameters from node to linked object
    If in_node IsNot Nothing Then
      linker.SetDisplayText(in_node.DisplayText, in_node.Rtf)
      linker.SetParameters(in_node.Parameters)
    Else
      linker.SetParameters(New KNParameters)
    End If

    ' break link
    Try
      If linker.BreakLinkForOpenDocument(Me) Then
        ' break link successful
        SetBrokenStatus()
      Else
        ' can't break link now -> set status to 'break pending'
        g_client().SetLegacyObjectStatusToBreakPending(ID)
        ' remove reference from node
        If in_node IsNot Nothing Then

          Dim parameter As KNParameter
          For Each parameter In in_node.Parameters
            ' Only parameters with direction In or Out lose their reference; others are left as
            ' they are.
            If ("In" = parameter.Direction) Or ("Out" = parameter.Direction) Then
              parameter.Reference = ""
              parameter.Direction = ""
            End If
          Next 'parameter

        End If
      End If
    Catch ex As System.Exception
      ' On an exception the node keeps its reference to this object, because the detach below is
      ' skipped.
      Return False
    End Try

    ' Reached on both the broken and the break-pending paths, so the node is detached either way.
    If in_node IsNot Nothing Then in_node.SetLegacyObjectSilently(Nothing)

    BreakLink = True
  End Function

End Class
