' Links a whole file, picked by the user, as a single legacy object. GetSelectedObject asks for a
' file and splits its path into folder and name. It then loads the document through SetDocument
' and returns a new object that references the whole document. If such an object already exists,
' it returns Nothing instead and hands the existing object's linked nodes back through
' out_affectedNodes. The "WholeDocument" reference is written on new objects and also matched by
' the duplicate check, so the two strings must stay equal.
Imports DranoTo
Imports System.Windows.Forms

Public Class GeneralFileLinker
Inherits DranoTo.CoreApplicationLinkerBase
    Public Overrides Function GetBackgroundColor() As System.Drawing.Color
        Return Color.FromArgb(CType(255, System.Byte), CType(176, System.Byte), CType(255, System.Byte), CType(255, System.Byte))
    End Function
    Public Overrides Function GetClassName() As String
        Return "ApplicationLinker.GeneralFileLinker"
    End Function
    Public Overrides Function GetLinkerName() As String
        Return "GeneralFileLinker"
    End Function
    ''' <summary>
    ''' Returns Nothing if the dialog is cancelled, no document loads, or the file is already
    ''' linked; only the last case fills out_affectedNodes.
    ''' </summary>
    Public Overrides Function GetSelectedObject(ByVal in_parseText As Boolean, ByVal out_affectedNodes As System.Collections.ArrayList) As DranoTo.KNLegacyObject

        Dim result As DranoTo.KNLegacyObject
        Dim ofd As New OpenFileDialog


        ofd.ShowDialog()

        Dim selectedFile As String

        selectedFile = ofd.FileName

        If selectedFile = "" Then
            Return result
        End If

        Dim iCurrentPosition As Integer
        Dim dirName As String, fileName As String

        ' Splits at the last backslash, so "C:\docs\a.txt" gives dirName "C:\docs" and fileName
        ' "a.txt".
        iCurrentPosition = InStrRev(selectedFile, "\")

        dirName = Left(selectedFile, iCurrentPosition - 1)
        fileName = Mid(selectedFile, iCurrentPosition + 1)

        m_displayText = fileName

        SetDocument(dirName, fileName)

        If m_document Is Nothing Then
            Return result
        End If

        Dim legacyObjects() As KNLegacyObject = m_document.GetLegacyObjects()

        If AlreadyInKollabNet(out_affectedNodes, legacyObjects) Then
            Return Nothing
        End If

        Dim appLinkers As ApplicationLinkers = sys.GetApplicationLinkers()
        Dim legacyType As KNLegacyObjectType = appLinkers.GetLegacyTypeForLinker("GeneralFileLinker")
        Dim hyperlinkObject As New KNLegacyObject

        hyperlinkObject.Document = m_document
        hyperlinkObject.LegacyObjectType = legacyType
        hyperlinkObject.Reference = "WholeDocument"

        m_shortText = fileName

        Return hyperlinkObject
    End Function

    ''' <summary>
    ''' Empties the list first so it holds only this call's nodes, then returns True once any
    ''' whole-document object has linked nodes; an exception ends the scan and keeps the result
    ''' found so far.
    ''' </summary>
    Private Function AlreadyInKollabNet(ByVal out_affectedNode As System.Collections.ArrayList, ByVal legacyObjects() As KNLegacyObject) As Boolean

        Dim i As Integer

        While out_affectedNode.Count > 0
            out_affectedNode.RemoveAt(0)
        End While

        Try
            For i = LBound(legacyObjects) To UBound(legacyObjects)

                If legacyObjects(i).Reference = "WholeDocument" Then
                    AddNodes(legacyObjects(i).GetLinkedNodes(), out_affectedNode)
                    If out_affectedNode.Count > 0 Then
                        AlreadyInKollabNet = True
                    End If
                End If

            Next
        Catch excep As Exception

        End Try
    End Function


    Public Overrides Function IsDocumentOpen(ByVal in_document As DranoTo.KNDocument) As Boolean
        Return False
    End Function

End Class
