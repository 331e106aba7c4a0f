' Holds module-wide state: a resource manager for localized strings that is created on first use,
' plus shared user and node-cache references.
Imports WelriLia
Module PublicVars

    Public g_resourceManager As WelriLia.VTolerantResourceManager = Nothing

    Public Function GetLocalizedString(in_name As String) As String
        ' The culture is applied only when the manager is created, so later changes to CultureCode
        ' are not picked up.
        If g_resourceManager Is Nothing Then
            g_resourceManager = New WelriLia.VTolerantResourceManager("KNAddinShared.ProjectResources", "KNAddinShared.ProjectResources", System.Reflection.Assembly.GetExecutingAssembly())
            g_resourceManager.SetCulture(DranoTo.KNSystem.CultureCode)
        End If
        Return g_resourceManager.GetString(in_name)
    End Function
    Public Users As DranoTo.KNUsers
    Public gNodeCache As DranoTo.KNNodeCache

End Module
