''' <summary>
''' Contract for a tag with custom commands, info text and a double-click action; KNTagInterface2
''' adds a Reference object and Clone.
''' </summary>
Public Interface KNTagInterface
    Function CustomCommands() As ArrayList
    Sub DoCommand(ByVal in_command As String)
    Function TagInfo() As String
    Sub OnDoubleClick()
End Interface

Public Interface KNTagInterface2
    Inherits KNTagInterface

    Property Reference As Object
    Function Clone() As KNTagInterface2
End Interface
