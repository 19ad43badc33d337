' Stand-in for the client's forms and boUIExt's FormExt: a form built from its XML view, kept in memory,
' with its business object on the SQLite company database and the user actions that raise its events.
Namespace boUIExt

    ''' <summary>The base of the add-on's form classes: the client raises the form's events through it.</summary>
    Public Class FormExt
        Public Property MyForm As Form
        Public Property MyApplication As Application

        Public Event On_Form_Create(BeforeAction As Boolean, CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean)
        Public Event On_Form_Resize(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Public Event On_FormData_Load(pVal As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Public Event On_Form_SonClose(BeforeAction As Boolean, SonForm As Form, ByRef BubbleEvent As Boolean)
        Public Event On_Form_ModeChange(BeforeAction As Boolean, Mode As BoFormMode, ByRef BubbleEvent As Boolean)
        Public Event On_Form_PaneChange(BeforeAction As Boolean, PaneLevel As Integer, ByRef BubbleEvent As Boolean)

        Friend Function Fire(kind As String, before As Boolean, arg As Object) As Boolean
            Dim bubble = True
            Select Case kind
                Case "Create" : RaiseEvent On_Form_Create(before, arg, bubble)
                Case "Resize" : RaiseEvent On_Form_Resize(MyForm.UniqueID, New ItemEvent With {.BeforeAction = before, .FormUID = MyForm.UniqueID}, bubble)
                Case "DataLoad" : RaiseEvent On_FormData_Load(New BusinessObjectInfo With {.BeforeAction = before, .FormUID = MyForm.UniqueID}, bubble)
                Case "SonClose" : RaiseEvent On_Form_SonClose(before, arg, bubble)
                Case "ModeChange" : RaiseEvent On_Form_ModeChange(before, arg, bubble)
                Case "PaneChange" : RaiseEvent On_Form_PaneChange(before, arg, bubble)
            End Select
            Return bubble
        End Function

        Public Function GetItem(uid As String) As Item
            Return MyForm.Items(uid)
        End Function

        Public Function GetItemSpecific(uid As String) As Object
            Return MyForm.Items(uid).Specific
        End Function

        Public Function GetDBDataSource(table As String) As DBDataSource
            Return MyForm.DataSources.DBDataSources(table)
        End Function

        Public Function GetDataTable(uid As String) As DataTable
            Return MyForm.DataSources.DataTables(uid)
        End Function

        Public Sub SetStatusBarMessage(id As String, text As String, Optional args As Object = Nothing, Optional time As BoMessageTime = BoMessageTime.bmt_Short, Optional type As BoStatusBarMessageType = BoStatusBarMessageType.smt_Error)
            MyForm.SetStatusBarMessage(id, text, args, time, type)
        End Sub
    End Class

    Public Class DataSources
        Public ReadOnly Property DBDataSources As New Dictionary(Of String, DBDataSource)
        Public ReadOnly Property DataTables As New Dictionary(Of String, DataTable)
    End Class

    Public Class BusinessObject
        Private ReadOnly Form As Form

        Friend Sub New(form As Form)
            Me.Form = form
        End Sub

        ''' <summary>Loads the record with that key and its lines, in OK mode; a key not found changes nothing.</summary>
        Public Sub GetByKey(key As String)
            Form.Load(key)
        End Sub
    End Class

    Public Class ChooseFromLists
        Inherits Dictionary(Of String, ChooseFromList)

        ''' <summary>
        ''' Only the unique ID and the multi-selection flag are copied. ObjectType is dropped, so
        ''' the list has no Code until one is set, whereas the client builds the list for that
        ''' object type.
        ''' </summary>
        Public Overloads Function Add(params As ChooseFromListCreationParams) As ChooseFromList
            Dim cfl As New ChooseFromList With {.UniqueID = params.UniqueID, .MultiSelection = params.MultiSelection}
            Add(params.UniqueID, cfl)
            Return cfl
        End Function
    End Class

    Public Class Items
        Inherits Dictionary(Of String, Item)
        Private ReadOnly Form As Form

        Friend Sub New(form As Form)
            Me.Form = form
        End Sub

        ''' <summary>
        ''' The type argument is ignored here, and the item is always built as a button. The
        ''' client's Items.Add creates an item of the requested type.
        ''' </summary>
        Public Overloads Function Add(uid As String, type As BoFormItemTypes) As Item
            Dim it As New Item(Form, <item uid=<%= uid %> type="button"/>)
            Add(uid, it)
            Return it
        End Function
    End Class

    Public Class Form
        Private Shared Counter As Integer
        Friend ReadOnly App As Application
        Friend ReadOnly Exts As New List(Of FormExt)
        Private ReadOnly Creation As FormCreationParams
        Private ReadOnly HeaderTable, KeyColumn As String
        Private ReadOnly LinesTables As New List(Of String)
        Private CurrentMode As BoFormMode
        Private CurrentPane As Integer = 1
        Private Prepared As Boolean

        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property TypeEx As String
        Public ReadOnly Property Father As Form
        Public ReadOnly Property Items As Items
        Public ReadOnly Property DataSources As New DataSources
        Public ReadOnly Property ChooseFromLists As New ChooseFromLists
        Public ReadOnly Property BusinessObject As BusinessObject
        Public Property Width As Integer
        Public Property Height As Integer

        Friend Sub New(app As Application, params As FormCreationParams, father As Form)
            Me.App = app
            Creation = params
            Me.Father = father
            TypeEx = params.FormType
            Counter += 1
            UniqueID = If(params.UniqueID, "F_" & Counter)
            Items = New Items(Me)
            BusinessObject = New BusinessObject(Me)
            Dim view = app.View(TypeEx)
            Width = Val(view.@width)
            Height = Val(view.@height)
            Dim obj = view.<object>.FirstOrDefault()
            If obj IsNot Nothing Then
                HeaderTable = obj.@table
                KeyColumn = obj.@key
                If obj.@lines <> "" Then LinesTables.AddRange(obj.@lines.Split(","c))
            End If
            Dim tables = view.<source>.Select(Function(s) s.@table).ToList()
            If HeaderTable <> "" Then tables.InsertRange(0, LinesTables.Prepend(HeaderTable))
            For Each t In tables
                DataSources.DBDataSources(t) = New DBDataSource(app, t)
            Next
            For Each d In view.<dt>
                Dim dt As New DataTable(app)
                dt.Names.AddRange(If(d.@cols, "").Split(","c, StringSplitOptions.RemoveEmptyEntries))
                DataSources.DataTables(d.@uid) = dt
            Next
            For Each c In view.<cfl>
                Dim cfl As New ChooseFromList With {.UniqueID = c.@uid, .Code = c.@code, .MultiSelection = c.@multi = "1"}
                For Each f In c.<fill>
                    cfl.FillRelations.Add(New FillRelation With {.FieldName = f.@field, .Target = f.@to})
                Next
                ChooseFromLists.Add(cfl.UniqueID, cfl)
            Next
            For Each i In view.<item>
                Items.Add(i.@uid, New Item(Me, i))
            Next
            CurrentMode = If(view.@mode = "ok", BoFormMode.fm_OK_MODE, If(view.@mode = "find", BoFormMode.fm_FIND_MODE, BoFormMode.fm_ADD_MODE))
            ClearSources()
        End Sub

        Public ReadOnly Property Params As Params
            Get
                Return Creation.Params
            End Get
        End Property

        Friend Function Fire(kind As String, before As Boolean, Optional arg As Object = Nothing) As Boolean
            Dim bubble = True
            For Each e In Exts.ToList()
                bubble = e.Fire(kind, before, arg) AndAlso bubble
            Next
            Return bubble
        End Function

        Friend Sub Create()
            Dim classes As List(Of Type) = Nothing
            If App.Registry.TryGetValue(TypeEx, classes) Then
                For Each t In classes
                    Dim ext As FormExt = Activator.CreateInstance(t)
                    ext.MyForm = Me
                    ext.MyApplication = App
                    Exts.Add(ext)
                Next
            End If
            Prepared = False
            If Fire("Create", True, Creation) Then Fire("Create", False, Creation)
            ' The blank input rows, now that the form's code has named its auto-add columns.
            If Not Prepared Then LoadMatrices()
        End Sub

        Public Property Mode As BoFormMode
            Get
                Return CurrentMode
            End Get
            Set(value As BoFormMode)
                If Not Fire("ModeChange", True, value) Then Return
                CurrentMode = value
                If value = BoFormMode.fm_ADD_MODE OrElse value = BoFormMode.fm_FIND_MODE Then ClearSources()
                Fire("ModeChange", False, value)
            End Set
        End Property

        Public Property PaneLevel As Integer
            Get
                Return CurrentPane
            End Get
            Set(value As Integer)
                If Not Fire("PaneChange", True, value) Then Return
                CurrentPane = value
                Fire("PaneChange", False, value)
            End Set
        End Property

        Public Sub Freeze(freeze As Boolean)
        End Sub

        Public Sub SetStatusBarMessage(id As String, text As String, Optional args As Object = Nothing, Optional time As BoMessageTime = BoMessageTime.bmt_Short, Optional type As BoStatusBarMessageType = BoStatusBarMessageType.smt_Error)
            App.StatusBarMessage = text
        End Sub

        Public Function LinkSystemMenu(menuId As Integer) As MenuItem
            Return New MenuItem With {.UID = menuId.ToString()}
        End Function

        Friend ReadOnly Property Matrices As IEnumerable(Of Matrix)
            Get
                Return Items.Values.Select(Function(i) TryCast(i.Specific, Matrix)).Where(Function(m) m IsNot Nothing)
            End Get
        End Property

        ''' <summary>ADD: one new header record and one blank record per lines table; FIND: an empty header record.</summary>
        Private Sub ClearSources()
            For Each ds In DataSources.DBDataSources.Values
                ds.Clear()
                If CurrentMode = BoFormMode.fm_FIND_MODE Then
                    If ds.TableName = HeaderTable Then ds.Records.Add(New Dictionary(Of String, String))
                Else
                    ds.InsertRecord(0)
                End If
            Next
            LoadMatrices()
        End Sub

        ''' <summary>Matrices on DB data sources are loaded, and an auto-add one gets its blank input row.</summary>
        Private Sub LoadMatrices()
            Prepared = True
            For Each m In Matrices.Where(Function(x) TypeOf x.Source Is DBDataSource)
                m.LoadFromDataSource()
                If m.AutoAddColumn Is Nothing Then Continue For
                Dim last = m.VisualRowCount
                If last > 0 AndAlso m.GetValue(m.AutoAddColumn, last) = "" Then
                    If m.FireRow("RowAdd", True, last) Then m.FireRow("RowAdd", False, last)
                Else
                    m.AddRowEvents()
                End If
            Next
        End Sub

        Friend Sub Load(key As String)
            Dim head = App.Query("select * from [" & HeaderTable & "] where [" & KeyColumn & "] = @p0", key)
            If head.Rows.Count = 0 OrElse Not Fire("DataLoad", True) Then Return
            Fill(DataSources.DBDataSources(HeaderTable), head)
            For Each t In LinesTables
                Fill(DataSources.DBDataSources(t), App.Query("select * from [" & t & "] where Code = @p0 order by LineId", key))
            Next
            CurrentMode = BoFormMode.fm_OK_MODE
            LoadMatrices()
            Fire("DataLoad", False)
        End Sub

        Private Shared Sub Fill(ds As DBDataSource, result As QueryResult)
            ds.Clear()
            For Each r In result.Rows
                ds.Records.Add(result.Columns.Select(Function(c, i) (c, r(i))).ToDictionary(Function(p) p.c, Function(p) p.Item2))
            Next
            If ds.Size = 0 Then ds.InsertRecord(0)
        End Sub

        ''' <summary>The OK button: add, update or find.</summary>
        Private Function Save() As Boolean
            Dim head = DataSources.DBDataSources(HeaderTable)
            If CurrentMode = BoFormMode.fm_FIND_MODE Then
                Dim filled = head.Names.Where(Function(f) head.GetValue(f, 0) <> "").ToList()
                Dim found = App.Query("select [" & KeyColumn & "] from [" & HeaderTable & "] where 1 = 1" & String.Concat(filled.Select(Function(f, i) " and [" & f & "] = @p" & i)) & " limit 1",
                                      filled.Select(Function(f) CObj(head.GetValue(f, 0))).ToArray())
                If found.Rows.Count = 0 Then
                    App.StatusBarMessage = "No matching records found"
                    Return False
                End If
                Load(found.Rows(0)(0))
                Return True
            End If
            For Each m In Matrices.Where(Function(x) TypeOf x.Source Is DBDataSource)
                m.FlushToDataSource()
            Next
            Dim adding = CurrentMode = BoFormMode.fm_ADD_MODE
            If adding AndAlso KeyColumn = "DocEntry" Then head.SetValue("DocEntry", 0, App.Query("select ifnull(max(DocEntry), 0) + 1 from [" & HeaderTable & "]").Rows(0)(0))
            Dim key = head.GetValue(KeyColumn, 0)
            Using tx = App.Db.BeginTransaction()
                Try
                    If Not adding Then
                        App.Execute("delete from [" & HeaderTable & "] where [" & KeyColumn & "] = @p0", key)
                        For Each t In LinesTables
                            App.Execute("delete from [" & t & "] where Code = @p0", key)
                        Next
                    End If
                    Insert(head, head.Records(0))
                    For Each t In LinesTables
                        Dim lines = DataSources.DBDataSources(t)
                        Dim shown = Matrices.FirstOrDefault(Function(m) m.Source Is lines AndAlso m.AutoAddColumn IsNot Nothing)
                        Dim trigger = If(shown Is Nothing, Nothing, shown.Columns(shown.AutoAddColumn).Field)
                        Dim nextId = boCore.Methods.GetMaxId(lines, "LineId") + 1
                        For i = 0 To lines.Size - 1
                            Dim row = i
                            Dim filled = If(trigger Is Nothing, lines.Names.Any(Function(f) f.StartsWith("U_") AndAlso lines.GetValue(f, row) <> ""), lines.GetValue(trigger, row) <> "")
                            If Not filled Then Continue For
                            lines.SetValue("Code", i, key)
                            If lines.GetValue("LineId", i) = "" Then
                                lines.SetValue("LineId", i, nextId.ToString())
                                nextId += 1
                            End If
                            Insert(lines, lines.Records(i))
                        Next
                    Next
                    tx.Commit()
                Catch ex As Microsoft.Data.Sqlite.SqliteException
                    App.StatusBarMessage = ex.Message
                    Return False
                End Try
            End Using
            Mode = If(adding, BoFormMode.fm_ADD_MODE, BoFormMode.fm_OK_MODE)
            Return True
        End Function

        Private Sub Insert(ds As DBDataSource, record As Dictionary(Of String, String))
            App.Execute("insert into [" & ds.TableName & "] (" & String.Join(", ", ds.Names.Select(Function(f) "[" & f & "]")) & ") values (" &
                        String.Join(", ", ds.Names.Select(Function(f, i) "@p" & i)) & ")",
                        ds.Names.Select(Function(f) If(record.ContainsKey(f) AndAlso record(f) <> "", CObj(record(f)), Nothing)).ToArray())
        End Sub

        ''' <summary>A value that the user changes turns OK mode into UPDATE mode.</summary>
        Friend Sub UserChanged(changed As Boolean)
            If changed AndAlso CurrentMode = BoFormMode.fm_OK_MODE Then Mode = BoFormMode.fm_UPDATE_MODE
        End Sub

        Friend Function Ev(before As Boolean, item As Item, Optional col As String = "", Optional row As Integer = 0, Optional changed As Boolean = False) As ItemEvent
            Return New ItemEvent With {.BeforeAction = before, .FormUID = UniqueID, .ItemUID = item.UniqueID, .ColUID = col, .Row = row, .ItemChanged = changed}
        End Function

#Region "User actions"

        ''' <summary>The user types into an edit or picks in a combo box.</summary>
        Public Sub EnterValue(item As String, value As String)
            App.Forms.ActiveForm = Me
            Dim it = Items(item)
            Dim sp As ItemBase = it.Specific
            Dim old = it.Value
            If TypeOf sp Is ComboBox Then
                If Not sp.Fire("ComboSelect", Ev(True, it, , , old <> value)) Then Return
                it.Value = value
            Else
                it.Value = value
                If Not sp.Fire("Validate", Ev(True, it, , , old <> value)) Then
                    it.Value = old
                    Return
                End If
            End If
            UserChanged(old <> value)
            sp.Fire(If(TypeOf sp Is ComboBox, "ComboSelect", "Validate"), Ev(False, it, , , old <> value))
        End Sub

        ''' <summary>The user enters a cell: click, value (validate or combo select), row validate, auto-add.</summary>
        Public Sub EnterValue(matrix As String, column As String, row As Integer, value As String)
            If Not ClickCell(matrix, column, row) Then Return
            Dim m As Matrix = Items(matrix).Specific
            Dim old = m.GetValue(column, row)
            Dim combo = m.Columns(column).Type = "combo"
            If combo Then
                If Not m.Fire("ComboSelect", Ev(True, m.Item, column, row, old <> value)) Then Return
                m.SetCellByUser(row, column, value)
            Else
                m.SetCellByUser(row, column, value)
                If Not m.Fire("Validate", Ev(True, m.Item, column, row, old <> value)) Then
                    m.SetCellByUser(row, column, old)
                    Return
                End If
            End If
            UserChanged(old <> value)
            m.Fire(If(combo, "ComboSelect", "Validate"), Ev(False, m.Item, column, row, old <> value))
            If m.Fire("RowValidate", Ev(True, m.Item, column, row, old <> value)) Then m.Fire("RowValidate", Ev(False, m.Item, column, row, old <> value))
            m.AutoAddCheck()
        End Sub

        ''' <summary>A button, check box, folder or linked button clicked.</summary>
        Public Sub ClickItem(item As String)
            App.Forms.ActiveForm = Me
            Dim it = Items(item)
            If TypeOf it.Specific Is LinkedButton Then
                OpenLink(it.Specific, Items(it.LinkTo).Value)
                Return
            End If
            Dim sp As ItemBase = it.Specific
            If Not sp.Fire("Pressed", Ev(True, it)) Then Return
            If TypeOf sp Is CheckBox Then
                it.Value = If(it.Value = "Y", "N", "Y")
                UserChanged(True)
            ElseIf TypeOf sp Is Folder Then
                CType(sp, Folder).Select()
            ElseIf item = "1" AndAlso TypeOf sp Is Button AndAlso CurrentMode <> BoFormMode.fm_OK_MODE AndAlso HeaderTable <> "" Then
                If Not Save() Then Return
            End If
            sp.Fire("Pressed", Ev(False, it))
        End Sub

        Public Sub DoubleClickItem(item As String)
            App.Forms.ActiveForm = Me
            Dim it = Items(item)
            Dim sp As ItemBase = it.Specific
            If sp.Fire("DoubleClick", Ev(True, it)) Then sp.Fire("DoubleClick", Ev(False, it))
        End Sub

        ''' <summary>A cell clicked: On_Click, the active row and source offset, row selection, On_Pressed.</summary>
        Public Function ClickCell(matrix As String, column As String, row As Integer) As Boolean
            App.Forms.ActiveForm = Me
            Dim m As Matrix = Items(matrix).Specific
            If Not m.Fire("Click", Ev(True, m.Item, column, row)) Then Return False
            m.ActiveRow = row
            If TypeOf m.Source Is DBDataSource Then CType(m.Source, DBDataSource).Offset = row - 1
            If m.AutoSelectRow AndAlso Not (m.Selected.Count = 1 AndAlso m.Selected(0) = row) Then
                m.SelectRow(row, True, False)
                If m.Fire("RowChange", Ev(True, m.Item, column, row)) Then m.Fire("RowChange", Ev(False, m.Item, column, row))
            End If
            m.Fire("Click", Ev(False, m.Item, column, row))
            If m.Fire("Pressed", Ev(True, m.Item, column, row)) Then
                If m.Columns(column).Type = "check" Then
                    m.SetCellByUser(row, column, If(m.GetValue(column, row) = "Y", "N", "Y"))
                    UserChanged(True)
                End If
                m.Fire("Pressed", Ev(False, m.Item, column, row))
            End If
            Return True
        End Function

        ''' <summary>The client's Add Row.</summary>
        Public Sub AddRow(matrix As String)
            CType(Items(matrix).Specific, Matrix).AddRowEvents()
        End Sub

        Public Sub DeleteRow(matrix As String, row As Integer)
            Dim m As Matrix = Items(matrix).Specific
            If Not m.FireRow("RowDelete", True, row) Then Return
            m.RemoveRow(row)
            UserChanged(True)
            m.FireRow("RowDelete", False, row)
        End Sub

        Public Sub ChooseFromList(item As String, keys As String())
            Choose(Items(item), Nothing, 0, keys)
        End Sub

        Public Sub ChooseFromList(matrix As String, column As String, row As Integer, keys As String())
            Choose(Items(matrix), column, row, keys)
        End Sub

        Private Sub Choose(it As Item, column As String, row As Integer, keys As String())
            App.Forms.ActiveForm = Me
            Dim m = TryCast(it.Specific, Matrix)
            If m IsNot Nothing AndAlso Not ClickCell(it.UniqueID, column, row) Then Return
            Dim sp As ItemBase = it.Specific
            Dim cfl = ChooseFromLists(If(m Is Nothing, it.CflUid, m.Columns(column).ChooseFromListUID))
            Dim opening As New ChooseFromListEvent With {.BeforeAction = True, .FormUID = UniqueID, .ItemUID = it.UniqueID, .ColUID = column, .Row = row, .ChooseFromList = cfl}
            If Not sp.Fire("ChooseFromList", opening) Then Return
            Dim sql = If(Not String.IsNullOrEmpty(cfl.FullSQL), cfl.FullSQL, If(App.ListSql(cfl.Code), "select * from [@" & cfl.Code & "]"))
            Dim args As New List(Of Object)
            For Each p In cfl.ParamRelations
                p.Value = Items(FillRelations.SourceItem(p.Source)).Value
                sql = sql.Replace(p.ParamName, "@p" & args.Count)
                args.Add(p.Value)
            Next
            Dim list = App.Query(sql, args.ToArray())
            Dim chosen As New DataTable(App)
            chosen.Names.AddRange(list.Columns)
            For Each r In list.Rows.Where(Function(x) keys.Contains(x(0))).Take(If(cfl.MultiSelection, Integer.MaxValue, 1))
                chosen.Rows.Add()
                For c = 0 To r.Length - 1
                    chosen.SetValue(list.Columns(c), r(c))
                Next
            Next
            Dim filled As New List(Of Integer)
            For k = 0 To chosen.Rows.Count - 1
                If m Is Nothing Then
                    For Each f In cfl.FillRelations
                        Items(f.Target).Value = chosen.GetValue(f.FieldName, k)
                    Next
                Else
                    If row + k > m.VisualRowCount AndAlso Not m.AddRowEvents() Then Exit For
                    For Each f In cfl.FillRelations
                        m.SetCellByUser(row + k, f.Target, chosen.GetValue(f.FieldName, k))
                    Next
                    filled.Add(row + k)
                End If
            Next
            UserChanged(chosen.Rows.Count > 0)
            If m IsNot Nothing Then m.AutoAddCheck()
            sp.Fire("ChooseFromList", New ChooseFromListEvent With {.BeforeAction = False, .FormUID = UniqueID, .ItemUID = it.UniqueID, .ColUID = column, .Row = row,
                                                                 .ChooseFromList = cfl, .SelectedObjects = chosen, .AffectsRowCount = chosen.Rows.Count})
            For Each r In filled
                If m.Fire("RowValidate", Ev(True, it, column, r, True)) Then m.Fire("RowValidate", Ev(False, it, column, r, True))
            Next
        End Sub

        ''' <summary>A linked column's arrow pressed.</summary>
        Public Sub PressLink(matrix As String, column As String, row As Integer)
            Dim m As Matrix = Items(matrix).Specific
            OpenLink(m.Columns(column).ExtendedObject, m.GetValue(column, row))
        End Sub

        Private Sub OpenLink(link As LinkedButton, value As String)
            link.ItemValue = value
            For Each p In link.ParamRelations
                p.Value = Items(FillRelations.SourceItem(p.Source)).Value
            Next
            Dim params As New FormCreationParams With {.FormType = link.Code}
            params.Params.Add("LinkedButton", link)
            App.Forms.AddEx(params).BusinessObject.GetByKey(link.ItemValue)
        End Sub

        Public Sub Resize(width As Integer, height As Integer)
            Me.Width = width
            Me.Height = height
            If Fire("Resize", True) Then Fire("Resize", False)
        End Sub

        ''' <summary>Closes the form; a father is asked first through On_Form_SonClose.</summary>
        Public Sub Close()
            If Father IsNot Nothing AndAlso Not Father.Fire("SonClose", True, Me) Then Return
            App.Forms.Open.Remove(Me)
            If App.Forms.ActiveForm Is Me Then App.Forms.ActiveForm = Father
            If Father IsNot Nothing Then Father.Fire("SonClose", False, Me)
        End Sub

#End Region
    End Class

End Namespace
