' Stand-in for SQL Server and the registrar's stored procedures: the in-memory store, seeded from
' Seed.xml (one element per row, one child per column, every value text) and kept until the
' stand-in ends.
Imports System.Globalization

Public Module Store
    Public ReadOnly Data As New DataSet("Store")
    Public ReadOnly Lock As New Object
    Public ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture

    Public Sub Load(ByVal seedFile As String)
        Data.ReadXml(seedFile)
        For Each table As DataTable In Data.Tables
            Program.Log("seeded " & table.Rows.Count & " " & table.TableName)
        Next
    End Sub

    ''' <summary>
    ''' The rows of a table that match; a table the seed didn't name has none.
    ''' </summary>
    Public Function Rows(ByVal table As String, Optional ByVal match As Func(Of DataRow, Boolean) = Nothing) As List(Of DataRow)
        If Not Data.Tables.Contains(table) Then Return New List(Of DataRow)
        Return Data.Tables(table).Rows.Cast(Of DataRow)().Where(If(match, Function(r) True)).ToList()
    End Function

    ''' <summary>
    ''' Adds a row of name and value pairs, creating the table or a column where it is new.
    ''' </summary>
    Public Function Insert(ByVal table As String, ByVal ParamArray pairs() As Object) As DataRow
        If Not Data.Tables.Contains(table) Then Data.Tables.Add(table)
        Dim t = Data.Tables(table)
        Dim row = t.NewRow()
        For i = 0 To pairs.Length - 1 Step 2
            Dim column = CStr(pairs(i))
            If Not t.Columns.Contains(column) Then t.Columns.Add(column)
            row(column) = Text(pairs(i + 1))
        Next
        t.Rows.Add(row)
        Return row
    End Function

    ''' <summary>
    ''' One more than the highest number in the column, or first when the table has none.
    ''' </summary>
    Public Function NextNumber(ByVal table As String, ByVal column As String, ByVal first As Long) As Long
        Dim numbers = Rows(table).Select(Function(r) CLng(r(column)))
        Return If(numbers.Any(), numbers.Max() + 1, first)
    End Function

    Public Function Text(ByVal value As Object) As String
        If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd", Invariant)
        Return Convert.ToString(value, Invariant)
    End Function

    Public Function Number(ByVal value As Object) As Double
        Return Double.Parse(value.ToString(), Invariant)
    End Function

    Public Function Day(ByVal value As Object) As Date
        Return Date.ParseExact(value.ToString(), "yyyy-MM-dd", Invariant)
    End Function

    ''' <summary>
    ''' True when the text is the same, ignoring case and surrounding blanks.
    ''' </summary>
    Public Function Same(ByVal a As Object, ByVal b As Object) As Boolean
        Return String.Equals(Convert.ToString(a).Trim(), Convert.ToString(b).Trim(), StringComparison.OrdinalIgnoreCase)
    End Function
End Module

''' <summary>
''' The parameters of one procedure call, by name without the "@", ignoring case.
''' </summary>
Public Class Params
    Private ReadOnly values As Dictionary(Of String, Object)

    Public Sub New(ByVal values As Dictionary(Of String, Object))
        Me.values = values
    End Sub

    Public Function Has(ByVal name As String) As Boolean
        Return values.ContainsKey(name) AndAlso values(name) IsNot Nothing
    End Function

    ' The parameter's text, trimmed; "" when it is absent or NULL.
    Default Public ReadOnly Property Item(ByVal name As String) As String
        Get
            Return If(Has(name), Store.Text(values(name)).Trim(), "")
        End Get
    End Property

    Public Function Value(ByVal name As String) As Object
        Return If(Has(name), values(name), Nothing)
    End Function
End Class
