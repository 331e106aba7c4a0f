''' <summary>
''' Holds one setup value of a legacy object. Stub copies all four fields to and from the ObbeRix
''' item.
''' </summary>
<System.CLSCompliant(True)> _
Public Class KNLegacyObjectSetupItem
  ''' <summary>
  ''' Public fields that back the properties below; writing either one changes the same value.
  ''' </summary>
  Public m_legacyObjectID As System.Int32
  Public m_rowNum As System.Int32
  Public m_value As System.String
  Public m_type As System.String

  Public Property LegacyObjectID() As System.Int32
    Get
      LegacyObjectID = m_legacyObjectID
    End Get
    Set(ByVal Value As System.Int32)
      m_legacyObjectID = Value
    End Set
  End Property

  Public Property RowNum() As System.Int32
    Get
      RowNum = m_rowNum
    End Get
    Set(ByVal Value As System.Int32)
      m_rowNum = Value
    End Set
  End Property

  Public Property Value() As System.String
    Get
      Value = m_value
    End Get
    Set(ByVal Value As System.String)
      m_value = Value
    End Set
  End Property

  Public Property Type() As System.String
    Get
      Type = m_type
    End Get
    Set(ByVal Value As System.String)
      m_type = Value
    End Set
  End Property

  Friend Property Stub() As ObbeRix.LegacyObjectSetupItem
    Get
      Dim loItem As New ObbeRix.LegacyObjectSetupItem

      With loItem
        ' Reads go through the properties, which return these same fields.
        .LegacyObjectID = LegacyObjectID
        .RowNum = RowNum
        .Value = Value
        .Type = Type
      End With ' loItem

      Stub = loItem
    End Get
    Set(ByVal Value As ObbeRix.LegacyObjectSetupItem)
      With Value
        LegacyObjectID = .LegacyObjectID
        RowNum = .RowNum
        ' Me is required here because inside this setter Value names the incoming stub, not the
        ' property.
        Me.Value = .Value
        Type = .Type
      End With ' Value
    End Set
  End Property

  Public Overrides Function ToString() As String
    ' Lists show the setup value itself; an item with no value yields Nothing.
    Return Value
  End Function

  Public Sub New()

  End Sub
End Class
