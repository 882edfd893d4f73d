' SOAP client for a remote account-statement service whose single operation,
' Print_AccountStatement, returns a statement as a byte array. The constructor takes the endpoint
' address from application settings. The shadowed Url and UseDefaultCredentials properties share
' the useDefaultCredentialsSetExplicitly flag. Through it, default credentials switched on
' automatically for a localhost endpoint are switched off again when the address moves elsewhere,
' unless a caller chose them. Synchronous calls go through Invoke. Asynchronous calls go through
' InvokeAsync with a cached callback that raises Print_AccountStatementCompleted, whose event args
' expose the returned bytes.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace GFSUATAcStatement
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2053.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="AccountStatementServiceSoap", [Namespace]:="http://tempuri.org/AcstWebService/AccountStatementService")>  _
    Partial Public Class AccountStatementService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created on the first asynchronous call and reused by every later one.
        ''' </summary>
        Private Print_AccountStatementOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were switched on automatically for a local
        ''' endpoint. While it stays false, the Url setter may switch them off again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.Url = Global.LorveRix.My.MySettings.Default.LorveRix_GFSUATAcStatement_AccountStatementService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Credentials are cleared only on a move from a local to a non-local address with
                ' no explicit caller choice. For example, localhost:8080 to a remote host clears
                ' them, while remote to remote leaves them as they are. Writing MyBase directly
                ' keeps the flag unset.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Recording the choice stops the Url setter from overriding what the caller set.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event Print_AccountStatementCompleted As Print_AccountStatementCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/AcstWebService/AccountStatementService/Print_AccountStatement", RequestNamespace:="http://tempuri.org/AcstWebService/AccountStatementService", ResponseNamespace:="http://tempuri.org/AcstWebService/AccountStatementService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Print_AccountStatement(ByVal Fund As String, ByVal RefNo As Double, ByVal ToDate As String, ByVal StmtFrom As Integer, ByVal UserName As String, ByVal Branch As String, ByVal StrBranchConfirm As String, ByVal LogoFlag As Boolean, ByVal LicTermFlag As Boolean, ByVal LanguageType As Integer, ByVal DetailFlag As Boolean, ByVal pwd As String, ByVal Scheme As String, ByVal Plan As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' The argument order must match the web method's parameter order. The first result
            ' element holds the response already decoded from base64 into bytes.
            Dim results() As Object = Me.Invoke("Print_AccountStatement", New Object() {Fund, RefNo, ToDate, StmtFrom, UserName, Branch, StrBranchConfirm, LogoFlag, LicTermFlag, LanguageType, DetailFlag, pwd, Scheme, Plan})
            Return CType(results(0),Byte())
        End Function
        
        Public Overloads Sub Print_AccountStatementAsync(ByVal Fund As String, ByVal RefNo As Double, ByVal ToDate As String, ByVal StmtFrom As Integer, ByVal UserName As String, ByVal Branch As String, ByVal StrBranchConfirm As String, ByVal LogoFlag As Boolean, ByVal LicTermFlag As Boolean, ByVal LanguageType As Integer, ByVal DetailFlag As Boolean, ByVal pwd As String, ByVal Scheme As String, ByVal Plan As String)
            ' With no userState, this call cannot be told apart from other pending calls when
            ' cancelling or handling completion.
            Me.Print_AccountStatementAsync(Fund, RefNo, ToDate, StmtFrom, UserName, Branch, StrBranchConfirm, LogoFlag, LicTermFlag, LanguageType, DetailFlag, pwd, Scheme, Plan, Nothing)
        End Sub
        
        Public Overloads Sub Print_AccountStatementAsync(ByVal Fund As String, ByVal RefNo As Double, ByVal ToDate As String, ByVal StmtFrom As Integer, ByVal UserName As String, ByVal Branch As String, ByVal StrBranchConfirm As String, ByVal LogoFlag As Boolean, ByVal LicTermFlag As Boolean, ByVal LanguageType As Integer, ByVal DetailFlag As Boolean, ByVal pwd As String, ByVal Scheme As String, ByVal Plan As String, ByVal userState As Object)
            If (Me.Print_AccountStatementOperationCompleted Is Nothing) Then
                Me.Print_AccountStatementOperationCompleted = AddressOf Me.OnPrint_AccountStatementOperationCompleted
            End If
            ' The userState travels with the call into the completed event and is the key that
            ' CancelAsync uses.
            Me.InvokeAsync("Print_AccountStatement", New Object() {Fund, RefNo, ToDate, StmtFrom, UserName, Branch, StrBranchConfirm, LogoFlag, LicTermFlag, LanguageType, DetailFlag, pwd, Scheme, Plan}, Me.Print_AccountStatementOperationCompleted, userState)
        End Sub
        
        Private Sub OnPrint_AccountStatementOperationCompleted(ByVal arg As Object)
            ' With no handler attached, the completion, including any error, is silently dropped.
            If (Not (Me.Print_AccountStatementCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent Print_AccountStatementCompleted(Me, New Print_AccountStatementCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2053.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class Print_AccountStatementCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The raw response array; only its first element is ever read.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Byte()
            Get
                ' Throws instead of returning when the call failed or was cancelled, so check
                ' Error and Cancelled first to avoid the exception.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Byte())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Handlers receive the proxy as sender and read Result only after checking the completion
    ''' state.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2053.0")>  _
    Public Delegate Sub Print_AccountStatementCompletedEventHandler(ByVal sender As Object, ByVal e As Print_AccountStatementCompletedEventArgs)
    
End Namespace
