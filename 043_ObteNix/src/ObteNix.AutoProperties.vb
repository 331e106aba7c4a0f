' Declares, for one part of this partial class, a private diagram item field and three
' auto-implemented properties for the view name, orientation and background color.
Option Strict Off
Imports Lassalle.Flow
Imports DranoTo.KNDesignMapView
Imports DranoTo.KNObjects.clsDMPage
Imports DranoTo.DranoToLib

Partial Public Class ObteNix

#Region "Help Variables"
#Region "Variables - Objects"
    Private f As Lassalle.Flow.Item
#End Region
#Region "Variables - Primitives"

#End Region
#End Region
#Region "Events"
#End Region
#Region "Properties"
    Public Property View() As String

    Public Property Orientation() As enumOrientation

    ''' <summary>
    ''' Shadows hides the inherited BackColor, so code reaching the object through a base-class
    ''' reference still gets the base member, not this property.
    ''' </summary>
    Public Shadows Property BackColor() As System.Drawing.Color
#End Region
#Region "Constructor/Destructor"
#End Region
End Class
