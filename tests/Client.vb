Imports System.IO
Imports System.Runtime.CompilerServices
Imports boUIExt
Imports Microsoft.Data.Sqlite

''' <summary>A new company database with the add-on started, as the host starts it, and reads of its tables.</summary>
Public Module Client
    <ThreadStatic> Private DbPath As String

    Public Function Start() As Application
        DbPath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".db")
        Dim app = Application.Connect(DbPath)
        Q0010.AddOn.Start(app)
        Return app
    End Function

    <Extension>
    Public Function Open(app As Application, formType As String, ParamArray params As String()) As Form
        Dim cp As FormCreationParams = app.CreateObject(BoCreatableObjectType.cot_FormCreationParams)
        cp.FormType = formType
        For i = 0 To params.Length - 1 Step 2
            cp.Params.Add(params(i), params(i + 1))
        Next
        Return app.Forms.AddEx(cp)
    End Function

    ''' <summary>The form's records of a table whose first field is filled, fields joined by ":" and records by ",".</summary>
    Public Function Recs(f As Form, table As String, ParamArray fields As String()) As String
        Dim ds = f.DataSources.DBDataSources(table)
        Return String.Join(",", Enumerable.Range(0, ds.Size).Where(Function(i) ds.GetValue(fields(0), i) <> "").Select(Function(i) String.Join(":", fields.Select(Function(c) ds.GetValue(c, i)))))
    End Function

    ''' <summary>The matrix column's cells, joined by ",".</summary>
    Public Function Column(m As Matrix, col As String) As String
        Return String.Join(",", Enumerable.Range(1, m.VisualRowCount).Select(Function(r) m.GetValue(col, r)))
    End Function

    ''' <summary>The query's rows, their columns joined by ":" and the rows by ",".</summary>
    Public Function Rows(sql As String) As String
        Using db As New SqliteConnection("Data Source=" & DbPath)
            db.Open()
            Dim cmd = db.CreateCommand()
            cmd.CommandText = sql
            Dim result As New List(Of String)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    result.Add(String.Join(":", Enumerable.Range(0, r.FieldCount).Select(Function(i) Convert.ToString(r.GetValue(i)))))
                End While
            End Using
            Return String.Join(",", result)
        End Using
    End Function
End Module
