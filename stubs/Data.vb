' Stand-in for the client's data sources (boUIExt) and the helper libraries boCore and boCI.EClient:
' DB data sources and UI data tables kept in memory over the SQLite company database.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace boUIExt

    ''' <summary>Records of a DB data source or rows of a data table, as a matrix binds to them.</summary>
    Friend Interface IRecords
        ReadOnly Property Count As Integer
        Property Pos As Integer
        Function Cell(field As String, row As Integer) As String
        Sub SetCell(field As String, row As Integer, value As String)
        Sub AddBlank(index As Integer)
        Sub RemoveAt(index As Integer)
    End Interface

    Public Class DBDataSource
        Implements IRecords
        Friend ReadOnly TableName As String
        Friend ReadOnly Fields As New List(Of String)
        Friend ReadOnly Defaults As New Dictionary(Of String, String)
        Friend ReadOnly Records As New List(Of Dictionary(Of String, String))
        Public Property Offset As Integer

        Friend Sub New(app As Application, table As String)
            TableName = table
            For Each r In app.Query("select name, dflt_value from pragma_table_info(@p0)", table).Rows
                Fields.Add(r(0))
                Defaults(r(0)) = If(r(1) = "", "", r(1).Trim("'"c))
            Next
        End Sub

        Public ReadOnly Property Size As Integer
            Get
                Return Records.Count
            End Get
        End Property

        Public Function GetValue(field As String, Optional row As Integer = -1) As String
            If row < 0 Then row = Offset
            If row >= Records.Count Then Return ""
            Dim v As String = Nothing
            Records(row).TryGetValue(field, v)
            Return If(v, "")
        End Function

        Public Sub SetValue(field As String, row As Integer, value As String)
            If Not Fields.Contains(field) Then Throw New ArgumentException("No field " & field & " in " & TableName)
            Records(row)(field) = If(value, "")
        End Sub

        Public Sub SetValue(field As String, value As String)
            SetValue(field, Offset, value)
        End Sub

        Public Sub InsertRecord(index As Integer, Optional moveOffset As Boolean = True)
            Records.Insert(index, New Dictionary(Of String, String)(Defaults))
            If moveOffset Then Offset = index
        End Sub

        Public Sub RemoveRecord(index As Integer)
            Records.RemoveAt(index)
        End Sub

        Public Sub Clear()
            Records.Clear()
            Offset = 0
        End Sub

        Public Function SelectRecords(filter As String) As Integer()
            Return ApplyFilter(Fields, Records.Count, Function(f, i) GetValue(f, i), filter)
        End Function

        Public Function SelectRecord(filter As String) As Integer
            Dim found = SelectRecords(filter)
            Return If(found.Length > 0, found(0), -1)
        End Function

        Public Sub RemoveRecords(filter As String)
            For Each i In SelectRecords(filter).Reverse()
                Records.RemoveAt(i)
            Next
        End Sub

        ''' <summary>DataTable.Select over the records: a column whose values are all numbers (or empty) is numeric, and strings in double quotes become literals.</summary>
        Friend Shared Function ApplyFilter(cols As List(Of String), count As Integer, cell As Func(Of String, Integer, String), expr As String) As Integer()
            Dim t As New System.Data.DataTable()
            Dim d As Decimal
            For Each c In cols
                Dim numeric = Enumerable.Range(0, count).All(Function(i) cell(c, i) = "" OrElse Decimal.TryParse(cell(c, i), NumberStyles.Number, CultureInfo.InvariantCulture, d))
                t.Columns.Add(c, If(numeric, GetType(Decimal), GetType(String)))
            Next
            For i = 0 To count - 1
                Dim r = t.NewRow()
                For Each c In cols
                    If cell(c, i) <> "" Then r(c) = If(t.Columns(c).DataType Is GetType(Decimal), CObj(Decimal.Parse(cell(c, i), NumberStyles.Number, CultureInfo.InvariantCulture)), cell(c, i))
                Next
                t.Rows.Add(r)
            Next
            expr = Regex.Replace(expr, """([^""]*)""", Function(m) "'" & m.Groups(1).Value.Replace("'", "''") & "'")
            Return t.Select(expr).Select(Function(r) t.Rows.IndexOf(r)).ToArray()
        End Function

        Private ReadOnly Property Count As Integer Implements IRecords.Count
            Get
                Return Records.Count
            End Get
        End Property
        Private Property Pos As Integer Implements IRecords.Pos
            Get
                Return Offset
            End Get
            Set(v As Integer)
                Offset = v
            End Set
        End Property
        Private Function Cell(field As String, row As Integer) As String Implements IRecords.Cell
            Return GetValue(field, row)
        End Function
        Private Sub SetCell(field As String, row As Integer, value As String) Implements IRecords.SetCell
            SetValue(field, row, value)
        End Sub
        Private Sub AddBlank(index As Integer) Implements IRecords.AddBlank
            InsertRecord(index, False)
        End Sub
        Private Sub RemoveAt(index As Integer) Implements IRecords.RemoveAt
            RemoveRecord(index)
        End Sub
    End Class

    ''' <summary>A UI data table: string cells; ExecuteQuery takes the columns and rows of a query on the company database.</summary>
    Public Class DataTable
        Implements IRecords
        Friend ReadOnly App As Application
        Friend ReadOnly Columns As New List(Of String)
        Friend ReadOnly Data As New List(Of Dictionary(Of String, String))
        Public ReadOnly Property Rows As DataRows

        Friend Sub New(app As Application)
            Me.App = app
            Rows = New DataRows(Me)
        End Sub

        Public Function GetValue(column As String, Optional row As Integer = -1) As String
            If row < 0 Then row = Rows.Offset
            If row >= Data.Count Then Return ""
            Dim v As String = Nothing
            Data(row).TryGetValue(column, v)
            Return If(v, "")
        End Function

        Public Sub SetValue(column As String, row As Integer, value As String)
            If Not Columns.Contains(column) Then Throw New ArgumentException("No column " & column)
            Data(row)(column) = If(value, "")
        End Sub

        Public Sub SetValue(column As String, value As String)
            SetValue(column, Rows.Offset, value)
        End Sub

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Data.Count = 0
            End Get
        End Property

        Public Sub Clear()
            Data.Clear()
            Rows.Offset = 0
        End Sub

        Public Sub ExecuteQuery(sql As String)
            Dim result = App.Query(Regex.Replace(sql, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase))
            Columns.Clear()
            Columns.AddRange(result.Columns)
            Clear()
            For Each r In result.Rows
                Dim rec As New Dictionary(Of String, String)
                For c = 0 To r.Length - 1
                    rec(Columns(c)) = r(c)
                Next
                Data.Add(rec)
            Next
        End Sub

        Private ReadOnly Property Count As Integer Implements IRecords.Count
            Get
                Return Data.Count
            End Get
        End Property
        Private Property Pos As Integer Implements IRecords.Pos
            Get
                Return Rows.Offset
            End Get
            Set(v As Integer)
                Rows.Offset = v
            End Set
        End Property
        Private Function Cell(field As String, row As Integer) As String Implements IRecords.Cell
            Return GetValue(field, row)
        End Function
        Private Sub SetCell(field As String, row As Integer, value As String) Implements IRecords.SetCell
            SetValue(field, row, value)
        End Sub
        Private Sub AddBlank(index As Integer) Implements IRecords.AddBlank
            Data.Insert(index, New Dictionary(Of String, String))
        End Sub
        Private Sub RemoveAt(index As Integer) Implements IRecords.RemoveAt
            Data.RemoveAt(index)
        End Sub
    End Class

    Public Class DataRows
        Private ReadOnly Table As DataTable
        Public Property Offset As Integer

        Friend Sub New(table As DataTable)
            Me.Table = table
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Table.Data.Count
            End Get
        End Property

        Public Sub Add(Optional count As Integer = 1, Optional moveOffset As Boolean = True)
            For i = 1 To count
                Table.Data.Add(New Dictionary(Of String, String))
            Next
            If moveOffset Then Offset = Table.Data.Count - 1
        End Sub

        Public Sub Clear()
            Table.Clear()
        End Sub
    End Class

End Namespace

Namespace boCore
    Public NotInheritable Class Methods
        ''' <summary>The largest integer in the column, 0 where none parses.</summary>
        Public Shared Function GetMaxId(source As Object, column As String) As Integer
            Dim records As boUIExt.IRecords = source
            Dim max = 0, v = 0
            For i = 0 To records.Count - 1
                If Integer.TryParse(records.Cell(column, i), v) AndAlso v > max Then max = v
            Next
            Return max
        End Function
    End Class
End Namespace

Namespace boCI.EClient
    Public Module EClient
        Public Function GetMaxId(source As Object, column As String) As Integer
            Return boCore.Methods.GetMaxId(source, column)
        End Function

        ''' <summary>A number written without trailing zeros (1.500000 gives 1.5); anything else unchanged.</summary>
        Public Function GetStandardStr(value As String) As String
            Dim d As Decimal
            If Decimal.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, d) Then Return d.ToString("0.############################", CultureInfo.InvariantCulture)
            Return value
        End Function
    End Module
End Namespace
