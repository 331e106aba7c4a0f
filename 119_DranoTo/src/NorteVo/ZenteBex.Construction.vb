' A SOAP client whose endpoint URL comes from application settings. A private flag records whether
' default credentials were set by the caller or switched on automatically for a local file-system
' endpoint, and the Url and UseDefaultCredentials properties read and update that flag.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NorteVo

    Partial Public Class ZenteBex
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New()
            MyBase.New
            Me.Url = Global.DranoTo.My.MySettings.Default.DranoTo_NorteVo_ZenteBex
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' The UseDefaultCredentials setter marks the choice as explicit, so the flag is
                ' reset to record it as automatic.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub

        Protected Overrides Function GetWebRequest(ByVal uri As System.Uri) As System.Net.WebRequest
            Dim request As System.Net.HttpWebRequest = CType(MyBase.GetWebRequest(uri),System.Net.HttpWebRequest)
            request.KeepAlive = true
            ' Each request uses HTTP/1.0 while still asking for a persistent connection; CType
            ' throws if the base request is not an HttpWebRequest.
            request.ProtocolVersion = System.Net.HttpVersion.Version10
            Return request
        End Function

        Public Overloads Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Clears credentials only when they were enabled automatically and the URL moves
                ' from a local file-system endpoint to a non-local one.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property

        Public Overloads Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Later Url changes then leave this value untouched.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property

    End Class

End Namespace
