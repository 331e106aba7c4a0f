' Holds registry key paths, relative to a hive, for the ProjectWise install and its components.
' Each component key is built at compile time by appending "\ProjectWise <component>" or a plain
' subkey to the root "SOFTWARE\Bentley\ProjectWise". For example, AAREG_KEY_LANGUAGES becomes
' "SOFTWARE\Bentley\ProjectWise\Localization\Languages". The module sits in the
' Bentley.ProjectWise.CommonConstants namespace, so its constants can be used without
' qualification wherever that namespace is imported.
Imports DranoTo
Imports System.Runtime.CompilerServices

Namespace Global.Bentley.ProjectWise.CommonConstants
Public Module PwConstants
    ''' <summary>
    ''' Same text as AAREG_KEY_PROJECTWISE, which is written again below as its own literal;
    ''' changing one does not change the other.
    ''' </summary>
    Public Const AAREG_KEY_PROJECTWISE_PATH As String = "SOFTWARE\Bentley\ProjectWise"
    Public Const AAREG_KEY_PROJECTWISE As String = "SOFTWARE\Bentley\ProjectWise"
    ''' <summary>
    ''' Const concatenation is done by the compiler, so every derived key follows the root as it
    ''' stands when compiled.
    ''' </summary>
    Public Const AAREG_KEY_NETWORK_CONFIG As String = AAREG_KEY_PROJECTWISE & "\NetworkConfig"
    Public Const AAREG_KEY_CUSTOM_MODULES As String = AAREG_KEY_PROJECTWISE & "\CustomModules"
    Public Const AAREG_KEY_INTEGRATIONS As String = AAREG_KEY_PROJECTWISE & "\Integrations"
    ''' <summary>
    ''' An alias of the root key, not a subkey of it.
    ''' </summary>
    Public Const AAREG_KEY_PROJECTWISE_PRODUCTS_BASE As String = AAREG_KEY_PROJECTWISE

    Public Const AAREG_KEY_LOCALIZATION As String = AAREG_KEY_PROJECTWISE & "\Localization"
    ''' <summary>
    ''' Two levels below the root, built on AAREG_KEY_LOCALIZATION.
    ''' </summary>
    Public Const AAREG_KEY_LANGUAGES As String = AAREG_KEY_LOCALIZATION & "\Languages"

    Public Const AAREG_KEY_CORE As String = AAREG_KEY_PROJECTWISE & "\ProjectWise Core"

    Public Const AAREG_KEY_WINCLIENT As String = AAREG_KEY_PROJECTWISE & "\ProjectWise Explorer"

    Public Const AAREG_KEY_ADMIN As String = AAREG_KEY_PROJECTWISE & "\ProjectWise Administrator"

    Public Const AAREG_KEY_INTEGR As String = AAREG_KEY_PROJECTWISE & "\ProjectWise iDesktop Integration"

    Public Const AAREG_KEY_SERVER As String = AAREG_KEY_PROJECTWISE & "\ProjectWise Server"

    Public Const AAREG_KEY_SHARED As String = AAREG_KEY_PROJECTWISE & "\ProjectWise Shared Components"

    Public Const AAREG_KEY_PROJECTWISE_INTEGRATION_SERVER As String = AAREG_KEY_PROJECTWISE & "\ProjectWise Integration Server"

    Public Const AAREG_KEY_SPATIAL_ADMINISTRATOR As String = AAREG_KEY_PROJECTWISE & "\ProjectWise Spatial Administrator"

    Public Const AAREG_KEY_PREREQUISITE_RUNTIMES As String = AAREG_KEY_PROJECTWISE & "\ProjectWise Prerequisite Runtimes"
    Public Const AAREG_KEY_USER_SYNCHRONIZATION_SERVICE As String = AAREG_KEY_PROJECTWISE & "\ProjectWise User Synchronization Service"
    Public Const AAREG_KEY_EXPLORER_SPATIAL_EXTENSION As String = AAREG_KEY_PROJECTWISE & "\ProjectWise Explorer Spatial Extension"

    Public Const AAREG_KEY_PROJECTWISE_GATEWAY_SERVICE As String = AAREG_KEY_PROJECTWISE & "\ProjectWise Gateway Service"

    Public Const AAREG_KEY_PROJECTWISE_CACHING_SERVER As String = AAREG_KEY_PROJECTWISE & "\ProjectWise Caching Server"

    Public Const AAREG_KEY_PROJECTWISE_DEPENDENCY_SERVICE As String = AAREG_KEY_PROJECTWISE & "\ProjectWise Dependency Service"

    Public Const AAREG_KEY_PROJECTWISE_DB_CHECK As String = AAREG_KEY_PROJECTWISE & "\ProjectWise Database Check Tool"

    ''' <summary>
    ''' A sibling of the root key, not a child: the value is a full literal and does not use
    ''' AAREG_KEY_PROJECTWISE.
    ''' </summary>
    Public Const AAREG_KEY_PROJECTWISE_INTERPLOT As String = "SOFTWARE\Bentley\ProjectWise InterPlot"

    Public Const AAREG_KEY_WEB_SERVICE_GATEWAY_PLUGIN As String = AAREG_KEY_PROJECTWISE & "\ProjectWise WebServiceGateway plugin"
End Module
End Namespace
