' Maintains quality-control settings for one item across four record sets: a header keyed by item
' code, one line per QC type, one plan per item version and QC type, and period plans per QC type.
' On create, LoadData either opens an existing record by key, and the data-load event then refills
' the matrices, or it starts add mode and fills them directly. Selecting a QC type row in Mtx_10
' stores that type in isQcType and rebuilds Mtx_40 from its period-plan records. Pressing a
' version in Mtx_20 rebuilds Mtx_30 for that version. Edits in Mtx_30 and Mtx_40 are copied back
' into the DB data sources row by row, so the sources, not the working data tables, hold the
' current values.
Imports boCore
Public NotInheritable Class Q0180
    Inherits boUIExt.FormExt

    Private WithEvents ioBtn_OK As boUIExt.Button
    Private WithEvents ioEdit_ItemCode As boUIExt.EditText
    Private WithEvents ioFld_10 As boUIExt.Folder
    Private WithEvents ioFld_20 As boUIExt.Folder
    Private WithEvents ioMtx_10 As boUIExt.Matrix
    Private WithEvents ioMtx_20 As boUIExt.Matrix
    Private WithEvents ioMtx_30 As boUIExt.Matrix
    Private WithEvents ioMtx_40 As boUIExt.Matrix
    Private WithEvents ioMenu_New As boUIExt.MenuItem
    Private ioRec_10 As boUIExt.Rectangle

    ''' <summary>
    ''' Header source, read and written through Code and Name. The next three sources hold the
    ''' per-type lines that LoadMtx10 fills for Mtx_10, the per-version-and-type plans that Mtx_30
    ''' edits, and the per-type period plans that Mtx_40 edits.
    ''' </summary>
    Private iodbds_Q0180 As boUIExt.DBDataSource
    Private iodbds_Q0181 As boUIExt.DBDataSource
    Private iodbds_Q0182 As boUIExt.DBDataSource
    Private iodbds_Q0183 As boUIExt.DBDataSource
    ''' <summary>
    ''' Working tables behind Mtx_20, Mtx_30 and Mtx_40. They are rebuilt from queries or from the
    ''' data sources each time, so they never hold the only copy of saved values.
    ''' </summary>
    Private ioDt_VerList As boUIExt.DataTable
    Private ioDt_VerQcPlan As boUIExt.DataTable
    Private ioDt_PeriodPlan As boUIExt.DataTable
    Private iiOffset As Integer
    Private ibCheckSave As Boolean = False
    Private iiLastRow As Integer
    Private isQcType As String = String.Empty

    Private Sub Q0180_On_Form_Create(ByVal BeforeAction As Boolean, ByVal CreationParam As boUIExt.FormCreationParams, ByRef BubbleEvent As Boolean) Handles Me.On_Form_Create
        If Not BeforeAction Then
            ioBtn_OK = GetItemSpecific("1")
            ioEdit_ItemCode = GetItemSpecific("Code")
            ioFld_10 = GetItemSpecific("Fld_10")
            ioFld_20 = GetItemSpecific("Fld_20")
            ioMtx_10 = GetItemSpecific("Mtx_10")
            ioMtx_20 = GetItemSpecific("Mtx_20")
            ioMtx_30 = GetItemSpecific("Mtx_30")
            ioMtx_40 = GetItemSpecific("Mtx_40")
            ioMenu_New = MyForm.LinkSystemMenu(1282)
            ioRec_10 = GetItemSpecific("Rec_10")

            iodbds_Q0180 = GetDBDataSource("@Q0180")
            iodbds_Q0181 = GetDBDataSource("@Q0181")
            iodbds_Q0182 = GetDBDataSource("@Q0182")
            iodbds_Q0183 = GetDBDataSource("@Q0183")
            ioDt_VerList = GetDataTable("VerList")
            ioDt_VerQcPlan = GetDataTable("VerQcPlan")
            ioDt_PeriodPlan = GetDataTable("PeriodPlan")

            ' Mtx_10 and Mtx_30 allow one selected row, which the handlers below read back with
            ' GetNextSelectedRow.
            ioMtx_10.SetSelectionModeEx(boUIExt.BoMatrixSelect.ms_Single, False)
            ioMtx_10.AutoSelectRow = True
            ioMtx_10.FillMultiRowsValue = True

            ioMtx_20.SetSelectionModeEx(boUIExt.BoMatrixSelect.ms_Auto, False)
            ioMtx_20.AutoSelectRow = True

            ioMtx_30.SetSelectionModeEx(boUIExt.BoMatrixSelect.ms_Single, False)
            ioMtx_30.AutoSelectRow = True
            ioMtx_30.FillMultiRowsValue = True
            ioMtx_30.SynchronizeDatasource = True

            ioMtx_40.SetSelectionModeEx(boUIExt.BoMatrixSelect.ms_Single, False)
            ioMtx_40.AutoSelectRow = True
            ioMtx_40.FillMultiRowsValue = True
            ioMtx_40.SetAutoAddRow("QcPlan", True)

            ' Runs last because LoadData reaches the load methods, and they use every reference
            ' assigned above.
            LoadData()
        End If
    End Sub
    Private Sub Q0180_On_Form_Resize(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles Me.On_Form_Resize
        ' The guard skips resize events that arrive before the form has any items to lay out.
        If Not pVal.BeforeAction AndAlso MyForm.Items.Count > 0 Then
            ' Stretches the rectangle to the right edge of the "Ref" item and stops it 10 units
            ' above the OK button.
            ioRec_10.Item.Width = Me.GetItem("Ref").Left + Me.GetItem("Ref").Width - ioRec_10.Item.Left
            ioRec_10.Item.Height = ioBtn_OK.Item.Top - ioRec_10.Item.Top - 10
            ' Mtx_10 and Mtx_40 split the rectangle height between them. For example, a height of
            ' 430 gives each matrix (430 - 30) / 2 = 200, with the label 204 below Mtx_10's top
            ' and Mtx_40 220 below it.
            ioMtx_10.Item.Height = (ioRec_10.Item.Height - 30) / 2
            ioMtx_10.Item.Width = ioRec_10.Item.Width - 15
            Dim lo_LMtx_40 As boUIExt.StaticText = GetItemSpecific("LMtx_40")
            lo_LMtx_40.Item.Top = ioMtx_10.Item.Top + ioMtx_10.Item.Height + 4
            lo_LMtx_40.Item.Left = ioMtx_10.Item.Left
            ioMtx_40.Item.Height = ioMtx_10.Item.Height
            ioMtx_40.Item.Width = ioMtx_10.Item.Width
            ioMtx_40.Item.Top = ioMtx_10.Item.Top + ioMtx_10.Item.Height + 20

            ' Mtx_20 is a fixed 200-wide column on the left. Mtx_30 starts 210 to its right, sits
            ' 16 lower to make room for its label, and takes the remaining width.
            ioMtx_20.Item.Height = ioRec_10.Item.Height - 10
            ioMtx_20.Item.Width = 200
            GetItem("LMtx_30").Top = ioMtx_20.Item.Top
            GetItem("LMtx_30").Left = ioMtx_20.Item.Left + 210
            ioMtx_30.Item.Top = ioMtx_20.Item.Top + 16
            ioMtx_30.Item.Height = ioMtx_20.Item.Height - 15
            ioMtx_30.Item.Left = ioMtx_20.Item.Left + 210
            ioMtx_30.Item.Width = ioRec_10.Item.Width - 230
        End If
    End Sub
    ''' <summary>
    ''' Fires after a record is loaded by key, including the GetByKey calls in LoadData and in the
    ''' item-code choose-from-list. The item code is read from the loaded header, so all three
    ''' matrices follow the record.
    ''' </summary>
    Private Sub Q0180_On_FormData_Load(pVal As boUIExt.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles Me.On_FormData_Load
        If Not pVal.BeforeAction Then
            Dim lsItemCode As String = iodbds_Q0180.GetValue("Code", 0)
            LoadMtx10(lsItemCode)
            LoadMtx20(lsItemCode)
            LoadMtx30QcType()
        End If
    End Sub
    Private Sub ioEdit_ItemCode_On_ChooseFromList(FormUID As String, pVal As boUIExt.ChooseFromListEvent, ByRef BubbleEvent As Boolean) Handles ioEdit_ItemCode.On_ChooseFromList
        ' In find mode a chosen item only fills the search field. No record is opened or created
        ' here.
        If Not pVal.BeforeAction AndAlso MyForm.Mode = boUIExt.BoFormMode.fm_FIND_MODE Then
            BubbleEvent = False

            Exit Sub
        End If

        If Not pVal.BeforeAction Then
            If pVal.AffectsRowCount > 0 Then
                Dim lsItemCode As String = iodbds_Q0180.GetValue("Code", 0)
                ' If a header already exists for the item, it is opened by key, and
                ' On_FormData_Load reloads the matrices.
                If IsItemQcExists(lsItemCode) Then
                    MyForm.BusinessObject.GetByKey(lsItemCode)
                    Exit Sub
                End If
                ' Code and Name are read before the mode switch and written back after it, so they
                ' survive whatever the switch does to the header.
                Dim lsItemName As String = iodbds_Q0180.GetValue("Name", 0)
                MyForm.Mode = boUIExt.BoFormMode.fm_ADD_MODE
                iodbds_Q0180.SetValue("Code", 0, lsItemCode)
                iodbds_Q0180.SetValue("Name", 0, lsItemName)
                LoadMtx10(lsItemCode)
                LoadMtx20(lsItemCode)
                LoadMtx30QcType()
            End If
        End If
    End Sub

    Private Sub ioMtx_10_On_RowChange(FormUID As String, pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_10.On_RowChange
        If Not pVal.BeforeAction Then
            ' pVal.Row is the 1-based matrix row, and its QcType becomes the scope for Mtx_40.
            isQcType = ioMtx_10.GetValue("QcType", pVal.Row)
            LoadMtx40()
        End If
    End Sub
    Private Sub ioMtx_20_On_Pressed(FormUID As String, pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_Pressed
        If Not pVal.BeforeAction Then
            Try
                ' Freezing prevents redraws while Mtx_30 is reloaded. The Finally block unfreezes
                ' even when the load throws, and the error is then shown on the status bar.
                MyForm.Freeze(True)
                Dim lsItemVer As String = ioMtx_20.GetValue("ItemVer", pVal.Row)
                LoadMtx30QcPlanDetail(lsItemVer)
            Catch ex As Exception
                BubbleEvent = False
                SetStatusBarMessage("Q0180", ex.Message, Nothing, 5, boUIExt.BoStatusBarMessageType.smt_Error)
            Finally
                MyForm.Freeze(False)
            End Try
        End If
    End Sub
    Private Sub ioMtx_30_On_Validate(FormUID As String, pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_30.On_Validate
        If Not pVal.BeforeAction AndAlso pVal.ItemChanged Then
            ' Only a changed cell is copied to @Q0182, so tabbing through unchanged cells writes
            ' nothing.
            SaveQcPlanToDbds(pVal.Row)
        End If
    End Sub
    Private Sub ioMtx_30_On_ChooseFromList(FormUID As String, pVal As boUIExt.ChooseFromListEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_30.On_ChooseFromList
        If Not pVal.BeforeAction AndAlso pVal.AffectsRowCount > 0 Then
            SaveQcPlanToDbds(pVal.Row)
        End If
    End Sub
    Private Sub ioMtx_30_On_Click(FormUID As String, pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_30.On_Click
        ' Mtx_30 rows carry the version pressed in Mtx_20. A click is refused while no Mtx_20 row
        ' is selected; a value of 0 or below means no selection.
        If pVal.BeforeAction Then
            Dim liRow = ioMtx_20.GetNextSelectedRow(0, boUIExt.BoOrderType.ot_RowOrder)
            If liRow <= 0 Then
                BubbleEvent = False
            End If
        Else

        End If
    End Sub
    ''' <summary>
    ''' Before the add, a row is refused unless a QC type is known, a Mtx_10 row is selected and
    ''' that row already has a QC plan. After the add, the new row gets a fresh LineId.
    ''' </summary>
    Private Sub ioMtx_40_On_RowAdd(BeforeAction As Boolean, FormUID As String, ItemUID As String, StartRow As Integer, RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioMtx_40.On_RowAdd
        If BeforeAction Then
            If String.IsNullOrEmpty(isQcType) Then
                BubbleEvent = False
                Exit Sub
            End If

            Dim liRow = ioMtx_10.GetNextSelectedRow(0, boUIExt.BoOrderType.ot_RowOrder)
            If liRow <= 0 Then
                BubbleEvent = False
                Exit Sub
            End If

            Dim lsQcPlan As String = ioMtx_10.GetValue("QcPlan", liRow)
            If String.IsNullOrEmpty(lsQcPlan) Then
                BubbleEvent = False
                Exit Sub
            End If
        End If

        If Not BeforeAction Then
            ' Data-table rows are 0-based and matrix rows 1-based. For example, matrix row 3 maps
            ' to offset 2, so GetLineData and SetLineData move values through that table row.
            ioDt_PeriodPlan.Rows.Offset = StartRow - 1
            ioMtx_40.GetLineData(StartRow)
            ' The new LineId is one above the value Methods.GetMaxId returns. If it returns 3, the
            ' row gets "4".
            ioDt_PeriodPlan.SetValue("LineId", Convert.ToString(Methods.GetMaxId(ioDt_PeriodPlan, "LineId") + 1))
            ioMtx_40.SetLineData(StartRow)
        End If
    End Sub
    Private Sub ioMtx_40_On_RowValidate(FormUID As String, pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_40.On_RowValidate
        If pVal.BeforeAction Then
            ioDt_PeriodPlan.Rows.Offset = pVal.Row - 1
            ioMtx_40.GetLineData(pVal.Row)

            Dim lsUnit As String
            Dim liPeriod As Integer
            Dim lsQcPlan As String

            Dim lsUnit2 As String
            Dim liPeriod2 As Integer
            Dim lsQcPlan2 As String

            ' A period that does not parse leaves liPeriod at 0. Such rows, like rows with an
            ' empty unit or plan, are skipped by the duplicate check.
            Integer.TryParse(ioDt_PeriodPlan.GetValue("U_Period"), liPeriod)
            lsUnit = ioDt_PeriodPlan.GetValue("U_Unit")
            lsQcPlan = ioDt_PeriodPlan.GetValue("U_QcPlan")

            For i As Integer = 0 To ioDt_PeriodPlan.Rows.Count - 1
                If i = pVal.Row - 1 Then
                    Continue For
                End If
                Integer.TryParse(ioDt_PeriodPlan.GetValue("U_Period", i), liPeriod2)
                lsUnit2 = ioDt_PeriodPlan.GetValue("U_Unit", i)
                lsQcPlan2 = ioDt_PeriodPlan.GetValue("U_QcPlan", i)
                If liPeriod = 0 OrElse liPeriod2 = 0 OrElse String.IsNullOrEmpty(lsUnit) OrElse String.IsNullOrEmpty(lsUnit2) OrElse
                    String.IsNullOrEmpty(lsQcPlan) OrElse String.IsNullOrEmpty(lsQcPlan2) Then
                    Continue For
                End If
                ' A duplicate means the same period, unit and QC plan. For example, 3/month/P1
                ' against another 3/month/P1 is refused, and the status bar message names the
                ' other row's LineId.
                If liPeriod2 = liPeriod AndAlso lsUnit2 = lsUnit AndAlso lsQcPlan2 = lsQcPlan Then
                    BubbleEvent = False
                    SetStatusBarMessage("Q0180", "当前行与行：" & ioDt_PeriodPlan.GetValue("LineId", i) & "数据重复！", Nothing, 5, boUIExt.BoStatusBarMessageType.smt_Error)
                    Exit For
                End If
            Next

            ' Written back even when the row is refused, so the values just read stay in the
            ' table.
            ioMtx_40.SetLineData(pVal.Row)
        End If

        If Not pVal.BeforeAction Then
            ' The matrix is flushed first so the loop reads the values the user just committed.
            ioMtx_40.FlushToDataSource()
            ' Existing records of this QC type are dropped and reinserted. Rows of other types
            ' stay as they are, and rows with an empty QC plan, such as the trailing blank row,
            ' are not stored.
            iodbds_Q0183.RemoveRecords("[U_QcType]=""" & isQcType & """")
            For i As Integer = 0 To ioDt_PeriodPlan.Rows.Count - 1
                If String.IsNullOrEmpty(ioDt_PeriodPlan.GetValue("U_QcPlan", i)) Then
                    Continue For
                End If
                iodbds_Q0183.InsertRecord(iodbds_Q0183.Size, True)
                iodbds_Q0183.SetValue("U_QcType", isQcType)
                iodbds_Q0183.SetValue("U_Period", ioDt_PeriodPlan.GetValue("U_Period", i))
                iodbds_Q0183.SetValue("U_Unit", ioDt_PeriodPlan.GetValue("U_Unit", i))
                iodbds_Q0183.SetValue("U_QcPlan", ioDt_PeriodPlan.GetValue("U_QcPlan", i))
                iodbds_Q0183.SetValue("U_QcCode", ioDt_PeriodPlan.GetValue("U_QcCode", i))
                iodbds_Q0183.SetValue("U_QcName", ioDt_PeriodPlan.GetValue("U_QcName", i))
                iodbds_Q0183.SetValue("U_QcVer", ioDt_PeriodPlan.GetValue("U_QcVer", i))
                iodbds_Q0183.SetValue("U_LastDate", ioDt_PeriodPlan.GetValue("U_LastDate", i))
            Next
        End If
    End Sub

    Private Sub LoadData()
        Dim lo_sql As boUIExt.DataTable = GetDataTable("Q0_Sql")
        ' ItemCode and ItemName come from the opening form's parameters. An empty code leaves the
        ' field editable so the user can pick an item.
        Dim lsItemCode As String = MyForm.Params("ItemCode").Value
        Dim lsItemName As String = MyForm.Params("ItemName").Value
        Dim lbHasRecord As Boolean

        If Not String.IsNullOrEmpty(lsItemCode) Then
            ' A code passed in locks the item field in every form mode.
            ioEdit_ItemCode.Item.SetAutoManagedAttribute(boUIExt.BoAutoManagedAttr.ama_Editable, boUIExt.BoAutoFormMode.afm_All, boUIExt.BoModeVisualBehavior.mvb_False)

            ' Single quotes are doubled so the code can be embedded in the SQL literal.
            lo_sql.ExecuteQuery("select 'A' from [@Q0180] t10 where t10.Code='" & Replace(lsItemCode, "'", "''") & "'")
            If lo_sql.Rows.Count > 0 Then
                lbHasRecord = True
            Else
                lbHasRecord = False
            End If
            lo_sql.Clear()

            ' A new header is started only when none exists and the calling form is not in view
            ' mode. Otherwise GetByKey opens the record. For a missing record from a view-mode
            ' parent, that open has nothing to load.
            If Not lbHasRecord AndAlso Not MyForm.Father.Mode = boUIExt.BoFormMode.fm_VIEW_MODE Then
                ' If this mode change raises On_Form_ModeChange, that handler resets Mtx_10 with
                ' an empty code first, and the loads below then replace the reset.
                MyForm.Mode = boUIExt.BoFormMode.fm_ADD_MODE
                iodbds_Q0180.SetValue("Code", lsItemCode)
                iodbds_Q0180.SetValue("Name", lsItemName)
                LoadMtx10(lsItemCode)
                LoadMtx20(lsItemCode)
                LoadMtx30QcType()
            Else
                MyForm.BusinessObject.GetByKey(lsItemCode)
            End If
        Else
            ioEdit_ItemCode.Item.SetAutoManagedAttribute(boUIExt.BoAutoManagedAttr.ama_Editable, boUIExt.BoAutoFormMode.afm_All, boUIExt.BoModeVisualBehavior.mvb_True)
        End If
    End Sub

    Private Sub LoadMtx10(ByVal lsItemCode As String)
        Dim lo_sql As boUIExt.DataTable = GetDataTable("Q0_Sql")
        Dim lsSql As String

        iodbds_Q0181.Clear()
        ' The left join keeps every QC type. For example, with three types and a plan stored for
        ' only one, three lines load, and two of them have null plan fields. LineId is renumbered
        ' 1..n in @Q0191 line order.
        lsSql = "select '" & Replace(lsItemCode, "'", "''") & "' Code, row_number() over (order by t10.LineId) LineId, 'Q0180' Object, null LogInst, t10.U_Code U_QcType, 
                    t11.U_QcPlan, t11.U_QcName, t11.U_QcVer, t11.U_QcCode
                from [@Q0191] t10 left join [@Q0181] t11 on t10.U_Code = t11.U_QcType and t11.Code = '" & Replace(lsItemCode, "'", "''") & "'
                where t10.Code = 'Q0'"
        lo_sql.ExecuteQuery(lsSql)

        If Not lo_sql.IsEmpty Then
            For i As Integer = 0 To lo_sql.Rows.Count - 1
                iodbds_Q0181.InsertRecord(iodbds_Q0181.Size, True)
                iodbds_Q0181.SetValue("Code", lo_sql.GetValue("Code", i))
                iodbds_Q0181.SetValue("LineId", lo_sql.GetValue("LineId", i))
                iodbds_Q0181.SetValue("Object", lo_sql.GetValue("Object", i))
                iodbds_Q0181.SetValue("LogInst", lo_sql.GetValue("LogInst", i))
                iodbds_Q0181.SetValue("U_QcType", lo_sql.GetValue("U_QcType", i))
                iodbds_Q0181.SetValue("U_QcPlan", lo_sql.GetValue("U_QcPlan", i))
                iodbds_Q0181.SetValue("U_QcName", lo_sql.GetValue("U_QcName", i))
                iodbds_Q0181.SetValue("U_QcVer", lo_sql.GetValue("U_QcVer", i))
                iodbds_Q0181.SetValue("U_QcCode", lo_sql.GetValue("U_QcCode", i))
            Next
        End If
        ioMtx_10.LoadFromDataSource()

        If ioMtx_10.VisualRowCount > 0 Then
            ' Clicking the first row fires On_RowChange, which sets isQcType and loads Mtx_40.
            ioMtx_10.Columns.Item("LineId").Cells.Item(1).Click(boUIExt.BoCellClickType.ct_Regular, boUIExt.BoModifiersEnum.mt_None)
        End If
    End Sub
    Private Sub LoadMtx20(ByVal lsItemCode As String)
        Dim lo_sql As boUIExt.DataTable = GetDataTable("Q0_Sql")
        Dim lsSql As String

        ioDt_VerList.Rows.Clear()
        lsSql = "select row_number() over (order by t10.U_ItemVer) LineId, t10.U_ItemVer, t10.U_ItemVerN from [@M0241] t10 where t10.Code = '" & Replace(lsItemCode, "'", "''") & "'"
        lo_sql.ExecuteQuery(lsSql)

        If Not lo_sql.IsEmpty Then
            For i As Integer = 0 To lo_sql.Rows.Count - 1
                ioDt_VerList.Rows.Add(1, True)
                ioDt_VerList.SetValue("LineId", lo_sql.GetValue("LineId", i))
                ioDt_VerList.SetValue("U_ItemVer", lo_sql.GetValue("U_ItemVer", i))
                ioDt_VerList.SetValue("U_ItemVerN", lo_sql.GetValue("U_ItemVerN", i))
            Next
        End If
        ioMtx_20.LoadFromDataSource()
    End Sub
    Private Sub LoadMtx30QcType()
        Dim lo_sql As boUIExt.DataTable = GetDataTable("Q0_Sql")
        Dim lsSql As String

        ioDt_VerQcPlan.Rows.Clear()
        ' Only the QC types are loaded here. Version and plan columns stay blank until a version
        ' is pressed in Mtx_20.
        lsSql = "select t10.LineId, t10.U_Code U_QcType from [@Q0191] t10 where t10.Code = 'Q0'"
        lo_sql.ExecuteQuery(lsSql)

        If Not lo_sql.IsEmpty Then
            For i As Integer = 0 To lo_sql.Rows.Count - 1
                ioDt_VerQcPlan.Rows.Add(1, True)
                ioDt_VerQcPlan.SetValue("LineId", lo_sql.GetValue("LineId", i))
                ioDt_VerQcPlan.SetValue("U_QcType", lo_sql.GetValue("U_QcType", i))
            Next
        End If
        ioMtx_30.LoadFromDataSource()
    End Sub
    Private Sub LoadMtx30QcPlanDetail(lsItemVer As String)
        Dim lsQcType As String
        Dim lsExpr As String
        Dim liRow As Integer
        Dim liRowVerQcPlan As Integer
        Dim liRows() As Integer
        ' Maps each QC type to its 0-based row in VerQcPlan. A QC type listed twice makes Add
        ' throw, and the Mtx_20 press handler reports that as an error.
        Dim llHasSetQcTypeRowVerQcPlanSL As New SortedList(Of String, Integer)
        ioMtx_30.LoadFromDataSource()

        For i As Integer = 0 To ioDt_VerQcPlan.Rows.Count - 1
            lsQcType = ioDt_VerQcPlan.GetValue("U_QcType", i)
            llHasSetQcTypeRowVerQcPlanSL.Add(lsQcType, i)
            ioDt_VerQcPlan.SetValue("U_ItemVer", i, lsItemVer)
            ioDt_VerQcPlan.SetValue("U_QcPlan", i, "")
            ioDt_VerQcPlan.SetValue("U_QcName", i, "")
            ioDt_VerQcPlan.SetValue("U_QcVer", i, "")
            ioDt_VerQcPlan.SetValue("U_QcCode", i, "")
        Next

        ' The version is placed between double quotes in a data-source filter expression, not in
        ' SQL.
        lsExpr = "[U_ItemVer]=""" & lsItemVer & """"
        liRows = iodbds_Q0182.SelectRecords(lsExpr)
        For i As Integer = 0 To liRows.Length - 1
            liRow = liRows(i)
            lsQcType = iodbds_Q0182.GetValue("U_QcType", liRow)
            ' Records for QC types missing from the grid are ignored.
            If llHasSetQcTypeRowVerQcPlanSL.ContainsKey(lsQcType) Then
                liRowVerQcPlan = llHasSetQcTypeRowVerQcPlanSL.Item(lsQcType)
                ioDt_VerQcPlan.SetValue("U_QcPlan", liRowVerQcPlan, iodbds_Q0182.GetValue("U_QcPlan", liRow))
                ioDt_VerQcPlan.SetValue("U_QcName", liRowVerQcPlan, iodbds_Q0182.GetValue("U_QcName", liRow))
                ioDt_VerQcPlan.SetValue("U_QcVer", liRowVerQcPlan, iodbds_Q0182.GetValue("U_QcVer", liRow))
                ioDt_VerQcPlan.SetValue("U_QcCode", liRowVerQcPlan, iodbds_Q0182.GetValue("U_QcCode", liRow))
            End If
        Next
        ioMtx_30.LoadFromDataSource()
    End Sub
    Private Sub SaveQcPlanToDbds(liRow As Integer)
        ' Matrix row liRow maps to table row liRow - 1. The GetValue calls below then read that
        ' row, because they pass no index.
        ioDt_VerQcPlan.Rows.Offset = liRow - 1
        ioMtx_30.GetLineData(liRow)

        Dim lsExpr As String
        Dim liRowDbds As Integer
        Dim lsItemVer As String = ioDt_VerQcPlan.GetValue("U_ItemVer")
        Dim lsQcType As String = ioDt_VerQcPlan.GetValue("U_QcType")
        lsExpr = "[U_ItemVer]=""" & lsItemVer & """ and [U_QcType]=""" & lsQcType & """"
        liRowDbds = iodbds_Q0182.SelectRecord(lsExpr)
        ' A value of -1 means no record matched. For example, a first plan for version V2 and type
        ' T1 inserts a new record.
        If liRowDbds > -1 Then
            iodbds_Q0182.SetValue("U_QcPlan", liRowDbds, ioDt_VerQcPlan.GetValue("U_QcPlan"))
            iodbds_Q0182.SetValue("U_QcName", liRowDbds, ioDt_VerQcPlan.GetValue("U_QcName"))
            iodbds_Q0182.SetValue("U_QcVer", liRowDbds, ioDt_VerQcPlan.GetValue("U_QcVer"))
            iodbds_Q0182.SetValue("U_QcCode", liRowDbds, ioDt_VerQcPlan.GetValue("U_QcCode"))
        Else
            iodbds_Q0182.InsertRecord(iodbds_Q0182.Size, True)
            ' After InsertRecord, the source's Offset points at the appended record, and that
            ' record is the one filled below.
            liRowDbds = iodbds_Q0182.Offset
            iodbds_Q0182.SetValue("U_ItemVer", liRowDbds, ioDt_VerQcPlan.GetValue("U_ItemVer"))
            iodbds_Q0182.SetValue("U_QcType", liRowDbds, ioDt_VerQcPlan.GetValue("U_QcType"))
            iodbds_Q0182.SetValue("U_QcPlan", liRowDbds, ioDt_VerQcPlan.GetValue("U_QcPlan"))
            iodbds_Q0182.SetValue("U_QcName", liRowDbds, ioDt_VerQcPlan.GetValue("U_QcName"))
            iodbds_Q0182.SetValue("U_QcVer", liRowDbds, ioDt_VerQcPlan.GetValue("U_QcVer"))
            iodbds_Q0182.SetValue("U_QcCode", liRowDbds, ioDt_VerQcPlan.GetValue("U_QcCode"))
        End If
    End Sub
    Private Sub LoadMtx40()
        Dim liRowDbds As Integer
        Dim liRowsDbds() As Integer

        If String.IsNullOrEmpty(isQcType) Then
            Exit Sub
        End If

        Try
            MyForm.Freeze(True)
            ioDt_PeriodPlan.Rows.Clear()

            liRowsDbds = iodbds_Q0183.SelectRecords("[U_QcType]=""" & isQcType & """")
            For i As Integer = 0 To liRowsDbds.Length - 1
                liRowDbds = liRowsDbds(i)
                ioDt_PeriodPlan.Rows.Add(1, True)
                ' LineId equals the row count after each add. For example, two stored records get
                ' 1 and 2, and the trailing blank row gets 3.
                ioDt_PeriodPlan.SetValue("LineId", ioDt_PeriodPlan.Rows.Count.ToString)
                ioDt_PeriodPlan.SetValue("U_QcType", isQcType)
                ioDt_PeriodPlan.SetValue("U_Period", iodbds_Q0183.GetValue("U_Period", liRowDbds))
                ioDt_PeriodPlan.SetValue("U_Unit", iodbds_Q0183.GetValue("U_Unit", liRowDbds))
                ioDt_PeriodPlan.SetValue("U_QcPlan", iodbds_Q0183.GetValue("U_QcPlan", liRowDbds))
                ioDt_PeriodPlan.SetValue("U_QcCode", iodbds_Q0183.GetValue("U_QcCode", liRowDbds))
                ioDt_PeriodPlan.SetValue("U_QcName", iodbds_Q0183.GetValue("U_QcName", liRowDbds))
                ioDt_PeriodPlan.SetValue("U_QcVer", iodbds_Q0183.GetValue("U_QcVer", liRowDbds))
                ioDt_PeriodPlan.SetValue("U_LastDate", iodbds_Q0183.GetValue("U_LastDate", liRowDbds))
            Next
            ioDt_PeriodPlan.Rows.Add(1, True)
            ioDt_PeriodPlan.SetValue("LineId", ioDt_PeriodPlan.Rows.Count.ToString)
            ioDt_PeriodPlan.SetValue("U_QcType", isQcType)

            ioMtx_40.LoadFromDataSource()
        Finally
            MyForm.Freeze(False)
        End Try
    End Sub
    Private Sub Q0180_On_Form_ModeChange(ByVal BeforeAction As Boolean, ByVal Mode As boUIExt.BoFormMode, ByRef BubbleEvent As Boolean) Handles Me.On_Form_ModeChange
        If Not BeforeAction AndAlso Mode = boUIExt.BoFormMode.fm_ADD_MODE Then
            LoadMtx10(String.Empty)
            LoadMtx30QcType()
        End If
    End Sub
    ''' <summary>
    ''' Returns True when a header row already exists for the item code. The choose-from-list
    ''' handler uses it to open that record instead of starting a new one.
    ''' </summary>
    Private Function IsItemQcExists(lsItemCode As String) As Boolean
        Dim lo_sql As boUIExt.DataTable = GetDataTable("Q0_Sql")
        lo_sql.ExecuteQuery("select 'A' from [@Q0180] t10 where Code = '" & Replace(lsItemCode, "'", "''") & "'")
        Return Not lo_sql.IsEmpty
    End Function
End Class
