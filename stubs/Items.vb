' Stand-in for the client's form items and boUIExt's typed items (Button, EditText, Matrix and the rest):
' kept in memory, bound to the form's data sources, raising the events that the forms handle.
Namespace boUIExt

    Public Class Item
        Friend ReadOnly Form As Form
        Friend ReadOnly Table, Field, DtName, DtColumn As String
        Friend CflUid As String
        Private OwnValue As String = ""
        Private ReadOnly Editable As New Dictionary(Of Integer, Boolean)
        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property Specific As Object
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property FromPane As Integer
        Public Property ToPane As Integer
        Public Property Enabled As Boolean = True
        Public Property LinkTo As String

        Friend Sub New(form As Form, x As XElement)
            Me.Form = form
            UniqueID = x.@uid
            Left = Val(x.@l) : Top = Val(x.@t) : Width = Val(x.@w) : Height = Val(x.@h)
            FromPane = Val(x.@pane) : ToPane = FromPane
            Table = x.@table : Field = x.@field : DtName = x.@dt : DtColumn = x.@col
            CflUid = x.@cfl
            LinkTo = x.@link
            Select Case x.@type
                Case "button" : Specific = New Button With {.Caption = x.@caption}
                Case "edit" : Specific = New EditText
                Case "combo" : Specific = New ComboBox
                Case "check" : Specific = New CheckBox
                Case "folder" : Specific = New Folder With {.Pane = Val(x.@opens)}
                Case "static" : Specific = New StaticText With {.Caption = x.@caption}
                Case "rect" : Specific = New Rectangle
                Case "link"
                    Specific = New LinkedButton With {.Code = x.@code}
                    For Each p In x.<param>
                        CType(Specific, LinkedButton).ParamRelations.Add(New ParamRelation(p.@name, p.@name, BoSQLParamType.bo_spt_QString, p.@value))
                    Next
                Case "matrix" : Specific = New Matrix(x)
            End Select
            CType(Specific, ItemBase).Item = Me
            If TypeOf Specific Is ComboBox Then CType(Specific, ComboBox).ValidValues.AddValues(x.@values)
        End Sub

        ''' <summary>The item's value: its bound field at the source's offset, its data table cell, or its own.</summary>
        Public Property Value As String
            Get
                If Field <> "" Then Return Form.DataSources.DBDataSources(Table).GetValue(Field)
                If DtColumn <> "" Then Return Form.DataSources.DataTables(DtName).GetValue(DtColumn)
                Return OwnValue
            End Get
            Set(v As String)
                If Field <> "" Then
                    Form.DataSources.DBDataSources(Table).SetValue(Field, v)
                ElseIf DtColumn <> "" Then
                    Form.DataSources.DataTables(DtName).SetValue(DtColumn, v)
                Else
                    OwnValue = v
                End If
            End Set
        End Property

        ''' <summary>Keeps the setting for each mode named in modes (afm_ flags, -1 for all).</summary>
        Public Sub SetAutoManagedAttribute(attribute As BoAutoManagedAttr, modes As Integer, Optional behavior As BoModeVisualBehavior = BoModeVisualBehavior.mvb_False)
            ' The attribute argument is ignored, so every attribute (editable, visible and the
            ' rest) shares one setting per mode in this stub, unlike the UI API, which keeps each
            ' attribute apart.
            For Each m In {1, 2, 4, 8}
                If (modes And m) <> 0 Then Editable(m) = behavior = BoModeVisualBehavior.mvb_True
            Next
        End Sub

        Public Function GetAutoManagedAttribute(attribute As BoAutoManagedAttr, mode As BoAutoFormMode) As Boolean
            Return Not Editable.ContainsKey(mode) OrElse Editable(mode)
        End Function

        ''' <summary>
        ''' The click type is ignored, so a double, linked or collapse click acts as a regular click
        ''' in this stub, unlike the UI API, where the type chooses the kind of click.
        ''' </summary>
        Public Sub Click(Optional type As BoCellClickType = BoCellClickType.ct_Regular)
            Form.ClickItem(UniqueID)
        End Sub
    End Class

    ''' <summary>What every typed item has: its item and its events.</summary>
    Public MustInherit Class ItemBase
        Public Property Item As Item

        Public Event On_Pressed(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Public Event On_Click(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Public Event On_DoubleClick(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Public Event On_Validate(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Public Event On_ComboSelect(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Public Event On_RowChange(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Public Event On_RowValidate(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Public Event On_ChooseFromList(FormUID As String, pVal As ChooseFromListEvent, ByRef BubbleEvent As Boolean)
        Public Event On_RowAdd(BeforeAction As Boolean, FormUID As String, ItemUID As String, StartRow As Integer, RowCount As Integer, ByRef BubbleEvent As Boolean)
        Public Event On_RowDelete(BeforeAction As Boolean, FormUID As String, ItemUID As String, StartRow As Integer, RowCount As Integer, ByRef BubbleEvent As Boolean)

        Friend Function Fire(kind As String, pVal As ItemEvent) As Boolean
            Dim bubble = True
            Select Case kind
                Case "Pressed" : RaiseEvent On_Pressed(pVal.FormUID, pVal, bubble)
                Case "Click" : RaiseEvent On_Click(pVal.FormUID, pVal, bubble)
                Case "DoubleClick" : RaiseEvent On_DoubleClick(pVal.FormUID, pVal, bubble)
                Case "Validate" : RaiseEvent On_Validate(pVal.FormUID, pVal, bubble)
                Case "ComboSelect" : RaiseEvent On_ComboSelect(pVal.FormUID, pVal, bubble)
                Case "RowChange" : RaiseEvent On_RowChange(pVal.FormUID, pVal, bubble)
                Case "RowValidate" : RaiseEvent On_RowValidate(pVal.FormUID, pVal, bubble)
                Case "ChooseFromList" : RaiseEvent On_ChooseFromList(pVal.FormUID, pVal, bubble)
            End Select
            Return bubble
        End Function

        Friend Function FireRow(kind As String, before As Boolean, row As Integer) As Boolean
            Dim bubble = True
            If kind = "RowAdd" Then
                RaiseEvent On_RowAdd(before, Item.Form.UniqueID, Item.UniqueID, row, 1, bubble)
            Else
                RaiseEvent On_RowDelete(before, Item.Form.UniqueID, Item.UniqueID, row, 1, bubble)
            End If
            Return bubble
        End Function
    End Class

    Public Class Button
        Inherits ItemBase
        Public Property Caption As String
    End Class

    Public Class EditText
        Inherits ItemBase

        Public Property Value As String
            Get
                Return Item.Value
            End Get
            Set(v As String)
                Item.Value = v
            End Set
        End Property

        Public Property ChooseFromListUID As String
            Get
                Return Item.CflUid
            End Get
            Set(v As String)
                Item.CflUid = v
            End Set
        End Property
    End Class

    Public Class ComboBox
        Inherits ItemBase
        Public ReadOnly Property ValidValues As New ValidValues
    End Class

    Public Class CheckBox
        Inherits ItemBase
    End Class

    Public Class StaticText
        Inherits ItemBase
        Public Property Caption As String
    End Class

    Public Class Rectangle
        Inherits ItemBase
    End Class

    Public Class Folder
        Inherits ItemBase
        Private Group As New List(Of Folder) From {Me}
        Public Property Pane As Integer
        Public ReadOnly Property Selected As Boolean

        Public Sub SetPane(pane As Integer, Optional value As Boolean = True)
            Me.Pane = pane
        End Sub

        Public Sub GroupWith(uid As String)
            Dim other As Folder = Item.Form.Items(uid).Specific
            other.Group.AddRange(Group.Except(other.Group))
            For Each f In other.Group
                f.Group = other.Group
            Next
        End Sub

        ''' <summary>Selected within its group; the form shows its pane.</summary>
        Public Sub [Select]()
            For Each f In Group
                f._Selected = f Is Me
            Next
            Item.Form.PaneLevel = Pane
        End Sub
    End Class

    Public Class LinkedButton
        Inherits ItemBase
        ''' <summary>The object (form type) that the link opens.</summary>
        Public Property Code As String
        Public Property ItemValue As String
        Public ReadOnly Property ParamRelations As New List(Of ParamRelation)
    End Class

    Public Class ValidValue
        Public Property Value As String
        Public Property Description As String
    End Class

    Public Class ValidValues
        Inherits List(Of ValidValue)

        Public Overloads Sub Add(value As String, description As String)
            Add(New ValidValue With {.Value = value, .Description = description})
        End Sub

        Public Overloads Sub Clear(Optional removeAll As Boolean = True)
            MyBase.Clear()
        End Sub

        ''' <summary>The view's values, "1,2" or "1:first,2:second".</summary>
        Friend Sub AddValues(values As String)
            If values = "" Then Return
            For Each v In values.Split(","c)
                Add(v.Split(":"c)(0), v.Split(":"c).Last())
            Next
        End Sub
    End Class

    Public Class Column
        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property Index As Integer
        Friend ReadOnly Field, Type As String
        Friend ReadOnly Matrix As Matrix
        Public Property ChooseFromListUID As String
        Public ReadOnly Property ValidValues As New ValidValues
        ''' <summary>A linked column's linked button.</summary>
        Public ReadOnly Property ExtendedObject As Object
        Public ReadOnly Property Cells As Cells

        Friend Sub New(matrix As Matrix, x As XElement, index As Integer)
            Me.Matrix = matrix
            Me.Index = index
            UniqueID = x.@uid
            Field = x.@field
            Type = If(x.@type, "edit")
            ChooseFromListUID = x.@cfl
            ValidValues.AddValues(x.@values)
            If Type = "link" Then ExtendedObject = New LinkedButton With {.Code = x.@link}
            Cells = New Cells(Me)
        End Sub
    End Class

    Public Class Cells
        Private ReadOnly Column As Column

        Friend Sub New(column As Column)
            Me.Column = column
        End Sub

        Default Public ReadOnly Property Item(row As Integer) As Cell
            Get
                Return New Cell With {.Column = Column, .Row = row}
            End Get
        End Property
    End Class

    Public Class Cell
        Friend Column As Column
        Friend Row As Integer

        ''' <summary>
        ''' The click type and modifier keys are ignored, so every cell click acts as a plain
        ''' regular click in this stub, unlike the UI API, which honours both.
        ''' </summary>
        Public Sub Click(Optional type As BoCellClickType = BoCellClickType.ct_Regular, Optional modifiers As BoModifiersEnum = BoModifiersEnum.mt_None)
            Column.Matrix.Item.Form.ClickCell(Column.Matrix.Item.UniqueID, Column.UniqueID, Row)
        End Sub
    End Class

    Public Class CommonSetting
        Private ReadOnly Editable As New Dictionary(Of (Integer, Integer), Boolean)

        Public Sub SetCellEditable(row As Integer, column As Integer, editable As Boolean)
            Me.Editable((row, column)) = editable
        End Sub

        Public Function GetCellEditable(row As Integer, column As Integer) As Boolean
            Return Not Editable.ContainsKey((row, column)) OrElse Editable((row, column))
        End Function
    End Class

    Public Class Matrix
        Inherits ItemBase
        Private ReadOnly SourceTable, SourceDt As String
        Friend ReadOnly Rows As New List(Of Dictionary(Of String, String))
        Friend ReadOnly Selected As New List(Of Integer)
        Friend AutoAddColumn As String
        Public ReadOnly Property Columns As New Dictionary(Of String, Column)
        Public ReadOnly Property CommonSetting As New CommonSetting
        Public Property AutoSelectRow As Boolean
        Public Property FillMultiRowsValue As Boolean
        Public Property CanDeleteRow As Boolean
        Public Property SynchronizeDatasource As Boolean
        Public Property ActiveRow As Integer

        Friend Sub New(x As XElement)
            SourceTable = x.@table
            SourceDt = x.@dt
            AutoSelectRow = x.@autoselect = "1"
            For Each c In x.<col>
                Columns.Add(c.@uid, New Column(Me, c, Columns.Count))
            Next
        End Sub

        Friend ReadOnly Property Source As RecordSet
            Get
                If SourceTable <> "" Then Return Item.Form.DataSources.DBDataSources(SourceTable)
                Return Item.Form.DataSources.DataTables(SourceDt)
            End Get
        End Property

        Private ReadOnly Property Bound As IEnumerable(Of Column)
            Get
                Return Columns.Values.Where(Function(c) c.Field <> "")
            End Get
        End Property

        Public ReadOnly Property VisualRowCount As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        Public Sub SetAutoAddRow(column As String, value As Boolean)
            AutoAddColumn = If(value, column, Nothing)
        End Sub

        Public Sub SetSelectionModeEx(mode As BoMatrixSelect, value As Boolean)
        End Sub

        Public Function GetValue(column As String, row As Integer) As String
            Dim v As String = Nothing
            If row < 1 OrElse row > Rows.Count OrElse Not Rows(row - 1).TryGetValue(column, v) Then Return ""
            Return v
        End Function

        Public Sub LoadFromDataSource()
            Rows.Clear()
            Selected.Clear()
            For i = 0 To Source.Count - 1
                Dim record = i
                Rows.Add(Bound.ToDictionary(Function(c) c.UniqueID, Function(c) Source.GetValue(c.Field, record)))
            Next
        End Sub

        ''' <summary>The source gets one record per row, with the rows' bound cells.</summary>
        Public Sub FlushToDataSource()
            While Source.Count < Rows.Count
                Source.AddBlank(Source.Count)
            End While
            While Source.Count > Rows.Count
                Source.RemoveAt(Source.Count - 1)
            End While
            For r = 1 To Rows.Count
                For Each c In Bound
                    Source.SetValue(c.Field, r - 1, GetValue(c.UniqueID, r))
                Next
            Next
        End Sub

        ''' <summary>The row's bound cells into the source record at its offset.</summary>
        Public Sub GetLineData(row As Integer)
            For Each c In Bound
                Source.SetValue(c.Field, Source.Pos, GetValue(c.UniqueID, row))
            Next
        End Sub

        ''' <summary>The source record at its offset into the row's bound cells.</summary>
        Public Sub SetLineData(row As Integer)
            For Each c In Bound
                Rows(row - 1)(c.UniqueID) = Source.GetValue(c.Field, Source.Pos)
            Next
        End Sub

        Public Sub AddAutoRow()
            AddRowEvents()
        End Sub

        Public Sub SelectRow(row As Integer, selectIt As Boolean, multiple As Boolean)
            If Not multiple Then Selected.Clear()
            Selected.Remove(row)
            If selectIt Then Selected.Add(row)
        End Sub

        ''' <summary>
        ''' The order argument is ignored, so rows always come back by row number in this stub, even
        ''' for ot_SelectionOrder, which in the UI API gives them in the order they were selected.
        ''' </summary>
        Public Function GetNextSelectedRow(Optional after As Integer = 0, Optional order As BoOrderType = BoOrderType.ot_RowOrder) As Integer
            Dim rows = Selected.Where(Function(r) r > after).ToList()
            Return If(rows.Count = 0, -1, rows.Min())
        End Function

        ''' <summary>On_RowAdd before; a row and a blank source record appended; On_RowAdd after.</summary>
        Friend Function AddRowEvents() As Boolean
            Dim row = Rows.Count + 1
            If Not FireRow("RowAdd", True, row) Then Return False
            Rows.Add(New Dictionary(Of String, String))
            Source.AddBlank(Math.Min(row - 1, Source.Count))
            FireRow("RowAdd", False, row)
            Return True
        End Function

        Friend Sub RemoveRow(row As Integer)
            Rows.RemoveAt(row - 1)
            If row - 1 < Source.Count Then Source.RemoveAt(row - 1)
            Selected.Clear()
        End Sub

        ''' <summary>The auto-add: a value in the trigger column of the last row adds a row.</summary>
        Friend Sub AutoAddCheck()
            If AutoAddColumn IsNot Nothing AndAlso GetValue(AutoAddColumn, Rows.Count) <> "" Then AddRowEvents()
        End Sub

        ''' <summary>What the user enters lands in the cell and in its source record.</summary>
        Friend Sub SetCellByUser(row As Integer, column As String, value As String)
            Rows(row - 1)(column) = value
            Dim c = Columns(column)
            If c.Field <> "" AndAlso row - 1 < Source.Count Then Source.SetValue(c.Field, row - 1, value)
        End Sub
    End Class

End Namespace
