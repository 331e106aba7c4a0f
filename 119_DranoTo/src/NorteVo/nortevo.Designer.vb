Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NorteVo
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addAccessEntryCompletedEventHandler(ByVal sender As Object, ByVal e As addAccessEntryCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addCPMNodeCompletedEventHandler(ByVal sender As Object, ByVal e As addCPMNodeCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addContainerCompletedEventHandler(ByVal sender As Object, ByVal e As addContainerCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addContainerTreeNodeCompletedEventHandler(ByVal sender As Object, ByVal e As addContainerTreeNodeCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addDesignMapAccessEntryCompletedEventHandler(ByVal sender As Object, ByVal e As addDesignMapAccessEntryCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addDesignMapCompletedEventHandler(ByVal sender As Object, ByVal e As addDesignMapCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addDesignMapLinkCompletedEventHandler(ByVal sender As Object, ByVal e As addDesignMapLinkCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addDesignMapNodeCompletedEventHandler(ByVal sender As Object, ByVal e As addDesignMapNodeCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addDocEditInfoCompletedEventHandler(ByVal sender As Object, ByVal e As addDocEditInfoCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addDocumentAttributeCompletedEventHandler(ByVal sender As Object, ByVal e As addDocumentAttributeCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addDocumentCompletedEventHandler(ByVal sender As Object, ByVal e As addDocumentCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addGroupCompletedEventHandler(ByVal sender As Object, ByVal e As addGroupCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addKeywordActionCompletedEventHandler(ByVal sender As Object, ByVal e As addKeywordActionCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addKnowledgeStoreCompletedEventHandler(ByVal sender As Object, ByVal e As addKnowledgeStoreCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addLegacyObjectTypeCompletedEventHandler(ByVal sender As Object, ByVal e As addLegacyObjectTypeCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addLinkActionCompletedEventHandler(ByVal sender As Object, ByVal e As addLinkActionCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addLinkTypeCompletedEventHandler(ByVal sender As Object, ByVal e As addLinkTypeCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addLogLinkCompletedEventHandler(ByVal sender As Object, ByVal e As addLogLinkCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addNodeCompletedEventHandler(ByVal sender As Object, ByVal e As addNodeCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addNodeRevisionCompletedEventHandler(ByVal sender As Object, ByVal e As addNodeRevisionCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addNodeRevisionsCompletedEventHandler(ByVal sender As Object, ByVal e As addNodeRevisionsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addNodeStatusCompletedEventHandler(ByVal sender As Object, ByVal e As addNodeStatusCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addNodeToViewCompletedEventHandler(ByVal sender As Object, ByVal e As addNodeToViewCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addNodeTypeCompletedEventHandler(ByVal sender As Object, ByVal e As addNodeTypeCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addParameterCompletedEventHandler(ByVal sender As Object, ByVal e As addParameterCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addRuleAssociationCompletedEventHandler(ByVal sender As Object, ByVal e As addRuleAssociationCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub addRuleCompletedEventHandler(ByVal sender As Object, ByVal e As addRuleCompletedEventArgs)
    
End Namespace
