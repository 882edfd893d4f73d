Option Strict On
Option Explicit On


Namespace GFSUATAcStatement
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2053.0")>  _
    Public Delegate Sub Print_AccountStatementCompletedEventHandler(ByVal sender As Object, ByVal e As Print_AccountStatementCompletedEventArgs)
    
End Namespace
