' Stand-in for the client's data sources (boUIExt) and the helper libraries boCore and boCI.EClient:
' DB data sources and UI data tables kept in memory over the SQLite company database.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace boUIExt

    ''' <summary>The records of a DB data source or the rows of a data table, as a matrix binds to them.</summary>
    Public MustInherit Class RecordSet
        Friend ReadOnly Names As New List(Of String)
        Friend ReadOnly Records As New List(Of Dictionary(Of String, String))
        Friend MustOverride Property Pos As Integer

        Friend ReadOnly Property Count As Integer
            Get
                Return Records.Count
            End Get
        End Property

        ''' <summary>The value in that record (at Pos where row is -1), "" past the last one.</summary>
        Public Function GetValue(name As String, Optional row As Integer = -1) As String
            If row < 0 Then row = Pos
            Dim v As String = Nothing
            If row < Records.Count Then Records(row).TryGetValue(name, v)
            ' Values come back as they were stored, so a number read through this stub keeps
            ' SQLite's text form (10 stays "10"). The client's DB data source returns numbers with
            ' fixed decimals, such as "10.000000".
            Return If(v, "")
        End Function

        Public Sub SetValue(name As String, row As Integer, value As String)
            If Not Names.Contains(name) Then Throw New ArgumentException("No field " & name)
            Records(If(row < 0, Pos, row))(name) = If(value, "")
        End Sub

        Public Sub SetValue(name As String, value As String)
            SetValue(name, -1, value)
        End Sub

        Friend Overridable Sub AddBlank(index As Integer)
            Records.Insert(index, New Dictionary(Of String, String))
        End Sub

        Friend Sub RemoveAt(index As Integer)
            Records.RemoveAt(index)
        End Sub
    End Class

    Public Class DBDataSource
        Inherits RecordSet
        Friend ReadOnly TableName As String
        Friend ReadOnly Defaults As New Dictionary(Of String, String)
        Private ReadOnly Types As New Dictionary(Of String, Type)
        Public Property Offset As Integer

        Friend Sub New(app As Application, table As String)
            TableName = table
            For Each r In app.Query("select name, dflt_value, type from pragma_table_info(@p0)", table).Rows
                Names.Add(r(0))
                Defaults(r(0)) = r(1).Trim("'"c)
                Types(r(0)) = If(r(2) = "INTEGER" OrElse r(2) = "REAL", GetType(Decimal), GetType(String))
            Next
        End Sub

        Friend Overrides Property Pos As Integer
            Get
                Return Offset
            End Get
            Set(v As Integer)
                Offset = v
            End Set
        End Property

        Public ReadOnly Property Size As Integer
            Get
                Return Records.Count
            End Get
        End Property

        ''' <summary>A blank record with the columns' defaults.</summary>
        Public Sub InsertRecord(index As Integer, Optional moveOffset As Boolean = True)
            AddBlank(index)
            If moveOffset Then Offset = index
        End Sub

        Friend Overrides Sub AddBlank(index As Integer)
            Records.Insert(index, New Dictionary(Of String, String)(Defaults))
        End Sub

        Public Sub RemoveRecord(index As Integer)
            RemoveAt(index)
        End Sub

        Public Sub Clear()
            Records.Clear()
            Offset = 0
        End Sub

        ''' <summary>DataTable.Select over the records, each field typed as its table declares it; strings in double quotes become literals; indices in record order.</summary>
        Public Function SelectRecords(filter As String) As Integer()
            Dim t As New System.Data.DataTable()
            Dim d As Decimal
            For Each c In Names
                t.Columns.Add(c, Types(c))
            Next
            For i = 0 To Count - 1
                Dim r = t.NewRow()
                For Each c In Names
                    If Types(c) Is GetType(String) Then
                        r(c) = GetValue(c, i)
                    ElseIf Decimal.TryParse(GetValue(c, i), NumberStyles.Number, CultureInfo.InvariantCulture, d) Then
                        r(c) = d
                    End If
                Next
                t.Rows.Add(r)
            Next
            filter = Regex.Replace(filter, """([^""]*)""", Function(m) "'" & m.Groups(1).Value.Replace("'", "''") & "'")
            Return t.Select(filter).Select(Function(r) t.Rows.IndexOf(r)).Order().ToArray()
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
    End Class

    ''' <summary>A UI data table: string cells; ExecuteQuery takes the columns and rows of a query on the company database.</summary>
    Public Class DataTable
        Inherits RecordSet
        Friend ReadOnly App As Application
        Public ReadOnly Property Rows As DataRows

        Friend Sub New(app As Application)
            Me.App = app
            Rows = New DataRows(Me)
        End Sub

        Friend Overrides Property Pos As Integer
            Get
                Return Rows.Offset
            End Get
            Set(v As Integer)
                Rows.Offset = v
            End Set
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Records.Count = 0
            End Get
        End Property

        Public Sub Clear()
            Records.Clear()
            Rows.Offset = 0
        End Sub

        Public Sub ExecuteQuery(sql As String)
            Dim result = App.Query(sql)
            Names.Clear()
            Names.AddRange(result.Columns)
            Clear()
            For Each r In result.Rows
                Records.Add(Names.Select(Function(c, i) (c, r(i))).ToDictionary(Function(p) p.c, Function(p) p.Item2))
            Next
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
                Return Table.Count
            End Get
        End Property

        Public Sub Add(Optional count As Integer = 1, Optional moveOffset As Boolean = True)
            For i = 1 To count
                Table.Records.Add(New Dictionary(Of String, String))
            Next
            If moveOffset Then Offset = Table.Count - 1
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
            Dim records As boUIExt.RecordSet = source
            Dim max = 0, v = 0
            For i = 0 To records.Count - 1
                If Integer.TryParse(records.GetValue(column, i), v) AndAlso v > max Then max = v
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
