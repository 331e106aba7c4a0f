' Wraps a COM unit-conversion engine (ESSCOUNITLib.ESSUnit) that the constructor fills from data
' files under the folder from KNSystem.GetEvsatorPath plus "\Data\", along with a tab-separated
' synonym file. Once it is loaded, the category list, the per-category menu units and the synonym
' rows all answer lookups. Convert and GetInternalValue pass values through the engine and format
' the result as a string. The file also declares an icon-size enum, the SHFILEINFO layout and
' Win32 entry points used through platform invoke.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Text

Public Class KNUnits
    Private Const strUnitRef As String = "units.ref"
    Private Const strUnitCus As String = "units.cus"
    Private Const strInternalSys As String = "internal.sys"
    Private Const strBritishUni As String = "british.uni"
    Private Const strSIUni As String = "si.uni"
    Private Const strClassDescriptions As String = "unitdesc.enu"
    Private Const strUnitMenuSys As String = "unitmenu.sys"
    Private Const strSynonym As String = "synonym.txt"

    ''' <summary>
    ''' Created in Class_Initialize_Renamed; it stays Nothing if that constructor fails before it is
    ''' assigned.
    ''' </summary>
    Private m_ess As ESSCOUNITLib.ESSUnit
    ''' <summary>
    ''' One KNNameValue per engine class, in engine index order, with only Name set.
    ''' </summary>
    Private m_catergories As ArrayList
    ''' <summary>
    ''' Each element is an ArrayList for one synonym-file line, holding KNNameValue entries whose
    ''' Name is a listed synonym and whose Value is the line's first column.
    ''' </summary>
    Private m_synonyms As ArrayList
    ''' <summary>
    ''' Ends in "\Data\", so data file names are appended directly.
    ''' </summary>
    Private EvsatorPath As String

    Public ReadOnly Property Catergories() As ArrayList
        Get
            Catergories = m_catergories
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh list of KNNameValue, one per menu unit of the category, each with only Name
    ''' set. A Nothing category leaves classIndex at 0. Because of On Error Resume Next, an engine
    ''' failure gives an empty or partial list, never an exception.
    ''' </summary>
    Default Public ReadOnly Property Units(ByVal in_catergory As String) As ArrayList
        Get
            On Error Resume Next
            Dim unitIndex As Int64 = 0
            Dim unitCount As Int64 = 0
            Dim classIndex As Int64 = 0
            Units = New ArrayList
            If in_catergory IsNot Nothing Then
                classIndex = m_ess.ClassIndex(in_catergory)
            End If
            unitCount = m_ess.NumberOfUnitsInMenu(classIndex)
            ' A zero or negative count returns the empty list already created.
            If unitCount <= 0 Then
                Exit Property
            End If
            For unitIndex = 0 To unitCount - 1
                Dim unit As New KNNameValue
                unit.Name = m_ess.MenuUnit(classIndex, unitIndex)
                Units.Add(unit)
            Next
        End Get
    End Property

    ''' <summary>
    ''' Matches only on the first entry of each synonym row. For a line "ft&lt;TAB&gt;foot,feet",
    ''' Synonym("foot") returns that row, while Synonym("feet") finds no match and returns the
    ''' single pair (feet, feet).
    ''' </summary>
    Public ReadOnly Property Synonym(ByVal in_unit As String) As ArrayList
        Get
            Dim unit As ArrayList
            For Each unit In m_synonyms
                ' Late-bound member access; every row has at least one entry because VB Split
                ' always yields at least one element.
                If unit(0).Name = in_unit Then
                    Synonym = unit
                    Exit Property
                End If
            Next
            Dim newUnit As New ArrayList
            newUnit.Add(New KNNameValue(in_unit, in_unit))
            Synonym = newUnit
        End Get
    End Property

    ''' <summary>
    ''' Scans every category's menu units in order, and the first exact match gives the category
    ''' name; with no match the function returns Nothing.
    ''' </summary>
    Public Function GetUnitCatergory(ByVal in_unit As String) As String
        Dim catergory As KNNameValue
        For Each catergory In m_catergories
            Dim classIndex As Int64 = m_ess.ClassIndex(catergory.Name)
            Dim unitIndex As Int64
            For unitIndex = 0 To m_ess.NumberOfUnitsInMenu(classIndex) - 1
                If in_unit = m_ess.MenuUnit(classIndex, unitIndex) Then
                    GetUnitCatergory = catergory.Name
                    Exit Function
                End If
            Next
        Next
    End Function

    ''' <summary>
    ''' Returns the Value, meaning the first column of the synonym line, for the first entry whose
    ''' Name equals the argument, or "" when none does.
    ''' </summary>
    Public Function GetUnitBySynonym(ByVal in_synonym As String) As String
        Dim unitSynonyms As ArrayList
        GetUnitBySynonym = ""
        For Each unitSynonyms In m_synonyms
            Dim unit As KNNameValue
            For Each unit In unitSynonyms
                If unit.Name = in_synonym Then
                    GetUnitBySynonym = unit.Value
                    Exit Function
                End If
            Next
        Next
    End Function

    Public Function Convert(ByVal in_val As String, ByVal in_unit As String, ByVal in_newUnit As String, Optional ByVal in_format As String = "#.####") As String
        Try
            ' Val reads only the leading number, so "12abc" becomes 12 and non-numeric text
            ' becomes 0.
            Dim cv As Double = m_ess.Convert(Val(in_val), in_unit, in_newUnit, 0)
            Convert = cv.ToString(in_format)
            ' The "#.####" format renders 0 as an empty string, so 0 falls back to ToString and
            ' gives "0"; 2.54 stays "2.54".
            If String.IsNullOrEmpty(Convert) Then
                Convert = cv.ToString
            End If
        Catch ex As Exception
            ' Resets the VB Err object so an engine error is not seen by later Err checks; the
            ' caller gets "".
            Err.Clear()
            Convert = ""
        End Try
    End Function

    ''' <summary>
    ''' Finds the unit's category, asks the engine for that category's internal unit, and converts
    ''' using the default format. If anything throws, the result is Nothing.
    ''' </summary>
    Public Function GetInternalValue(ByVal in_val As String, ByVal in_unit As String) As String
        Try
            Dim catergory As String = GetUnitCatergory(in_unit)
            Dim internalUnit As String = m_ess.InternalUnits(catergory)
            GetInternalValue = Convert(in_val, in_unit, internalUnit)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Order matters: Initialise with the reference file comes first, then the internal system, the
    ''' British user system, class descriptions and unit menus, and only then are categories read
    ''' and synonyms loaded. Any exception shows the "ErrorLoadUnit" message with the path and
    ''' leaves whatever was loaded so far.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        ' Created before the Try, so Catergories never returns Nothing even when loading fails.
        m_catergories = New ArrayList
        Try
            EvsatorPath = KNSystem.GetEvsatorPath & "\Data\"
            m_ess = New ESSCOUNITLib.ESSUnit
            m_ess.Initialise(EvsatorPath & strUnitRef)
            m_ess.LoadInternalSystem(EvsatorPath & strInternalSys)
            m_ess.LoadUserSystem(EvsatorPath & strBritishUni, False)
            m_ess.LoadClassDescriptions(EvsatorPath & strClassDescriptions)
            m_ess.LoadUnitsMenus(EvsatorPath & strUnitMenuSys)
            Dim catergoryIndex As Integer
            For catergoryIndex = 0 To m_ess.NumberOfClasses - 1
                Dim catergory As New KNNameValue
                catergory.Name = m_ess.ClassName(catergoryIndex)
                m_catergories.Add(catergory)
            Next
            LoadSynonym()
        Catch ex As Exception
            Startup.KNMsgBox("ErrorLoadUnit", EvsatorPath)
        End Try
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Reads lines of the form "unit&lt;TAB&gt;syn1,syn2,..." into m_synonyms. Any file error, such
    ''' as a missing file, jumps to NoSynonym and keeps the rows read so far.
    ''' </summary>
    Private Sub LoadSynonym()
        m_synonyms = New ArrayList
        On Error GoTo NoSynonym
        ' Uses the fixed file number 1 for the VB file I/O calls below.
        FileOpen(1, EvsatorPath & strSynonym, OpenMode.Input)
        While Not EOF(1)
            Dim line As String = LineInput(1)
            Dim oneSynonym() As String = Split(line, vbTab)
            ' UBound = 1 means exactly two tab-separated fields; any other line is skipped.
            If UBound(oneSynonym) = 1 Then
                Dim units() As String = Split(oneSynonym(1), ",")
                Dim unitIndex As Integer
                Dim unitList As New ArrayList
                For unitIndex = 0 To UBound(units)
                    Dim unit As New KNNameValue
                    unit.Name = units(unitIndex)
                    unit.Value = oneSynonym(0)
                    unitList.Add(unit)
                Next
                m_synonyms.Add(unitList)
            End If
        End While
        FileClose(1)
        Exit Sub
NoSynonym:
        Err.Clear()
    End Sub
End Class

Friend Enum IconSize As Integer
    Small = 0
    Large = 1
End Enum

''' <summary>
''' Matches the shell's ANSI file-info layout, with 260- and 80-character buffers marshalled inline
''' so the structure can be passed ByRef.
''' </summary>
Friend Structure SHFILEINFO
    Dim hIcon As IntPtr
    Dim iIcon As Integer
    Dim dwAttributes As Integer
    <VBFixedString(260), MarshalAs(UnmanagedType.ByValTStr, sizeconst:=260)>
    Dim szDisplayName As String
    <VBFixedString(80), MarshalAs(UnmanagedType.ByValTStr, sizeconst:=80)>
    Dim szTypeName As String
End Structure

Friend Class NativeMethods


    ''' <summary>
    ''' Window handles and flags are declared as 32-bit Integer.
    ''' </summary>
    Friend Declare Function SetWindowPos Lib "user32" (ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    Friend Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    Friend Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer) As Integer
    ''' <summary>
    ''' ANSI entry point; it fills psfi, and the size argument is the byte size of SHFILEINFO.
    ''' </summary>
    Friend Declare Function SHGetFileInfo Lib "shell32" Alias "SHGetFileInfoA" (ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal ByValcbFileInfo As Integer, ByVal uFlags As Integer) As Integer

End Class
