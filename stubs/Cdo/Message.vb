' Stand-in for CDO.Message, the COM mail object that GetData makes with CreateObject: not CDO.
' Under Mono CreateObject("CDO.Message") makes this class, found by its ProgId in the
' application's bin/. Send really sends, through System.Net.Mail, to the SMTP server and port that
' its configuration fields name.
Imports System.Net
Imports System.Net.Mail
Imports System.Runtime.InteropServices

<ProgId("CDO.Message")>
Public Class Message
    Private Const Schema As String = "http://schemas.microsoft.com/cdo/configuration/"
    Private ReadOnly attachments As New List(Of String)

    Public ReadOnly Property Configuration As New Configuration
    Public Property From As String
    Public Property [To] As String
    Public Property Subject As String
    Public Property HtmlBody As String

    Public Sub AddAttachment(ByVal path As String)
        attachments.Add(path)
    End Sub

    Public Sub Send()
        Dim fields = Configuration.Fields
        Using mail As New MailMessage(From, [To], Subject, HtmlBody) With {.IsBodyHtml = True}
            For Each path In attachments
                mail.Attachments.Add(New Attachment(path))
            Next
            Using client As New SmtpClient(CStr(fields(Schema & "smtpserver")), CInt(fields(Schema & "smtpserverport")))
                If CStr(fields(Schema & "smtpauthenticate")) = "1" Then
                    client.Credentials = New NetworkCredential(CStr(fields(Schema & "sendusername")), CStr(fields(Schema & "sendpassword")))
                End If
                client.Send(mail)
            End Using
        End Using
    End Sub
End Class

Public Class Configuration
    Public ReadOnly Property Fields As New Fields
End Class

' The configuration fields by their schema name; Update keeps what was set.
Public Class Fields
    Private ReadOnly values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Default Public Property Item(ByVal name As String) As Object
        Get
            Dim value As Object = Nothing
            values.TryGetValue(name, value)
            Return value
        End Get
        Set(ByVal value As Object)
            values(name) = value
        End Set
    End Property

    Public Sub Update()
    End Sub
End Class
