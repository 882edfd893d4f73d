' Stand-in for the account-statement SOAP service (GFSUATAcStatement): not that service.
' Print_AccountStatement renders a one-page PDF statement from the inputs it gets and answers its
' bytes; scripts/start.sh hosts this folder as a second application of fastcgi-mono-server4.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Web.Services

<WebService(Namespace:="http://tempuri.org/AcstWebService/AccountStatementService")>
<WebServiceBinding(Name:="AccountStatementServiceSoap", ConformsTo:=WsiProfiles.BasicProfile1_1)>
Public Class AccountStatementService
    Inherits WebService

    <WebMethod()>
    Public Function Print_AccountStatement(ByVal Fund As String, ByVal RefNo As Double, ByVal ToDate As String, ByVal StmtFrom As Integer,
                                           ByVal UserName As String, ByVal Branch As String, ByVal StrBranchConfirm As String,
                                           ByVal LogoFlag As Boolean, ByVal LicTermFlag As Boolean, ByVal LanguageType As Integer,
                                           ByVal DetailFlag As Boolean, ByVal pwd As String, ByVal Scheme As String, ByVal Plan As String) As Byte()
        Dim lines As New List(Of String) From {
            "Fund: " & Fund,
            "Reference number: " & RefNo.ToString(CultureInfo.InvariantCulture),
            "Statement up to: " & ToDate,
            "Investor: " & UserName,
            "Scheme: " & Scheme & "    Plan: " & Plan}
        If Not String.IsNullOrEmpty(Branch) Then lines.Add("Branch: " & Branch)
        lines.Add("Printed " & Date.Now.ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture))
        Return Pdf("Account Statement", lines)
    End Function

    ' A one-page A4 PDF: the title, then a line of Helvetica text for each line.
    Private Shared Function Pdf(ByVal title As String, ByVal lines As IEnumerable(Of String)) As Byte()
        Dim text As New StringBuilder("BT /F1 18 Tf 56 770 Td (" & Escape(title) & ") Tj /F1 11 Tf")
        For Each line In lines
            text.Append(" 0 -22 Td (" & Escape(line) & ") Tj")
        Next
        text.Append(" ET")
        Dim objects = {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
            "<< /Length " & text.Length & " >>" & vbLf & "stream" & vbLf & text.ToString() & vbLf & "endstream"}
        Dim latin1 = Encoding.GetEncoding(28591)
        Dim output As New MemoryStream
        Dim write = Sub(s As String)
                        Dim bytes = latin1.GetBytes(s)
                        output.Write(bytes, 0, bytes.Length)
                    End Sub
        write("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Long)
        For i = 0 To objects.Length - 1
            offsets.Add(output.Position)
            write((i + 1) & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref = output.Position
        write("xref" & vbLf & "0 " & (objects.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each offset In offsets
            write(offset.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        write("trailer" & vbLf & "<< /Size " & (objects.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        Return output.ToArray()
    End Function

    Private Shared Function Escape(ByVal s As String) As String
        Return If(s, "").Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")
    End Function
End Class
