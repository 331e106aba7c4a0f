''' <summary>
''' Keeps the application linkers known to the client, each bound to a legacy object type of type
''' "Linker" held by g_client. The constructor runs LoadLinkers, which reads the client's legacy
''' types and passes each linker type to AddApplicationLinker. That method either rebinds an
''' existing linker with the same class name or creates one by probing the assemblies in the Linkers
''' folder through CreateApplicationObj. Add(name, className) first registers a new type with the
''' client and then follows the same path. Lookups are linear scans by class name or linker name
''' that return the first match or Nothing.
''' </summary>
Public Class ApplicationLinkers
    Inherits System.Collections.CollectionBase


    Public ReadOnly Property ItemByClassName(ByVal in_className As String) As ApplicationLinker
        Get
            Dim appLinker As ApplicationLinker

            For Each appLinker In Me
                ' Returns the first linker whose class name equals the argument, and Nothing when
                ' none matches or the collection is empty.
                If (appLinker.GetClassName() = in_className) Then
                    Return appLinker
                End If
            Next

            Return Nothing
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As ApplicationLinker
        Get
            Return CType(List.Item(index), ApplicationLinker)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal in_name As String) As ApplicationLinker
        Get
            Dim appLinker As ApplicationLinker

            For Each appLinker In Me
                ' Matches on the linker name rather than the class name; the first match wins.
                If (appLinker.GetLinkerName() = in_name) Then
                    Return appLinker
                End If
            Next

            Return Nothing
        End Get
    End Property

    Public Function GetApplicationLinker(ByVal in_legacyType As KNLegacyObjectType) As ApplicationLinker
        Dim appLinker As ApplicationLinker

        For Each appLinker In Me
            If (appLinker.GetClassName() = in_legacyType.ClassName) Then
                Return appLinker
            End If
        Next

        Return Nothing
    End Function

    Public Function GetApplicationLinkerByName(ByVal in_name As String) As ApplicationLinker
        Return Me.Item(in_name)
    End Function

    Public Function GetLegacyTypeForLinker(ByVal in_linkerName As String) As KNLegacyObjectType
        Dim legacyType As KNLegacyObjectType
        legacyType = g_client.GetLegacyObjectType("Linker", in_linkerName)
        Return legacyType
    End Function

    ''' <summary>
    ''' Registers a new "Linker" legacy type with the client and binds the returned record to a
    ''' linker. When the client returns Nothing, the function reaches its end without a Return and
    ''' yields False. True does not mean a new entry: AddApplicationLinker may rebind an existing
    ''' linker of that class, or find no assembly that defines it.
    ''' </summary>
    Public Function Add(ByRef in_name As String, ByRef in_className As String) As Boolean
        Dim legObjType As New KNLegacyObjectType()
        legObjType.ClassName = in_className
        legObjType.Type = "Linker"
        legObjType.Name = in_name
        legObjType.OriginalType = "COM"
        legObjType.DocumentID = "1"

        legObjType = g_client.AddLegacyObjectType(legObjType)
        If Not legObjType Is Nothing Then
            AddApplicationLinker(legObjType)
            Return True
        End If

    End Function

    Public Function Add(ByVal linker As ApplicationLinker) As Boolean
        ' There is no duplicate check here, unlike the path through AddApplicationLinker.
        List.Add(linker)
        Return True
    End Function

    Public Sub New()
        LoadLinkers()
    End Sub

    Public Sub LoadLinkers()
        Try
            ' Any exception stops loading without an error, and linkers added before it stay.
            ' Construction therefore still succeeds, possibly with an empty collection.
            Dim legObjArr() As KNLegacyObjectType = g_client.GetLegacyObjectTypes()
            If legObjArr Is Nothing Then
                Exit Sub
            End If

            For i As Integer = 0 To UBound(legObjArr)
                If "Linker" = legObjArr(i).Type Then
                    AddApplicationLinker(legObjArr(i))
                End If
            Next
        Catch ex As Exception
            'Oh, just return
        End Try

    End Sub

    Private Sub AddApplicationLinker(ByVal in_type As KNLegacyObjectType)
        On Error Resume Next
        Dim linker As ApplicationLinker
        ' Deduplicates by class name, so calling LoadLinkers again refreshes the bound types
        ' instead of adding copies.
        linker = Me.ItemByClassName(in_type.ClassName)
        If Not linker Is Nothing Then
            linker.SetLegacyObjectType(in_type)
            Exit Sub
        End If

        linker = CreateApplicationObj(in_type.ClassName)
        If linker Is Nothing Then
            ' CreateApplicationObj returned nothing.
            Exit Sub
        End If

        linker.SetLegacyObjectType(in_type)
        List.Add(linker)
    End Sub


    ''' <summary>
    ''' Tries every file in the Linkers folder as an assembly and asks it for an instance of the
    ''' named type. A file that lacks the type yields Nothing. A file that is not an assembly, or
    ''' whose type does not convert to ApplicationLinker, throws; the exception is caught and the
    ''' search moves on. The first hit wins, and with none the function returns Nothing.
    ''' </summary>
    Public Function CreateApplicationObj(in_className As String) As ApplicationLinker
        Dim appLinker As ApplicationLinker
        Dim file As String

        ' Check the Linkers directory
        For Each file In System.IO.Directory.GetFiles(KNSystem.GetEvsatorPath & "\Linkers")
            Try
                appLinker = Reflection.Assembly.LoadFrom(file).CreateInstance(in_className)

                If Not (appLinker Is Nothing) Then
                    Return appLinker
                End If
            Catch ex As Exception
                ' Not found in this assembly.
            End Try

        Next


    End Function

End Class
