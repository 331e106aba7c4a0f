''' <summary>
''' Holds search options as public fields and converts them to and from a NorteVo.NodeSearchCriteria
''' through the Stub property. Reading Stub copies the fields into a new criteria object, and
''' assigning Stub copies the criteria's values back into the fields. CrossProject takes part in
''' neither direction.
''' </summary>
<CLSCompliant(True)> _
Public Class KNSearchSetting
    '===========================================================================================
    '提供查询数据
    '===========================================================================================
    ''' <summary>
    ''' 默认查询字符串
    ''' </summary>
    Public StringSought As String
    ''' <summary>
    ''' 全字匹配
    ''' </summary>
    Public WholeWord As Boolean
    ''' <summary>
    ''' 区分大小写
    ''' </summary>
    Public MatchCase As Boolean
    ''' <summary>
    ''' 是否通栏
    ''' </summary>
    Public CrossProject As Boolean
    ''' <summary>
    ''' 查询字符串匹配的地方
    ''' </summary>
    Public SearchPlace As String
    ''' <summary>
    ''' 知识库ID
    ''' </summary>
    Public ProjectID As String
    Public SearchCPMs As Boolean
    Public IncludeSubprojects As Boolean
    Public Property Stub() As NorteVo.NodeSearchCriteria
        Get
            ' Each read builds a fresh object, so edits to the returned criteria do not reach
            ' these fields unless it is assigned back through the setter.
            Dim criteria As New NorteVo.NodeSearchCriteria
            With criteria
                .caseSensitive = MatchCase
                .includeSubprojects = IncludeSubprojects
                ' Always True on read, and the setter never reads it back, so this class cannot
                ' turn it off.
                .searchCTNs = True
                .knowledgeStoreID = ProjectID
                .searchCPMs = SearchCPMs
                .text = StringSought
                .whereToSearch = SearchPlace
                .wholeWord = WholeWord
            End With
            Return criteria
        End Get
        Set(ByVal value As NorteVo.NodeSearchCriteria)
            ' Assigning Nothing is ignored and leaves every field unchanged.
            If value IsNot Nothing Then
                With value
                    MatchCase = .caseSensitive
                    ProjectID = .knowledgeStoreID
                    SearchCPMs = .searchCPMs
                    StringSought = .text
                    SearchPlace = .whereToSearch
                    WholeWord = .wholeWord
                    IncludeSubprojects = .includeSubprojects
                End With
            End If
        End Set
    End Property
End Class
