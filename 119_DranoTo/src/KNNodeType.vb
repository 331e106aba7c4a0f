' Models node types for the client. Each KNNodeType packs its primitive or group capabilities into
' one integer bit field, loads its icons from disk, and keeps the allowed status objects it
' resolves through Startup.g_statuses. KNNodeTypes is the cached collection: it loads every type
' from Startup.g_client when constructed, sorts them by display name, and sends add, remove and
' update to the server before changing the cache. KNNodeTypeAttribute and KNNodeTypeAttributes
' hold per-type default attributes with two flag bits, fetched lazily through DefaultParameters.
' Startup.g_client and Startup.g_statuses must be ready before a KNNodeTypes is built or a Stub is
' assigned.
Option Strict On

Imports System.IO

<CLSCompliant(True)> Public Class KNNodeType
	'predefine the view feature of a node type
	Private Const TYPE_CAD As Integer = 1
	Private Const TYPE_PARAMETER As Integer = 2
	Private Const TYPE_TEXT As Integer = 4
	Private Const TYPE_PARSE As Integer = 8
	Private Const TYPE_CONDITION As Integer = 16

	''' <summary>
	''' Group capability bits reuse the values 1 to 8 of the primitive bits, so a bit's meaning
	''' depends on whether TYPE_GROUP is set in the same feature value.
	''' </summary>
	Private Const TYPE_EXPAND As Integer = 1
	Private Const TYPE_UNGROUP As Integer = 2
	Private Const TYPE_RELEASE As Integer = 4
	Private Const TYPE_EDIT As Integer = 8

	''' <summary>
	''' TYPE_GROUP alone decides IsGroup and IsPrimitive.
	''' </summary>
	Private Const TYPE_GROUP As Integer = 128
	''' <summary>
	''' 395 is 256+128+8+2+1, so a component counts as a group, and its feature string lists expand,
	''' ungroup and edit; 645 is 512+128+4+1, so a common practice lists expand and release.
	''' </summary>
	Private Const TYPE_COMPONENT As Integer = 395
	Private Const TYPE_CP As Integer = 645
	Private Const PRIMITIVAE_FEATURE As Integer = 127

	'define the properties
    Public DisplayName As String
    Public ID As String


    ''' <summary>
    ''' One bit field holding every capability flag; the IsXxx, CanXxx, UseText, ParseText and
    ''' AllowCondition properties all read and write it.
    ''' </summary>
    Private m_feature As Integer
    Public Shape As Integer
    Private m_pictureName As String
    Private m_picture As Image
    Private m_blockPicture As Image
    ''' <summary>
    ''' Holds KNStatus objects, not IDs; entries added through AddAllowedStatus can be Nothing, so
    ''' each reader skips Nothing entries.
    ''' </summary>
    Private m_allowedStatus As ArrayList
    ''' <summary>
    ''' Stays True until a server NodeType is assigned through Stub.
    ''' </summary>
    Private m_isForViewerOnly As Boolean = true

	'default variables
	Private m_knDefaultParameters As KNNodeTypeAttributes

	'declare the server stub
    Friend Property Stub() As NorteVo.NodeType
        Get
            ' Builds a fresh server object from the current properties on each read; ID is not
            ' copied in either direction.
            Dim nt As New NorteVo.NodeType
            nt.allowedStatus = Me.AllowedStatus
            nt.feature = Me.Feature
            nt.name = Me.DisplayName
            nt.shape = Me.Shape
            nt.pictureName = Me.PictureName

            Return nt
        End Get
        Set(ByVal Value As NorteVo.NodeType)
            Dim nt As NorteVo.NodeType = Value
            ' AllowedStatus is resolved against Startup.g_statuses, and PictureName reloads the
            ' icon images, so assigning a stub also does that disk and lookup work.
            Me.AllowedStatus = nt.allowedStatus
            Me.Feature = CInt(nt.feature)
            Me.DisplayName = nt.name
            Me.Shape = CInt(nt.shape)
            Me.PictureName = nt.pictureName
            ' Marks the type as coming from the server, which IsForViewerOnly reports.
            m_isForViewerOnly = False
            nt = Nothing
        End Set
    End Property

	'parameter management

	Public Property DefaultParameters() As KNNodeTypeAttributes
		Get
			' Fetches the defaults from the server once, on first read; later reads reuse the
			' cached set until it is replaced through the setter.
			If m_knDefaultParameters Is Nothing Then
				m_knDefaultParameters = Startup.g_client.GetNodeTypeAttributes(Me.ID)
			End If
			Return m_knDefaultParameters
		End Get
		Set(ByVal Value As KNNodeTypeAttributes)
			m_knDefaultParameters = Value
		End Set
	End Property

	'retrieve the properties



    Public Property Feature() As Integer
        Get
            ' Raw bit field; interpret it through the flag properties, since low bits differ
            ' between groups and primitives.
            Feature = m_feature
        End Get
        Set(ByVal Value As Integer)
            m_feature = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds a readable summary: the localized type name, then the localized names of each set
    ''' capability, with ", " placed only between capabilities (the first one follows the type name
    ''' directly). For a component (395) the result is Component, CanExpand, CanUngroup and CanEdit
    ''' texts.
    ''' </summary>
    Public ReadOnly Property FeatureString() As String
        Get
            Dim actionCount As Integer = 0
            Dim out As String = ""
            ' Group types are named by exact feature match, so a group whose feature has extra or
            ' missing bits falls into the plain group name even if its capabilities look like a
            ' component's.
            If Me.IsGroup Then
                'it is a group node
                If Me.m_feature = TYPE_COMPONENT Then
                    out = Startup.GetLocalizedString("BlockType_Component")
                ElseIf Me.m_feature = TYPE_CP Then
                    out = Startup.GetLocalizedString("BlockType_CP")
                Else
                    out = Startup.GetLocalizedString("BlockType_Group")
                End If

                If Me.CanExpandGroup Then
                    actionCount += 1
                    out += Startup.GetLocalizedString("GroupFeature_CanExpand")
                End If
                If Me.CanUngroupGroup Then
                    If actionCount > 0 Then out += ", "
                    actionCount += 1
                    out += Startup.GetLocalizedString("GroupFeature_CanUngroup")
                End If
                If Me.CanReleaseGroup Then
                    If actionCount > 0 Then out += ", "
                    actionCount += 1
                    out += Startup.GetLocalizedString("GroupFeature_CanRelease")
                End If
                If Me.CanEditGroup Then
                    If actionCount > 0 Then out += ", "
                    actionCount += 1
                    out += Startup.GetLocalizedString("GroupFeature_CanEdit")
                End If
            Else
                'a primitive
                out = Startup.GetLocalizedString("BlockType_Block")
                If Me.IsCAD Then
                    actionCount += 1
                    out += Startup.GetLocalizedString("BlockFeature_CAD")
                End If
                If CanInputParameter Then
                    If actionCount > 0 Then out += ", "
                    actionCount += 1
                    out += Startup.GetLocalizedString("BlockFeature_InputParameter")
                End If
                If UseText Then
                    If actionCount > 0 Then out += ", "
                    actionCount += 1
                    out += Startup.GetLocalizedString("BlockFeature_UseText")
                End If
                If ParseText Then
                    If actionCount > 0 Then out += ", "
                    actionCount += 1
                    out += Startup.GetLocalizedString("BlockFeature_ParseText")
                End If
                If AllowCondition Then
                    If actionCount > 0 Then out += ", "
                    actionCount += 1
                    out += Startup.GetLocalizedString("BlockFeature_AllowCondition")
                End If
            End If
            Return out
        End Get
    End Property

    Public Property PictureName() As String
        Get
            PictureName = m_pictureName
        End Get
        Set(ByVal Value As String)
            ' Nothing is ignored and leaves the current name and images untouched.
            If Not (Value Is Nothing) Then
                m_picturename = Value
                Try
                    Dim dir As String = KNSystem.GetEvsatorPath()
                    ' If the name is empty or the icon folder is missing, the previous images are
                    ' kept as they are.
                    If Me.m_pictureName <> "" And Directory.Exists(dir) Then

                        ' Disposes the old image before loading the new one so the file handle and
                        ' bitmap memory are released.
                        If Not (m_picture Is Nothing) Then m_picture.Dispose()
                        m_picture = Nothing
                        ' Looks for the list icon in a fixed order: "<name>.png", then
                        ' "g.<name>.png", then the shared constraint.png, else no image.
                        If File.Exists(dir & "\icons\NodeType\" & Value & ".png") Then
                            m_picture = Image.FromFile(dir & "\icons\NodeType\" & Value & ".png")
                        ElseIf File.Exists(dir & "\icons\NodeType\g." & Value & ".png") Then
                            m_picture = Image.FromFile(dir & "\icons\NodeType\g." & Value & ".png")
                        ElseIf File.Exists(dir & "\icons\NodeType\constraint.png") Then
                            m_picture = Image.FromFile(dir & "\icons\NodeType\constraint.png")
                        Else
                            m_picture = Nothing
                        End If

                        If Not (m_blockPicture Is Nothing) Then m_blockPicture.Dispose()
                        m_blockPicture = Nothing
                        ' Looks for the block icon in the same way: "b.<name>.png", then
                        ' "block.<name>.png", then b.constraint.png.
                        If File.Exists(dir & "\icons\NodeType\b." & Value & ".png") Then
                            m_blockPicture = Image.FromFile(dir & "\icons\NodeType\b." & Value & ".png")
                        ElseIf System.IO.File.Exists(dir & "\icons\NodeType\block." & Value & ".png") Then
                            m_blockPicture = Image.FromFile(dir & "\icons\NodeType\block." & Value & ".png")
                        ElseIf File.Exists(dir & "\icons\NodeType\b.constraint.png") Then
                            m_blockPicture = Image.FromFile(dir & "\icons\NodeType\b.constraint.png")
                        Else
                            m_blockPicture = Nothing
                        End If

                        If Not (m_blockPicture Is Nothing) Then
                            DirectCast(m_blockPicture, System.Drawing.Bitmap).MakeTransparent(Color.FromArgb(0, 0, 128, 128))
                        End If
                    End If

                Catch ex As Exception

                End Try
            End If
        End Set
    End Property

    Public Property AllowedStatus() As String
        Get
            Dim status As KNStatus
            AllowedStatus = ""
            ' Joins the IDs of the resolved statuses with "|", skipping Nothing entries; for
            ' statuses with IDs A and B the result is "A|B".
            For Each status In m_allowedStatus
                If Not (status Is Nothing) Then
                    If AllowedStatus = "" Then
                        AllowedStatus = status.ID
                    Else
                        AllowedStatus = AllowedStatus & "|" & status.ID
                    End If
                End If
            Next status
        End Get
        Set(ByVal Value As String)
            Dim strStatus() As String
            ' Splits the "|" separated IDs and adds only those that Startup.g_statuses can
            ' resolve; for "A|X" with X unknown the list ends up holding only A. The old list is
            ' cleared first, so unknown IDs are simply dropped.
            strStatus = Split(Value, "|")
            Try
                Dim i As Integer
                m_allowedStatus.Clear()
                For i = 0 To UBound(strStatus)
                    If Not (Startup.g_statuses.GetStatus(strStatus(i)) Is Nothing) Then
                        m_allowedStatus.Add(Startup.g_statuses.GetStatus(strStatus(i)))
                    End If
                Next i
            Catch ex As Exception

            End Try
        End Set
    End Property

    Public ReadOnly Property AllowedStatusList() As ArrayList
        Get
            ' Returns the live list, so callers that change it change this type's allowed statuses
            ' directly.
            Return m_allowedStatus
        End Get
    End Property

    'manage the view support variables
    Public Property IsCommonPractice() As Boolean
        Get
            Return (Me.m_feature = TYPE_CP)
        End Get
        Set(ByVal value As Boolean)
            ' Overwrites the whole feature value, dropping any other capability bits; False resets
            ' it to 0, which makes the type a primitive with no capabilities.
            If value Then
                Me.m_feature = TYPE_CP
            Else
                Me.m_feature = 0
            End If
        End Set
    End Property
    Public Property IsGroup() As Boolean
        Get
            ' Defined as the negation of IsPrimitive, so it depends only on the TYPE_GROUP bit.
            Return Not IsPrimitive()
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                m_feature = m_feature Or TYPE_GROUP
            Else
                m_feature = m_feature And Not TYPE_GROUP
            End If
        End Set
    End Property

    'to support primitive feature: 
    Public Property IsCAD() As Boolean
        Get
            ' The getter ignores the TYPE_CAD bit and reports False whatever the setter stored.
            Return False
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                m_feature = m_feature Or TYPE_CAD
            Else
                m_feature = m_feature And Not TYPE_CAD
            End If
        End Set
    End Property

	Public Property IsComponent() As Boolean
		Get
			' Matches the whole feature value, so a component that gains or loses any bit no
			' longer counts as one.
			Return (Me.m_feature = TYPE_COMPONENT)
		End Get
		Set(ByVal value As Boolean)
			If value Then
				' Like IsCommonPractice, this replaces every bit rather than adding one.
				Me.m_feature = TYPE_COMPONENT
			Else
				Me.m_feature = 0
			End If
		End Set
	End Property

    Public Property CanInputParameter() As Boolean
        Get
            ' Reports True only on primitives, because on groups the same bit means ungroup.
            Return (IsPrimitive() And ((m_feature And TYPE_PARAMETER) = TYPE_PARAMETER))
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                m_feature = m_feature Or TYPE_PARAMETER
            Else
                m_feature = m_feature And Not TYPE_PARAMETER
            End If
        End Set
    End Property

    Public ReadOnly Property IsForViewerOnly() As Boolean
        Get
            ' True for types built locally, False once a server stub has been assigned.
            Return m_isForViewerOnly
        End Get
    End Property

	Public Property UseText() As Boolean
		Get
			Return (IsPrimitive() And ((m_feature And TYPE_TEXT) = TYPE_TEXT))
		End Get
		Set(ByVal Value As Boolean)
			If Value Then
				m_feature = m_feature Or TYPE_TEXT
			Else
				m_feature = m_feature And Not TYPE_TEXT
			End If
		End Set
	End Property
    Public Function IsPrimitive() As Boolean
        ' A feature value of 0 is a primitive with nothing enabled.
        Return (m_feature And TYPE_GROUP) = 0
    End Function
    Public Property ParseText() As Boolean
        Get
            Return (IsPrimitive() And ((m_feature And TYPE_PARSE) = TYPE_PARSE))
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                m_feature = m_feature Or TYPE_PARSE
            Else
                m_feature = m_feature And Not TYPE_PARSE
            End If
        End Set
    End Property

    Public Property AllowCondition() As Boolean
        Get
            Return (IsPrimitive() And ((m_feature And TYPE_CONDITION) = TYPE_CONDITION))
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                m_feature = m_feature Or TYPE_CONDITION
            Else
                m_feature = m_feature And Not TYPE_CONDITION
            End If
        End Set
    End Property


    'to support group support
    Public Property CanExpandGroup() As Boolean
        Get
            ' Each group capability getter requires the group bit as well as its own bit.
            Return (IsGroup And ((m_feature And TYPE_EXPAND) = TYPE_EXPAND))
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                ' Setting a group capability also sets TYPE_GROUP, turning a primitive into a
                ' group.
                m_feature = m_feature Or TYPE_EXPAND Or TYPE_GROUP
            Else
                ' VB gives Not higher precedence than And, and And higher than Or, so this clears
                ' the expand bit and still sets TYPE_GROUP; clearing a capability therefore also
                ' marks the type as a group.
                m_feature = m_feature And Not TYPE_EXPAND Or TYPE_GROUP
            End If
        End Set
    End Property
    Public Property CanUngroupGroup() As Boolean
        Get
            Return (IsGroup And ((m_feature And TYPE_UNGROUP) = TYPE_UNGROUP))
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                m_feature = m_feature Or TYPE_UNGROUP Or TYPE_GROUP
            Else
                m_feature = m_feature And Not TYPE_UNGROUP Or TYPE_GROUP
            End If
        End Set
    End Property
    Public Property CanReleaseGroup() As Boolean
        Get
            Return (IsGroup And ((m_feature And TYPE_RELEASE) = TYPE_RELEASE))
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                m_feature = m_feature Or TYPE_RELEASE Or TYPE_GROUP
            Else
                m_feature = m_feature And Not TYPE_RELEASE Or TYPE_GROUP
            End If

        End Set
    End Property

    Public Property CanEditGroup() As Boolean
        Get
            Return (IsGroup And ((m_feature And TYPE_EDIT) = TYPE_EDIT))
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                m_feature = m_feature Or TYPE_EDIT Or TYPE_GROUP
            Else
                m_feature = m_feature And Not TYPE_EDIT Or TYPE_GROUP
            End If
        End Set
    End Property

    Public Property Picture() As Image
        Get
            Picture = m_picture
        End Get
        Set(ByVal Value As Image)
            m_picture = Value
        End Set
    End Property

    Public Property BlockPicture() As Image
        Get
            BlockPicture = m_blockPicture
        End Get
        Set(ByVal Value As Image)
            m_blockPicture = Value
        End Set
    End Property

	'manage the type-status relationship
	Public Sub AddAllowedStatus(ByVal in_statusId As String)
		' Adds whatever the lookup returns, including Nothing for an unknown ID; readers of the
		' list skip such entries.
		m_allowedStatus.Add(Startup.g_statuses.GetStatus(in_statusId))
	End Sub


	''' <summary>
	''' Creates the status list and clears the feature, so a new type is a primitive with no
	''' capabilities.
	''' </summary>
	Private Sub Class_Initialize_Renamed()
		m_allowedStatus = New ArrayList
		m_feature = 0
	End Sub

	Public Sub New()
		MyBase.New()
		Class_Initialize_Renamed()
    End Sub


	Public Function GetActions(ByVal in_eventType As String) As ArrayList
		' Actions are stored in the global action registry keyed by this type's ID, not on the
		' node type itself.
		Return Startup.g_actions.GetKeywordActions(Me.ID, in_eventType)
	End Function

	'this is the internal function used to avaoid the event generation
	Friend Sub AddAction(ByVal in_eventType As String, ByVal in_action As Action)
		' Writes to the global action registry directly for this type's ID.
		Startup.g_actions.AddActionForNodeType(Me.ID, in_eventType, in_action)
	End Sub

	'handle the support for status assignmnent
	Public Function IsStatusAllowed(ByVal in_status As String) As Boolean
		Dim objStatus As KNStatus
		' Linear search over the resolved statuses by ID, skipping Nothing entries.
		For Each objStatus In Me.m_allowedStatus
			If Not objStatus Is Nothing Then
				If objStatus.ID = in_status Then Return True
			End If
		Next
		Return False
	End Function

	Public Overrides Function toString() As String
		' Returning DisplayName lets list controls show the type by name.
		Return Me.DisplayName
	End Function

End Class


<CLSCompliant(True)> Public Class KNNodeTypeAttribute

	''' <summary>
	''' Attribute flag bits stored in m_flags.
	''' </summary>
	Private Enum FlagValues
		_Autonumber = 1
		_Readonly = 2
	End Enum
	Private m_ID As String
	Private m_nodeTypeId As String
	Private m_name As String
	Private m_value As String
	Private m_unit As String
	Private m_flags As Long


	Public Property attributeId() As String
		Get
			Return m_ID
		End Get
		Set(ByVal value As String)
			m_ID = value
		End Set
	End Property
	Public Property nodeTypeId() As String
		Get
			Return m_nodeTypeId
		End Get
		Set(ByVal value As String)
			m_nodeTypeId = value
		End Set
	End Property
	Public Property attributeName() As String
		Get
			Return m_name
		End Get
		Set(ByVal value As String)
			m_name = value
		End Set
	End Property
	Public Property attributeValue() As String
		Get
			Return m_value
		End Get
		Set(ByVal value As String)
			m_value = value
		End Set
	End Property
	Public Property unit() As String
		Get
			Return m_unit
		End Get
		Set(ByVal value As String)
			m_unit = value
		End Set
	End Property
	Public Property flags() As Long
		Get
			Return m_flags
		End Get
		Set(ByVal value As Long)
			m_flags = value
		End Set
	End Property

	Public Property autonumber() As Boolean
		Get
			' Autonumber implies read-only as these setters are written: turning autonumber on
			' also sets the read-only bit, and turning read-only off also clears autonumber. From
			' flags 0, setting autonumber gives 3.
			Return ((m_flags And FlagValues._Autonumber) = FlagValues._Autonumber)
		End Get
		Set(ByVal Value As Boolean)
			If Value Then
				m_flags = m_flags Or FlagValues._Autonumber Or FlagValues._Readonly
			Else
				m_flags = m_flags And Not FlagValues._Autonumber
			End If
		End Set
	End Property
	Public Property readonlyValue() As Boolean
		Get
			Return ((m_flags And FlagValues._Readonly) = FlagValues._Readonly)
		End Get
		Set(ByVal Value As Boolean)
			If Value Then
				m_flags = m_flags Or FlagValues._Readonly
			Else
				' Clears both bits at once, since an autonumbered value must stay read-only.
				m_flags = m_flags And Not (FlagValues._Readonly Or FlagValues._Autonumber)
			End If
		End Set
	End Property

	Friend Property Stub() As DranoTo.NorteVo.NodeTypeAttribute
		Get
			' Copies all six fields into a new server object on each read.
			Dim at As New DranoTo.NorteVo.NodeTypeAttribute
			at.attributeId = Me.attributeId()
			at.nodeTypeId = Me.nodeTypeId()
			at.attributeName = Me.attributeName()
			at.attributeValue = Me.attributeValue()
			at.unit = Me.unit
			at.flags = Me.flags

			Return at
		End Get
		Set(ByVal Value As DranoTo.NorteVo.NodeTypeAttribute)
			Dim at As DranoTo.NorteVo.NodeTypeAttribute = Value
			Me.attributeId = at.attributeId()
			Me.nodeTypeId = at.nodeTypeId()
			Me.attributeName = at.attributeName()
			Me.attributeValue = at.attributeValue()
			Me.unit = at.unit()
			Me.flags = at.flags
			at = Nothing
		End Set
	End Property


	''' <summary>
	''' Two attributes count as equal when their attributeId matches; name, value, unit and flags
	''' are not compared.
	''' </summary>
	Public Function Equals(ByVal in_object As Object) As Boolean
		If TypeOf in_object Is KNNodeTypeAttribute Then
			Return (DirectCast(in_object, KNNodeTypeAttribute).attributeId = Me.attributeId())
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Copies all six fields into a new instance, so edits to the clone do not affect this
	''' attribute.
	''' </summary>
	Public Function Clone() As KNNodeTypeAttribute
		Dim atClone As KNNodeTypeAttribute

		Dim at As KNNodeTypeAttribute = Me
		atClone = New KNNodeTypeAttribute()
		atClone.attributeId = at.attributeId
		atClone.nodeTypeId = at.nodeTypeId()
		atClone.attributeName = at.attributeName()
		atClone.attributeValue = at.attributeValue()
		atClone.unit = at.unit()
		atClone.flags = at.flags

		Return atClone
	End Function

End Class

<CLSCompliant(True)> Public Class KNNodeTypeAttributes
	Inherits System.Collections.CollectionBase


	Public Sub New()
		MyBase.New()

	End Sub

	Public Sub New(ByVal attributes() As KNNodeTypeAttribute)
		MyBase.New()
		Dim att As KNNodeTypeAttribute
		For Each att In attributes
			Me.List.Add(att)
		Next
	End Sub


	''' <summary>
	''' Returns Nothing instead of throwing when the index is out of range.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal index As Integer) As KNNodeTypeAttribute
		Get
			Try
				Return DirectCast(List(index), KNNodeTypeAttribute)
			Catch ex As Exception
				Return Nothing
			End Try
		End Get
	End Property

	''' <summary>
	''' Linear search by attributeId; returns the first match or Nothing.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal in_ID As String) As KNNodeTypeAttribute
		Get
			Dim objItm As KNNodeTypeAttribute
			For Each objItm In Me
				If objItm.attributeId = in_ID Then
					Return objItm
				End If
			Next
			Return Nothing
		End Get
	End Property

	Public Sub Remove(ByVal para As KNNodeTypeAttribute)
		' CollectionBase throws ArgumentException when the exact instance is not in the list; the
		' fallback then removes the entry that has the same attributeId.
		Try
			List.Remove(para)
		Catch ex As Exception

			Dim tempPara As KNNodeTypeAttribute = Me.Item(para.attributeId)
			If Not tempPara Is Nothing Then
				List.Remove(tempPara)
			End If
		End Try
	End Sub

	Private Sub RemoveChild(ByVal Child As KNNodeTypeAttribute)
		List.Remove(Child)
	End Sub

	Public Function GetByName(ByVal in_name As String) As KNNodeTypeAttribute
		Dim att As KNNodeTypeAttribute
		For Each att In Me
			If att.attributeName = in_name Then
				Return att
			End If
		Next
		Return Nothing
	End Function


	'methods
	'Checking
	Public Function EqualsTo(ByVal in_paras As KNNodeTypeAttributes) As Boolean
		' Equal only when the counts match and each attribute here has an entry in in_paras with
		' the same attributeId, name, value, flags and unit.
		If Me.Count <> in_paras.Count Then Return False
		Dim att As KNNodeTypeAttribute
		Dim attIn As KNNodeTypeAttribute
		For Each att In Me
			attIn = in_paras.Item(att.attributeId)
			If attIn Is Nothing Then Return False
			If (att.attributeName <> attIn.attributeName) Or (att.attributeValue <> attIn.attributeValue) _
			Or att.flags() <> attIn.flags Or att.unit <> attIn.unit Then Return False

		Next
		Return True
	End Function

	''' <summary>
	''' The new collection holds the same attribute instances, so editing an attribute through
	''' either collection shows in both.
	''' </summary>
	Public Function Clone() As KNNodeTypeAttributes
		Dim ats As New KNNodeTypeAttributes
		Dim att As KNNodeTypeAttribute
		For Each att In Me
			ats.Add(att)
		Next
		Return ats
	End Function
	Public Function Add(ByVal in_para As KNNodeTypeAttribute) As Integer
		Return List.Add(in_para)
	End Function

	Public Function IndexOf(ByVal in_para As KNNodeTypeAttribute) As Integer
		Dim i As Integer
		For i = 0 To Me.Count - 1
			' Matches by attributeId rather than by reference; returns -1 when absent.
			If in_para.attributeId = Me(i).attributeId Then Return i
		Next
		Return -1
	End Function
End Class

Class NodeTypeNameComparer
	Implements IComparer

	Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
		Dim lhs As KNNodeType = DirectCast(x, KNNodeType)
		Dim rhs As KNNodeType = DirectCast(y, KNNodeType)

		' Compares display names case-insensitively using the current culture; Reload uses it to
		' sort the cache.
		Return (New CaseInsensitiveComparer()).Compare(lhs.DisplayName, rhs.DisplayName)
	End Function
End Class


Public Class KNNodeTypes
    Inherits System.Collections.CollectionBase

    Private myComparer As New NodeTypeNameComparer


    Default Public ReadOnly Property Item(ByVal index As Integer) As KNNodeType
        Get
            Return DirectCast(List(index), KNNodeType)
        End Get
    End Property

    ''' <summary>
    ''' Never returns Nothing: when no cached type has the ID, it builds a new placeholder that is
    ''' not added to the list. The placeholder has the localized undefined name, the unassigned ID
    ''' and the feature 12, plus the condition and parameter bits, which comes to 30: a primitive
    ''' with text, parse, condition and parameter input.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal in_id As String) As KNNodeType
        Get
            Dim objType As KNNodeType
            For Each objType In Me
                If objType.ID = in_id Then
                    Return objType
                End If
            Next
            objType = New KNNodeType
            objType.Feature = 12
            objType.AllowCondition = True
            objType.CanInputParameter = True
            objType.Shape = 31
            objType.DisplayName = Startup.GetLocalizedString("strUndefined")
            objType.ID = KNSystem.UnassignedDBID
            Return objType
        End Get
    End Property

    Public Function GetNodeType(ByVal in_id As String) As KNNodeType
        Dim objType As KNNodeType = Nothing
        ' Returns Nothing only for a Nothing ID; any other unknown ID yields the placeholder.
        If Not (in_id Is Nothing) Then objType = Me.Item(in_id)
        Return objType
    End Function

    Public Function GetNodeTypeByName(ByVal in_name As String) As KNNodeType
        Dim objType As KNNodeType
        For Each objType In Me
            ' Exact, case-sensitive match on DisplayName; returns the first match.
            If objType.DisplayName = in_name Then
                Return objType
            End If
        Next
        Return Nothing
    End Function

    Public Function Add(ByVal in_nodeType As KNNodeType, Optional ByVal local As Boolean = False) As KNNodeType
        ' Because Item never returns Nothing, a missing type is recognized by the placeholder's
        ' localized undefined name.
        Dim ntype As KNNodeType = Me.Item(in_nodeType.ID)
        If Not local Then
            If ntype Is Nothing OrElse ntype.DisplayName = Startup.GetLocalizedString("strUndefined") Then
                ' In server mode the type is created through the server, and the type the server
                ' returns is cached and returned; if the server returns Nothing, nothing is cached
                ' and Nothing is returned.
                ntype = Startup.g_client.AddNodeType(in_nodeType.Stub)
                If Not ntype Is Nothing Then List.Add(ntype)
            End If
        Else
            If ntype Is Nothing OrElse ntype.DisplayName = Startup.GetLocalizedString("strUndefined") Then
                ' In local mode the given instance itself is cached without any server call.
                List.Add(in_nodeType)
                ntype = in_nodeType
            End If
        End If
        ' When the ID is already cached under a real name, the existing entry is returned and
        ' nothing is added.
        Return ntype
    End Function

    Public Function Remove(ByVal in_nodeTypeId As String) As Boolean
        ' Any error makes the function return without raising, and it then returns False unless
        ' Remove was already set to True.
        On Error Resume Next
        Remove = False
        Dim objType As KNNodeType = Me.Item(in_nodeTypeId)
        If Not objType Is Nothing Then
            ' The cache changes only when the server confirms the removal.
            If Startup.g_client.RemoveNodeType(in_nodeTypeId) Then
                List.Remove(objType)
                Remove = True
            End If
        End If
    End Function

    Public Function Update(ByVal in_nodeType As KNNodeType) As Boolean
        ' On success the cached entry is swapped for the given instance, which goes to the end of
        ' the list, so name order holds only until the next Reload. It returns False when the
        ' server refuses.
        If Startup.g_client.UpdateNodeType(in_nodeType) Then
            Update = True
            Dim objType As KNNodeType = Me.Item(in_nodeType.ID)
            If Not objType Is Nothing Then
                List.Remove(objType)
                List.Add(in_nodeType)
            End If
        End If
    End Function

    Public Function IsUsed(ByVal in_nodeTypeId As String) As Boolean
        Return Startup.g_client.IsNodeTypeUsed(in_nodeTypeId)
    End Function

    Public Function HasParameters(ByVal in_nodeTypeId As String) As Boolean
        Return Startup.g_client.NodeTypeHasParamaters(in_nodeTypeId)
    End Function
    Public Function GetNodeTypeAttributes(ByVal in_nodeTypeId As String) As KNNodeTypeAttributes
        ' With errors suppressed, a failed fetch returns Nothing.
        On Error Resume Next
        Return Startup.g_client.GetNodeTypeAttributes(in_nodeTypeId)
    End Function

    Public Function UpdateNodeTypeAttributes(ByVal in_nodeTypeAttributes As KNNodeTypeAttributes) As KNNodeTypeAttributes
        Return Startup.g_client.UpdateNodeTypeAttributes(in_nodeTypeAttributes)
    End Function
    Public Function RemoveNodeTypeAttributes(ByVal in_nodeTypeAttributes As KNNodeTypeAttributes) As Object
        On Error Resume Next
        Startup.g_client.RemoveNodeTypeAttributes(in_nodeTypeAttributes)
    End Function

    Public Sub Reload()
        ' Clears the cache before fetching; if the server call throws, the exception leaves the
        ' cache empty.
        List.Clear()

        Dim types() As KNNodeType

        types = Startup.g_client.GetNodeTypes()
        Try

            If Not (types Is Nothing) Then
                Dim i As Integer
                For i = LBound(types) To UBound(types)
                    List.Add(types(i))
                Next i
            End If
        Catch ex As Exception

        End Try

        ' Sorts case-insensitively by display name, so index order follows names after each
        ' reload.
        InnerList.Sort(myComparer)
    End Sub

    Public Sub New()
        MyBase.New()

        ' Constructing the collection fetches from the server immediately, so Startup.g_client
        ' must already be set up.
        Reload()
    End Sub
End Class

''' <summary>Feature values of a node type that the code names.</summary>
Public Enum KNNodeTypeFeature
    ''' <summary>No feature: a type that allows nothing (the placeholder for an unknown type).</summary>
    NoAccess = 0
End Enum
