Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.ServiceModel.Web
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' Calls the started service over HTTP as ../shared/NOTES.md says an operation is called under
''' Mono: a POST whose query carries every key of the operation's UriTemplate, and whose body is
''' the data-contract XML of a byte array holding a JSON object.
''' </summary>
Public Module Service
    Public ReadOnly Url As String = If(Environment.GetEnvironmentVariable("SERVICE_URL"), "http://127.0.0.1:8471/IGFSSmartService.svc")
    Public ReadOnly MailDir As String = If(Environment.GetEnvironmentVariable("MAIL_DIR"), "../.run/mail")
    Public ReadOnly SqlLog As String = If(Environment.GetEnvironmentVariable("SQL_LOG"), "../.run/sqlserver.log")
    ' The admin credentials of the local deployment (src/Web.config, README).
    Public Const AdminUser As String = "mobileadmin"
    Public Const AdminPassword As String = "LocalAdmin2026"
    Public Const Fund As String = "MFS"
    ' src/, the application root, beside the folder of the tests' build.
    Public ReadOnly SourceDir As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "src"))

    Public Function Enc(ByVal text As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(text))
    End Function

    ''' <summary>
    ''' The admin and device fields that every operation checks, then the given name and value
    ''' pairs, which replace a default of the same name.
    ''' </summary>
    Public Function Fields(ByVal ParamArray pairs() As String) As Dictionary(Of String, String)
        Dim f As New Dictionary(Of String, String) From {
            {"Adminusername", AdminUser}, {"Adminpassword", AdminPassword}, {"IMEI", "359881234567890"},
            {"OS", "Android"}, {"APKVer", "2.0"}, {"Fund", Fund}}
        For i = 0 To pairs.Length - 1 Step 2
            f(pairs(i)) = pairs(i + 1)
        Next
        Return f
    End Function

    ''' <summary>
    ''' Sends the fields in the body, each value base64 of its UTF-8 text (Token as it is), and
    ''' answers the operation's JSON.
    ''' </summary>
    Public Function Post(ByVal operation As String, ByVal fields As IDictionary(Of String, String)) As JObject
        Dim json As New JObject
        For Each field In fields
            json(field.Key) = If(field.Key = "Token", field.Value, Enc(field.Value))
        Next
        Return PostBody(operation, json.ToString())
    End Function

    ''' <summary>
    ''' Sends the body as it is and answers the operation's JSON.
    ''' </summary>
    Public Function PostBody(ByVal operation As String, ByVal body As String) As JObject
        Return Parse(Send(operation, Query(operation, Nothing), body))
    End Function

    ''' <summary>
    ''' Sends the fields as the typed query values of SYVELIN_Login and GetForgotUsername.
    ''' </summary>
    Public Function PostTyped(ByVal operation As String, ByVal fields As IDictionary(Of String, String)) As JObject
        Return Parse(Send(operation, Query(operation, fields), "{}"))
    End Function

    Public Function Send(ByVal operation As String, ByVal query As String, ByVal body As String) As String
        Using client As New WebClient
            client.Headers(HttpRequestHeader.ContentType) = "application/xml"
            Dim xml = "<base64Binary xmlns=""http://schemas.microsoft.com/2003/10/Serialization/"">" & Enc(body) & "</base64Binary>"
            Return client.UploadString(Url & "/" & operation & "?" & query, xml)
        End Using
    End Function

    ''' <summary>
    ''' The operation answers a JSON string that holds the JSON object.
    ''' </summary>
    Public Function Parse(ByVal answer As String) As JObject
        Return JObject.Parse(JToken.Parse(answer).Value(Of String)())
    End Function

    ' Error_Code of the first table: Dtinformation, or Table where GetData leaves the tables unnamed.
    Public Function ErrorCode(ByVal result As JObject) As String
        Return CType(result.Properties().First().Value(0), JObject).GetValue("Error_Code", StringComparison.OrdinalIgnoreCase).ToString()
    End Function

    ''' <summary>
    ''' The values of one column of the data table, the second table whatever its name.
    ''' </summary>
    Public Function Column(ByVal result As JObject, ByVal name As String) As List(Of String)
        Return CType(result.Properties().ElementAt(1).Value, JArray).Select(Function(row) row(name).ToString()).ToList()
    End Function

    ''' <summary>
    ''' Every key of the operation's UriTemplate. A typed value is base64, URL-encoded twice: Mono
    ''' unescapes the query once and cuts each pair at every "=", so base64 padding must arrive as
    ''' %3D, which Decode unescapes. Any other key gets a value of its parameter's type.
    ''' </summary>
    Private Function Query(ByVal operation As String, ByVal typed As IDictionary(Of String, String)) As String
        Dim method = GetType(LorveRix.IGFSSmartService).GetMethod(operation)
        Dim template = method.GetCustomAttribute(Of WebInvokeAttribute)().UriTemplate
        Dim types = method.GetParameters().ToDictionary(Function(p) p.Name, Function(p) p.ParameterType, StringComparer.OrdinalIgnoreCase)
        Dim pairs As New List(Of String)
        For Each m As Match In Regex.Matches(template, "([^?&]+)=\{(\w+)\}")
            Dim name = m.Groups(2).Value
            Dim value As String
            If typed IsNot Nothing AndAlso typed.ContainsKey(name) Then
                value = If(name = "Token", typed(name), Uri.EscapeDataString(Uri.EscapeDataString(Enc(typed(name)))))
            ElseIf types(name) Is GetType(Date) Then
                value = "2026-01-01"
            ElseIf types(name) Is GetType(String) OrElse types(name) Is GetType(Char) Then
                value = "x"
            Else
                value = "0"
            End If
            pairs.Add(m.Groups(1).Value & "=" & value)
        Next
        Return String.Join("&", pairs)
    End Function

    ''' <summary>
    ''' The text of the mail in the Maildir that went to the address and holds the given text.
    ''' </summary>
    Public Function MailTo(ByVal address As String, ByVal containing As String) As String
        For attempt = 1 To 50
            Dim newDir = Path.Combine(MailDir, "new")
            If Directory.Exists(newDir) Then
                For Each file In Directory.GetFiles(newDir)
                    Dim text = System.IO.File.ReadAllText(file)
                    If text.Contains("X-RcptTo: " & address) AndAlso text.Contains(containing) Then Return text
                Next
            End If
            Thread.Sleep(200)
        Next
        Return Nothing
    End Function
End Module
