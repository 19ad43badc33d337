' Maintains a quality-control form with a header in @Q0080 and three line sets: processes in
' @Q0081 shown in Mtx_10, characteristics in @Q0082 for every process, and sampling rows in @Q0083
' shown in Mtx_30, each with a Level of 1, 2 or 3. Mtx_20 is filled from the DTL data table:
' LoadMtx20 copies the selected process's characteristics into it, and row validation or combo
' changes copy edits back, matched through the DbLineId column. Choosing processes or
' characteristics from lists fills @Q0082 and adds level 2 or 3 sampling rows, and SyncSamplDetail
' pushes each sampling row's plan into the Sampling flags of processes and characteristics.
' Handlers that change @Q0083 flush Mtx_30 first and reload it afterwards, so unsaved grid edits
' survive. An attachment form of type B1250 is opened from AtchEntry, and its DocEntry is written
' back when that form closes.
Imports boCI.EClient
Imports boUIExt

''' <summary>
''' The On_* events handled through Me are members of the FormExt base class.
''' </summary>
Public Class Q0080
    Inherits FormExt

#Region "Class Member Declarations..."

    ''' <summary>
    ''' Form item with UID "1". After it is pressed, the first process row is selected again.
    ''' </summary>
    Private WithEvents ioBtn_OK As boUIExt.Button
    Private WithEvents ioCmb_QcRsltGp As boUIExt.ComboBox
    Private WithEvents ioEdit_AtchEntry As boUIExt.EditText
    Private WithEvents ioFld_10 As boUIExt.Folder
    Private WithEvents ioFld_20 As boUIExt.Folder
    Private WithEvents ioMtx_10 As boUIExt.Matrix
    Private WithEvents ioMtx_20 As boUIExt.Matrix
    Private WithEvents ioMtx_30 As boUIExt.Matrix
    ''' <summary>
    ''' Frame drawn around Mtx_30. On resize it stays 10 units wider and higher than that grid.
    ''' </summary>
    Private ioRec_01 As boUIExt.Rectangle
    Private iodbds_Q0080 As boUIExt.DBDataSource
    Private iodbds_Q0081 As boUIExt.DBDataSource
    ''' <summary>
    ''' Characteristic lines for all processes together, told apart by U_PcsNo.
    ''' </summary>
    Private iodbds_Q0082 As boUIExt.DBDataSource
    ''' <summary>
    ''' Sampling lines, filtered in several places by U_Level, U_PcsNo and U_CharCode.
    ''' </summary>
    Private iodbds_Q0083 As boUIExt.DBDataSource
    Private ioDtDtl As boUIExt.DataTable

#End Region

#Region "Initialization..."

#End Region

#Region "Form Event..."

    ''' <summary>
    ''' In the before phase, adjusts the value of an incoming LinkedButton. In the after phase,
    ''' binds item references, data sources and grid behaviour. Every other handler here uses these
    ''' fields, so they are assigned as soon as the form exists.
    ''' </summary>
    Private Sub Q0080_On_Form_Create(BeforeAction As Boolean, CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles Me.On_Form_Create

        If BeforeAction Then
            ' Only a LinkedButton passed as the first creation parameter is adjusted. Any other
            ' open does nothing in the before phase.
            If MyForm.Params.Count > 0 AndAlso TypeOf MyForm.Params(0).Value Is boUIExt.LinkedButton Then

                Dim loLnkBtn As boUIExt.LinkedButton = MyForm.Params(0).Value
                If loLnkBtn.ParamRelations.Count > 0 Then
                    Dim lsQcPlan As String
                    ' The plan is taken from the first relation only when its name or description
                    ' is "QcPlan". Otherwise lsQcPlan stays Nothing and the value is left alone
                    ' below.
                    If loLnkBtn.ParamRelations.Count >= 1 AndAlso (loLnkBtn.ParamRelations(0).ParamName = "QcPlan" OrElse loLnkBtn.ParamRelations(0).ParamDescription = "QcPlan") Then
                        lsQcPlan = loLnkBtn.ParamRelations(0).Value
                    End If

                    Dim lsQcVer As String
                    ' The version comes from the second relation when it is labelled "QcVer".
                    ' Otherwise the button's current ItemValue is used as the version.
                    If loLnkBtn.ParamRelations.Count >= 2 AndAlso (loLnkBtn.ParamRelations(1).ParamName = "QcVer" OrElse loLnkBtn.ParamRelations(1).ParamDescription = "QcVer") Then
                        lsQcVer = loLnkBtn.ParamRelations(1).Value
                    Else
                        lsQcVer = loLnkBtn.ItemValue
                    End If

                    If Not String.IsNullOrEmpty(lsQcPlan) Then
                        ' The link value becomes plan and version joined by a hyphen; plan "P1"
                        ' with version "3" gives "P1-3".
                        loLnkBtn.ItemValue = String.Concat(lsQcPlan, "-", lsQcVer)
                    End If
                End If
            End If
        Else
#Region "Initialize ItemReference..."

            ' Item UIDs bound to the WithEvents fields. The handlers declared with Handles on
            ' these fields respond only once the fields are assigned.
            ioBtn_OK = GetItemSpecific("1")
            ioCmb_QcRsltGp = GetItemSpecific("QcRsltGp")
            ioEdit_AtchEntry = GetItemSpecific("AtchEntry")
            ioFld_10 = GetItemSpecific("Fld10")
            ioFld_20 = GetItemSpecific("Fld20")
            ioMtx_10 = GetItemSpecific("Mtx_10")
            ioMtx_20 = GetItemSpecific("Mtx_20")
            ioMtx_30 = GetItemSpecific("Mtx_30")
            ioRec_01 = GetItemSpecific("R_10")
            ioDtDtl = MyForm.DataSources.DataTables("DTL")
#End Region

#Region "Initialize "
            ' The header and the three line tables are fetched once here and shared by every
            ' handler below.
            iodbds_Q0080 = GetDBDataSource("@Q0080")
            iodbds_Q0081 = GetDBDataSource("@Q0081")
            iodbds_Q0082 = GetDBDataSource("@Q0082")
            iodbds_Q0083 = GetDBDataSource("@Q0083")
            ' Each grid gets an automatic empty trailing row keyed on one column: PcsCode,
            ' CharName or Level. Later handlers strip such a blank last record before inserting,
            ' so new records do not land after it.
            ioMtx_10.SetAutoAddRow("PcsCode", True)
            ioMtx_10.SetSelectionModeEx(BoMatrixSelect.ms_Auto, False)
            ioMtx_10.AutoSelectRow = True
            ioMtx_10.CanDeleteRow = True

            ioMtx_20.SetAutoAddRow("CharName", True)
            ' Mtx_20 allows a single selected row, unlike the other two grids.
            ioMtx_20.SetSelectionModeEx(BoMatrixSelect.ms_Single, False)
            ioMtx_20.AutoSelectRow = True
            ioMtx_20.CanDeleteRow = True

            ioMtx_30.SetAutoAddRow("Level", True)
            ioMtx_30.SetSelectionModeEx(BoMatrixSelect.ms_Auto, False)
            ioMtx_30.AutoSelectRow = True
            ioMtx_30.CanDeleteRow = True

            ' Folder Fld10 is tied to pane 1 and Fld20 to pane 2. Selecting Fld10 opens the form
            ' on pane 1.
            ioFld_10.SetPane(1, True)
            ioFld_20.SetPane(2, True)
            ioFld_10.Select()
#End Region

        End If
    End Sub

    ''' <summary>
    ''' Lays the form out again after a resize, with Mtx_30 as the reference. Mtx_10 and Mtx_20 take
    ''' its top and split its height in two halves, with the LMtx_20 label between them. Example:
    ''' Mtx_30 at top 50 with height 400 gives Mtx_10 top 50 and height 180, the label top 233,
    ''' Mtx_20 top 250 and height 200, and a rectangle 410 high.
    ''' </summary>
    Private Sub Q0080_On_Form_Resize(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles Me.On_Form_Resize
        If pVal.BeforeAction = False Then
            ' With no items yet, the item fields are unset, so the layout step is skipped.
            If MyForm.Items.Count > 0 Then
                ioRec_01.Item.Width = ioMtx_30.Item.Width + 10
                ioRec_01.Item.Height = ioMtx_30.Item.Height + 10
                ioMtx_10.Item.Top = ioMtx_30.Item.Top
                ioMtx_10.Item.Width = ioMtx_30.Item.Width
                ioMtx_10.Item.Left = 10
                ioMtx_10.Item.Height = CInt(ioMtx_30.Item.Height / 2 - 20)
                GetItem("LMtx_20").Top = CInt(ioMtx_10.Item.Top + ioMtx_30.Item.Height / 2 - 17)
                GetItem("LMtx_20").Left = 10
                ioMtx_20.Item.Top = CInt(ioMtx_10.Item.Top + ioMtx_30.Item.Height / 2)
                ioMtx_20.Item.Width = ioMtx_30.Item.Width
                ioMtx_20.Item.Left = 10
                ioMtx_20.Item.Height = CInt(ioMtx_30.Item.Height / 2)
            End If
        End If
    End Sub

    ''' <summary>
    ''' After data loads, Mtx_30 cell editability is recomputed for the loaded levels, and the first
    ''' process row is selected. ioMtx_20_On_RowAdd needs that selection to stamp new characteristic
    ''' rows with a process number.
    ''' </summary>
    Private Sub Q0080_On_FormData_Load(pVal As BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles Me.On_FormData_Load
        If pVal.BeforeAction = False Then
            SetCellEditableMtx_30()
            If ioMtx_10.VisualRowCount > 0 Then
                ioMtx_10.SelectRow(1, True, False)
            End If
        End If
    End Sub

#End Region

#Region "取样单回填"
    '取样单回填
    Private Sub Q0080_On_Form_SonClose(BeforeAction As Boolean, SonForm As Form, ByRef BubbleEvent As Boolean) Handles Me.On_Form_SonClose
        ' Runs in the before phase of a child form's close, and only for a child that exists.
        If BeforeAction = True AndAlso SonForm IsNot Nothing Then
            If SonForm.TypeEx = "B1250" Then '取样单
                Dim iodbds As DBDataSource = SonForm.DataSources.DBDataSources("@B1250")
                Dim liAtchEntry As Integer
                ' A blank or non-numeric DocEntry parses to 0, and the header is then left
                ' unchanged.
                Integer.TryParse(iodbds.GetValue("DocEntry", 0), liAtchEntry)

                If liAtchEntry > 0 Then
                    iodbds_Q0080.SetValue("U_AtchEntry", 0, liAtchEntry.ToString)

                    ' Switching from OK to Update mode makes the form treat the new attachment
                    ' entry as a pending change.
                    If MyForm.Mode = BoFormMode.fm_OK_MODE Then
                        MyForm.Mode = BoFormMode.fm_UPDATE_MODE
                    End If
                End If
            End If

        End If
    End Sub
#End Region


#Region "Control Event..."

    ''' <summary>
    ''' Freeze stops the form repainting while the selection changes. Finally unfreezes it even when
    ''' an exception was written to the status bar.
    ''' </summary>
    Private Sub ioBtn_OK_On_Pressed(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn_OK.On_Pressed
        MyForm.Freeze(True)
        Try
            If pVal.BeforeAction = False Then
                ' Selecting row 1 after the press keeps a process row selected once the button's
                ' own action has run.
                If ioMtx_10.VisualRowCount > 0 Then
                    ioMtx_10.SelectRow(1, True, False)
                End If
            End If
        Catch ex As Exception
            MyApplication.SetStatusBarMessage(ex.ToString)
        Finally
            MyForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the attachment form for the stored entry. An empty or non-numeric U_AtchEntry opens it
    ''' with DocEntry 0.
    ''' </summary>
    Private Sub ioEdit_AtchEntry_On_DoubleClick(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioEdit_AtchEntry.On_DoubleClick
        If pVal.BeforeAction = False Then
            Dim liAtchEntry As Integer
            Integer.TryParse(iodbds_Q0080.GetValue("U_AtchEntry", 0), liAtchEntry)
            OpenAttachmentForm(liAtchEntry)
        End If
    End Sub

#End Region

#Region "Ioverview"
    Private Sub ioMtx_10_On_ChooseFromList(FormUID As String, pVal As ChooseFromListEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_10.On_ChooseFromList
        If pVal.BeforeAction = False AndAlso pVal.AffectsRowCount > 0 Then
            Dim ioDtTemp As boUIExt.DataTable = GetDataTable("Q0_Sql")

            ' Flush first, so edits typed into Mtx_30 reach @Q0083 before records are removed and
            ' inserted. The reload at the end then shows the merged result.
            ioMtx_30.FlushToDataSource()
            ' Drops the blank auto row at the end of @Q0083 so new records follow real data.
            ' AddAutoRow puts a blank row back after the reload.
            If iodbds_Q0083.Size > 0 AndAlso String.IsNullOrEmpty(iodbds_Q0083.GetValue("U_Level", iodbds_Q0083.Size - 1)) Then
                iodbds_Q0083.RemoveRecord(iodbds_Q0083.Size - 1)
            End If
            Dim lsSampling As String
            For liRow As Integer = pVal.Row - 1 To pVal.Row + pVal.AffectsRowCount - 2

                lsSampling = iodbds_Q0081.GetValue("U_Sampling", liRow)
                ' Clears every level 2 and level 3 sampling row of this process but keeps level 1
                ' rows, so choosing a process again leaves no stale rows. U_PcsNo is placed
                ' unquoted in the filter.
                iodbds_Q0083.RemoveRecords("[U_Level]<>1 and [U_PcsNo]=" & iodbds_Q0081.GetValue("U_PcsNo", liRow))
                ' A process flagged for sampling gets one level 2 row. Its plan fields come from
                ' the chosen list record at the matching offset.
                If lsSampling = "Y" Then

                    iodbds_Q0083.InsertRecord(iodbds_Q0083.Size, True)
                    ' LineId is recomputed from the current maximum for each insert, so
                    ' consecutive inserts keep increasing.
                    iodbds_Q0083.SetValue("LineId", Convert.ToString(GetMaxId(iodbds_Q0083, "LineId") + 1))
                    iodbds_Q0083.SetValue("U_Level", "2")
                    iodbds_Q0083.SetValue("U_PcsNo", iodbds_Q0081.GetValue("U_PcsNo", liRow))
                    iodbds_Q0083.SetValue("U_PcsCode", iodbds_Q0081.GetValue("U_PcsCode", liRow))
                    iodbds_Q0083.SetValue("U_PcsDesp", iodbds_Q0081.GetValue("U_PcsDesp", liRow))
                    iodbds_Q0083.SetValue("U_SamplPlan", pVal.SelectedObjects.GetValue("U_SamplPlan", liRow - pVal.Row + 1))
                    iodbds_Q0083.SetValue("U_SamplName", pVal.SelectedObjects.GetValue("U_SamplName", liRow - pVal.Row + 1))
                    iodbds_Q0083.SetValue("U_SamplType", pVal.SelectedObjects.GetValue("U_SamplType", liRow - pVal.Row + 1))
                    iodbds_Q0083.SetValue("U_SamplRate", pVal.SelectedObjects.GetValue("U_SamplRate", liRow - pVal.Row + 1))
                    iodbds_Q0083.SetValue("U_Dstructive", pVal.SelectedObjects.GetValue("U_Dstructive", liRow - pVal.Row + 1))
                End If

                ' Only processes with ChkAll set to "Y" have their characteristics replaced from
                ' master data. For any other process, @Q0082 is left as it is.
                If iodbds_Q0081.GetValue("U_ChkAll", liRow) = "Y" Then
                    Dim liPcsNo As Integer
                    Integer.TryParse(iodbds_Q0081.GetValue("U_PcsNo", liRow), liPcsNo)
                    ' Removes every characteristic of this process before refilling, so choosing
                    ' the same process twice does not duplicate rows.
                    iodbds_Q0082.RemoveRecords("[U_PcsNo]=" & liPcsNo.ToString())

                    Dim lsPcsCode As String = iodbds_Q0081.GetValue("U_PcsCode", liRow)
                    If Not String.IsNullOrEmpty(lsPcsCode) Then
                        ' Reads the process code's characteristics from @Q0041 joined to @Q0060 on
                        ' U_CharCode. The result group falls back to @Q0060's value when @Q0041
                        ' leaves it blank. Single quotes in the code are doubled inside the
                        ' literal.
                        Dim lsSql As String = "select t10.U_CharCode, t10.U_CharName, t10.U_Judge,t10.U_RangeType, t10.U_LowLimit, t10.U_UpLimit, t11.U_Sampling, 
	                                    t11.U_SamplPlan, t11.U_SamplName, t11.U_SamplType, t11.U_SamplRate, t11.U_Dstructive, t11.U_JudgeStd, 
                                        case when isnull(t10.U_QcRsltGp, '') = '' then t11.U_QcRsltGp else t10.U_QcRsltGp end U_QcRsltGp,
                                        t10.U_FixedValue,t10.U_UndValue,t10.U_Standard,t10.U_CheckMode,t10.U_CheckFreq,t10.U_CheckFQty,t10.U_ReCheckFr
                                    from [@Q0041] t10 inner join [@Q0060] t11 on t10.U_CharCode = t11.Code 
                                    where t10.Code = '" & Replace(lsPcsCode, "'", "''") & "'"
                        ioDtTemp.ExecuteQuery(lsSql)
                        If Not ioDtTemp.IsEmpty Then '明细数据
                            ' The same blank-tail removal as for @Q0083, applied to the
                            ' characteristic records.
                            If iodbds_Q0082.Size > 0 AndAlso String.IsNullOrEmpty(iodbds_Q0082.GetValue("U_CharCode", iodbds_Q0082.Size - 1)) Then
                                iodbds_Q0082.RemoveRecord(iodbds_Q0082.Size - 1)
                            End If
                            ' LineIds for the new characteristics run consecutively from one above
                            ' the current maximum; a maximum of 7 gives 8, 9, 10.
                            Dim liMaxLineId As Integer = GetMaxId(iodbds_Q0082, "LineId") + 1
                            For liRow2 As Integer = 0 To ioDtTemp.Rows.Count - 1
                                iodbds_Q0082.InsertRecord(iodbds_Q0082.Size, True)
                                iodbds_Q0082.SetValue("LineId", liMaxLineId.ToString)
                                iodbds_Q0082.SetValue("U_PcsNo", liPcsNo.ToString)
                                iodbds_Q0082.SetValue("U_CharCode", ioDtTemp.GetValue("U_CharCode", liRow2))
                                iodbds_Q0082.SetValue("U_CharName", ioDtTemp.GetValue("U_CharName", liRow2))
                                iodbds_Q0082.SetValue("U_JudgeStd", ioDtTemp.GetValue("U_JudgeStd", liRow2))
                                iodbds_Q0082.SetValue("U_Judge", ioDtTemp.GetValue("U_Judge", liRow2))
                                iodbds_Q0082.SetValue("U_QcRsltGp", ioDtTemp.GetValue("U_QcRsltGp", liRow2))
                                iodbds_Q0082.SetValue("U_RangeType", ioDtTemp.GetValue("U_RangeType", liRow2))
                                iodbds_Q0082.SetValue("U_LowLimit", ioDtTemp.GetValue("U_LowLimit", liRow2))
                                iodbds_Q0082.SetValue("U_UpLimit", ioDtTemp.GetValue("U_UpLimit", liRow2))
                                iodbds_Q0082.SetValue("U_FixedValue", ioDtTemp.GetValue("U_FixedValue", liRow2))
                                iodbds_Q0082.SetValue("U_UndValue", ioDtTemp.GetValue("U_UndValue", liRow2))
                                iodbds_Q0082.SetValue("U_Standard", ioDtTemp.GetValue("U_Standard", liRow2))
                                iodbds_Q0082.SetValue("U_CheckMode", ioDtTemp.GetValue("U_CheckMode", liRow2))
                                iodbds_Q0082.SetValue("U_CheckFreq", ioDtTemp.GetValue("U_CheckFreq", liRow2))
                                iodbds_Q0082.SetValue("U_CheckFQty", ioDtTemp.GetValue("U_CheckFQty", liRow2))
                                iodbds_Q0082.SetValue("U_ReCheckFr", ioDtTemp.GetValue("U_ReCheckFr", liRow2))

                                ' A sampled process marks all its characteristics as sampled.
                                ' Under a process that is not sampled, each characteristic keeps
                                ' the flag from master data.
                                If lsSampling = "Y" Then
                                    iodbds_Q0082.SetValue("U_Sampling", "Y")
                                Else
                                    iodbds_Q0082.SetValue("U_Sampling", ioDtTemp.GetValue("U_Sampling", liRow2))
                                End If
                                liMaxLineId += 1

                                ' A characteristic flagged in master data, under a process that is
                                ' not sampled, gets a level 3 sampling row with the plan from
                                ' master data. No level 3 row is added when the process has its
                                ' own level 2 row.
                                If lsSampling <> "Y" AndAlso ioDtTemp.GetValue("U_Sampling", liRow2) = "Y" Then
                                    iodbds_Q0083.InsertRecord(iodbds_Q0083.Size, True)
                                    iodbds_Q0083.SetValue("LineId", Convert.ToString(GetMaxId(iodbds_Q0083, "LineId") + 1))
                                    iodbds_Q0083.SetValue("U_Level", "3")
                                    iodbds_Q0083.SetValue("U_PcsNo", iodbds_Q0081.GetValue("U_PcsNo", liRow))
                                    iodbds_Q0083.SetValue("U_PcsCode", iodbds_Q0081.GetValue("U_PcsCode", liRow))
                                    iodbds_Q0083.SetValue("U_PcsDesp", iodbds_Q0081.GetValue("U_PcsDesp", liRow))
                                    iodbds_Q0083.SetValue("U_CharCode", ioDtTemp.GetValue("U_CharCode", liRow2))
                                    iodbds_Q0083.SetValue("U_CharName", ioDtTemp.GetValue("U_CharName", liRow2))
                                    iodbds_Q0083.SetValue("U_SamplPlan", ioDtTemp.GetValue("U_SamplPlan", liRow2))
                                    iodbds_Q0083.SetValue("U_SamplName", ioDtTemp.GetValue("U_SamplName", liRow2))
                                    iodbds_Q0083.SetValue("U_SamplType", ioDtTemp.GetValue("U_SamplType", liRow2))
                                    iodbds_Q0083.SetValue("U_SamplRate", ioDtTemp.GetValue("U_SamplRate", liRow2))
                                    iodbds_Q0083.SetValue("U_Dstructive", ioDtTemp.GetValue("U_Dstructive", liRow2))
                                End If

                            Next
                        End If
                    End If
                End If

            Next

            ' Refreshes Mtx_20 for the first chosen row and shows the rebuilt @Q0083. Per-level
            ' editability is then applied again to the reloaded rows.
            Try
                MyForm.Freeze(True)
                LoadMtx20(pVal.Row)
                ioMtx_30.LoadFromDataSource()
                ioMtx_30.AddAutoRow()
                SetCellEditableMtx_30()
            Catch ioEx As Exception
                MyApplication.SetStatusBarMessage(ioEx.ToString)
            Finally
                MyForm.Freeze(False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A new process row gets LineId max+1 and PcsNo max+10, so existing process numbers 10 and 20
    ''' give the new row 30. GetLineData copies the grid row into the data source at the set offset,
    ''' and SetLineData writes the stamped values back to the grid.
    ''' </summary>
    Private Sub ioMtx_10_On_RowAdd(BeforeAction As Boolean, FormUID As String, ItemUID As String, StartRow As Integer, RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioMtx_10.On_RowAdd
        If BeforeAction = False Then
            iodbds_Q0081.Offset = StartRow - 1
            ioMtx_10.GetLineData(StartRow)
            iodbds_Q0081.SetValue("LineId", Convert.ToString(GetMaxId(iodbds_Q0081, "LineId") + 1))
            iodbds_Q0081.SetValue("U_PcsNo", Convert.ToString(GetMaxId(iodbds_Q0081, "U_PcsNo") + 10))
            ioMtx_10.SetLineData(StartRow)
        End If
    End Sub

    ''' <summary>
    ''' Each change of process row refills Mtx_20 with that process's characteristics.
    ''' </summary>
    Private Sub ioMtx_10_On_RowChange(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_10.On_RowChange
        If pVal.BeforeAction = False Then
            Try
                MyForm.Freeze(True)
                LoadMtx20(pVal.Row)
            Catch ioEx As Exception
                MyApplication.SetStatusBarMessage(ioEx.ToString)
            Finally
                MyForm.Freeze(False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs before the delete so the row's PcsNo can still be read. All characteristics of that
    ''' process and its level 2 and 3 sampling rows are then removed, and Mtx_20 is emptied.
    ''' </summary>
    Private Sub ioMtx_10_On_RowDelete(BeforeAction As Boolean, FormUID As String, ItemUID As String, StartRow As Integer, RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioMtx_10.On_RowDelete
        If BeforeAction = True Then
            iodbds_Q0081.Offset = StartRow - 1
            ioMtx_10.GetLineData(StartRow)
            Dim liPcsNo As Integer
            Integer.TryParse(iodbds_Q0081.GetValue("U_PcsNo"), liPcsNo)
            iodbds_Q0082.RemoveRecords("[U_PcsNo]=" & liPcsNo.ToString())
            ioDtDtl.Rows.Clear()
            ioMtx_20.LoadFromDataSource()

            '同时删联级次数不是1的数据层
            ioMtx_30.FlushToDataSource()
            iodbds_Q0083.RemoveRecords("[U_PcsNo]=" & liPcsNo.ToString() & " and [U_Level]<>1")
            ioMtx_30.LoadFromDataSource()
        End If
    End Sub
#End Region

#Region "Project"

    Private Sub ioMtx_20_On_ChooseFromList(FormUID As String, pVal As ChooseFromListEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_ChooseFromList
        If pVal.BeforeAction = False AndAlso pVal.AffectsRowCount > 0 Then
            Dim ioDtTemp As boUIExt.DataTable = GetDataTable("Q0_Sql")
            Dim lsSampling As String
            ' SelectRecord gives the index of the matching record, or -1 when no process has that
            ' number.
            Dim liRow As Integer = iodbds_Q0081.SelectRecord("[U_PcsNo]=" & ioDtDtl.GetValue("U_PcsNo", pVal.Row - 1))
            ioMtx_30.FlushToDataSource()
            If iodbds_Q0083.Size > 0 AndAlso String.IsNullOrEmpty(iodbds_Q0083.GetValue("U_Level", iodbds_Q0083.Size - 1)) Then
                iodbds_Q0083.RemoveRecord(iodbds_Q0083.Size - 1)
            End If
            For liRow2 As Integer = pVal.Row - 1 To pVal.Row + pVal.AffectsRowCount - 2
                lsSampling = ioDtDtl.GetValue("U_Sampling", liRow2)
                ' The CharCode is wrapped in double quotes in the filter, while PcsNo is compared
                ' as a bare number.
                iodbds_Q0083.RemoveRecords("[U_Level]=3 and [U_PcsNo]=" & ioDtDtl.GetValue("U_PcsNo", liRow2) & " and [U_CharCode]=" & """" + ioDtDtl.GetValue("U_CharCode", liRow2) + """")
                ' The Sampling flag of the DTL row decides whether a level 3 row is added again.
                ' Its plan fields come from the chosen list record.
                If lsSampling = "Y" Then
                    iodbds_Q0083.InsertRecord(iodbds_Q0083.Size, True)
                    iodbds_Q0083.SetValue("LineId", Convert.ToString(GetMaxId(iodbds_Q0083, "LineId") + 1))
                    iodbds_Q0083.SetValue("U_Level", "3")
                    iodbds_Q0083.SetValue("U_PcsNo", ioDtDtl.GetValue("U_PcsNo", liRow2))
                    iodbds_Q0083.SetValue("U_PcsCode", iodbds_Q0081.GetValue("U_PcsCode", liRow))
                    iodbds_Q0083.SetValue("U_PcsDesp", iodbds_Q0081.GetValue("U_PcsDesp", liRow))
                    iodbds_Q0083.SetValue("U_CharCode", ioDtDtl.GetValue("U_CharCode", liRow2))
                    iodbds_Q0083.SetValue("U_CharName", ioDtDtl.GetValue("U_CharName", liRow2))
                    iodbds_Q0083.SetValue("U_SamplPlan", pVal.SelectedObjects.GetValue("U_SamplPlan", liRow2 - pVal.Row + 1))
                    iodbds_Q0083.SetValue("U_SamplName", pVal.SelectedObjects.GetValue("U_SamplName", liRow2 - pVal.Row + 1))
                    iodbds_Q0083.SetValue("U_SamplType", pVal.SelectedObjects.GetValue("U_SamplType", liRow2 - pVal.Row + 1))
                    iodbds_Q0083.SetValue("U_SamplRate", pVal.SelectedObjects.GetValue("U_SamplRate", liRow2 - pVal.Row + 1))
                    iodbds_Q0083.SetValue("U_Dstructive", pVal.SelectedObjects.GetValue("U_Dstructive", liRow2 - pVal.Row + 1))
                End If
            Next
#Region "Load Matrix 30"
            Try
                MyForm.Freeze(True)
                ' Shows the rebuilt @Q0083 with a fresh blank tail row and per-level editability.
                ioMtx_30.LoadFromDataSource()
                ioMtx_30.AddAutoRow()
                SetCellEditableMtx_30()
            Catch ioEx As Exception
                MyApplication.SetStatusBarMessage(ioEx.ToString)
            Finally
                MyForm.Freeze(False)
            End Try
#End Region
        End If
    End Sub

    ''' <summary>
    ''' A press in the Judge column re-evaluates whether that row's LowLimit and UpLimit cells can
    ''' be edited.
    ''' </summary>
    Private Sub ioMtx_20_On_Pressed(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_Pressed
        If pVal.BeforeAction = False Then
            If pVal.ColUID = "Judge" Then
                SetCellEditableMtx_20(pVal.Row)
            End If
        End If
    End Sub

    Private Sub ioMtx_20_On_RowAdd(BeforeAction As Boolean, FormUID As String, ItemUID As String, StartRow As Integer, RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_RowAdd
        If BeforeAction = False Then
            ' A characteristic row belongs to the process selected in Mtx_10. With no valid
            ' selection, the new row is left unstamped.
            Dim lirow As Integer = ioMtx_10.GetNextSelectedRow(0, BoOrderType.ot_RowOrder)
            Dim liPcsNo As Integer
            If lirow <= 0 OrElse lirow > ioMtx_10.VisualRowCount Then
            Else
                Integer.TryParse(ioMtx_10.GetValue("PcsNo", lirow), liPcsNo)
                ioDtDtl.Rows.Offset = StartRow - 1
                ioMtx_20.GetLineData(StartRow)
                ioDtDtl.SetValue("LineId", Convert.ToString(GetMaxId(ioDtDtl, "LineId") + 1))
                ioDtDtl.SetValue("U_PcsNo", liPcsNo.ToString())
                ' DbLineId -1 marks the row as not yet stored in @Q0082, so the next validation or
                ' combo change inserts a record for it.
                ioDtDtl.SetValue("DbLineId", "-1")

                ioMtx_20.SetLineData(StartRow)
            End If
        End If
    End Sub

    Private Sub ioMtx_20_On_RowValidate(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_RowValidate
        If pVal.BeforeAction = False Then
            ioDtDtl.Rows.Offset = pVal.Row - 1
            ioMtx_20.GetLineData(pVal.Row)
            Dim liPcsNo As Integer
            Integer.TryParse(ioDtDtl.GetValue("U_PcsNo"), liPcsNo)
            Dim lsCharCode As String = ioDtDtl.GetValue("U_CharCode")
            If Not String.IsNullOrEmpty(lsCharCode) Then
                Dim liLineIdQ0082 As Integer
                Integer.TryParse(ioDtDtl.GetValue("DbLineId"), liLineIdQ0082)
                Dim liRowQ0082 As Integer
                liRowQ0082 = iodbds_Q0082.SelectRecord("[LineId]=" & liLineIdQ0082.ToString)
                If liRowQ0082 > -1 Then
                    iodbds_Q0082.Offset = liRowQ0082
                Else
                    ' Removes a blank tail record first, so the appended record sits right after
                    ' real data.
                    If iodbds_Q0082.Size > 0 AndAlso String.IsNullOrEmpty(iodbds_Q0082.GetValue("U_CharCode", iodbds_Q0082.Size - 1)) Then
                        iodbds_Q0082.RemoveRecord(iodbds_Q0082.Size - 1)
                    End If
                    liLineIdQ0082 = GetMaxId(iodbds_Q0082, "LineId") + 1
                    iodbds_Q0082.InsertRecord(iodbds_Q0082.Size, True)
                    iodbds_Q0082.SetValue("LineId", liLineIdQ0082.ToString)
                    iodbds_Q0082.SetValue("U_PcsNo", ioDtDtl.GetValue("U_PcsNo"))

                    ioDtDtl.SetValue("DbLineId", liLineIdQ0082.ToString)
                    ioMtx_20.SetLineData(pVal.Row)
                End If
                iodbds_Q0082.SetValue("U_CharCode", ioDtDtl.GetValue("U_CharCode"))
                iodbds_Q0082.SetValue("U_CharName", ioDtDtl.GetValue("U_CharName"))
                iodbds_Q0082.SetValue("U_JudgeStd", ioDtDtl.GetValue("U_JudgeStd"))
                iodbds_Q0082.SetValue("U_QcRsltGp", ioDtDtl.GetValue("U_QcRsltGp"))
                ' Limit, fixed, undefined and check-quantity values pass through GetStandardStr
                ' before they are stored. The other fields are copied as they are.
                iodbds_Q0082.SetValue("U_UpLimit", GetStandardStr(ioDtDtl.GetValue("U_UpLimit")))
                iodbds_Q0082.SetValue("U_LowLimit", GetStandardStr(ioDtDtl.GetValue("U_LowLimit")))
                iodbds_Q0082.SetValue("U_RangeType", ioDtDtl.GetValue("U_RangeType"))
                iodbds_Q0082.SetValue("U_LowLimit", GetStandardStr(ioDtDtl.GetValue("U_LowLimit")))
                iodbds_Q0082.SetValue("U_UpLimit", GetStandardStr(ioDtDtl.GetValue("U_UpLimit")))
                iodbds_Q0082.SetValue("U_FixedValue", GetStandardStr(ioDtDtl.GetValue("U_FixedValue")))
                iodbds_Q0082.SetValue("U_UndValue", GetStandardStr(ioDtDtl.GetValue("U_UndValue")))
                iodbds_Q0082.SetValue("U_Standard", ioDtDtl.GetValue("U_Standard"))
                iodbds_Q0082.SetValue("U_CheckMode", ioDtDtl.GetValue("U_CheckMode"))
                iodbds_Q0082.SetValue("U_CheckFreq", ioDtDtl.GetValue("U_CheckFreq"))
                iodbds_Q0082.SetValue("U_CheckFQty", GetStandardStr(ioDtDtl.GetValue("U_CheckFQty")))
                iodbds_Q0082.SetValue("U_ReCheckFr", ioDtDtl.GetValue("U_ReCheckFr"))
            End If
        End If
    End Sub
    Private Sub ioMtx_20_On_RowDelete(BeforeAction As Boolean, FormUID As String, ItemUID As String, StartRow As Integer, RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_RowDelete
        If BeforeAction = True Then
            ioDtDtl.Rows.Offset = StartRow - 1
            ioMtx_20.GetLineData(StartRow)
            Dim liPcsNo As Integer
            Integer.TryParse(ioDtDtl.GetValue("U_PcsNo"), liPcsNo)
            Dim lsCharCode As String = ioDtDtl.GetValue("U_CharCode")
            If Not String.IsNullOrEmpty(lsCharCode) Then
                ioMtx_30.FlushToDataSource()
                iodbds_Q0082.RemoveRecords("[U_PcsNo]=" & liPcsNo.ToString & " and [U_CharCode]=" & """" + lsCharCode + """")
                iodbds_Q0083.RemoveRecords("[U_PcsNo]=" & liPcsNo.ToString & " and [U_CharCode]=" & """" + lsCharCode + """ and [U_Level]=3")
                ioMtx_30.LoadFromDataSource()
            End If
        End If
    End Sub

    Private Sub ioMtx_20_On_ComboSelect(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_ComboSelect
        If pVal.BeforeAction = False AndAlso pVal.ItemChanged AndAlso pVal.Row > 0 Then
            ioDtDtl.Rows.Offset = pVal.Row - 1
            ioMtx_20.GetLineData(pVal.Row)
            Dim liPcsNo As Integer
            Integer.TryParse(ioDtDtl.GetValue("U_PcsNo"), liPcsNo)
            Dim lsCharCode As String = ioDtDtl.GetValue("U_CharCode")
            If Not String.IsNullOrEmpty(lsCharCode) Then
                Dim liLineIdQ0082 As Integer
                Integer.TryParse(ioDtDtl.GetValue("DbLineId"), liLineIdQ0082)
                Dim liRowQ0082 As Integer
                liRowQ0082 = iodbds_Q0082.SelectRecord("[LineId]=" & liLineIdQ0082.ToString)
                If liRowQ0082 > -1 Then
                    iodbds_Q0082.Offset = liRowQ0082
                Else
                    If iodbds_Q0082.Size > 0 AndAlso String.IsNullOrEmpty(iodbds_Q0082.GetValue("U_CharCode", iodbds_Q0082.Size - 1)) Then
                        iodbds_Q0082.RemoveRecord(iodbds_Q0082.Size - 1)
                    End If
                    liLineIdQ0082 = GetMaxId(iodbds_Q0082, "LineId") + 1
                    iodbds_Q0082.InsertRecord(iodbds_Q0082.Size, True)
                    iodbds_Q0082.SetValue("LineId", liLineIdQ0082.ToString)
                    iodbds_Q0082.SetValue("U_PcsNo", ioDtDtl.GetValue("U_PcsNo"))


                    ioDtDtl.SetValue("DbLineId", liLineIdQ0082.ToString)
                    ioMtx_20.SetLineData(pVal.Row)
                End If
                iodbds_Q0082.SetValue("U_QcRsltGp", ioDtDtl.GetValue("U_QcRsltGp"))
            End If
        End If
    End Sub
#End Region

#Region "Detail"

    ''' <summary>
    ''' A new sampling row gets only LineId max+1. Level and the remaining fields are entered in the
    ''' grid.
    ''' </summary>
    Private Sub ioMtx_30_On_RowAdd(BeforeAction As Boolean, FormUID As String, ItemUID As String, StartRow As Integer, RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioMtx_30.On_RowAdd
        If BeforeAction = False Then
            iodbds_Q0083.Offset = StartRow - 1
            ioMtx_30.GetLineData(StartRow)
            iodbds_Q0083.SetValue("LineId", Convert.ToString(GetMaxId(iodbds_Q0083, "LineId") + 1))
            ioMtx_30.SetLineData(StartRow)
        End If
    End Sub

    ''' <summary>
    ''' Changing a row's Level updates which of its cells are editable and spreads its sampling plan
    ''' into the Sampling flags.
    ''' </summary>
    Private Sub ioMtx_30_On_ComboSelect(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_30.On_ComboSelect
        If pVal.BeforeAction = False Then
            If pVal.ColUID = "Level" AndAlso pVal.ItemChanged Then
                SetCellEditableMtx_30(pVal.Row)
                SyncSamplDetail(pVal.Row)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Before the list opens, replaces its query with literal rows built from data in memory, so
    ''' unsaved lines can be chosen. The seed select with "where 1 = 0" returns nothing but fixes
    ''' the columns. Each candidate is appended with "union all", and the first column numbers
    ''' candidates from 1.
    ''' </summary>
    Private Sub ioMtx_30_On_ChooseFromList(FormUID As String, pVal As ChooseFromListEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_30.On_ChooseFromList
        If pVal.BeforeAction Then
            If pVal.SelectedForm Is Nothing Then
                If pVal.ColUID = "PcsCode" Then
                    Dim loCfl As ChooseFromList = pVal.ChooseFromList
                    Dim lsSql As String = "select LineId, U_PcsCode, U_PcsDesp, U_PcsNo from [@Q0081] where 1 = 0" & vbCrLf
                    '待增加的产品信息过滤
                    Dim liLevel As Integer, liPcsNo As Integer
                    Dim liLevel2PcsNos As New List(Of Integer)
                    ' Process numbers that already own a level 2 row in Mtx_30 are excluded.
                    For liRow As Integer = 1 To Me.ioMtx_30.VisualRowCount
                        Integer.TryParse(ioMtx_30.GetValue("Level", liRow), liLevel)
                        If liLevel = 2 Then
                            Integer.TryParse(ioMtx_30.GetValue("PcsNo", liRow), liPcsNo)
                            liLevel2PcsNos.Add(liPcsNo)
                        End If
                    Next

                    Dim liLine As Integer = 1
                    Dim lsPcsCode As String, lsPcsDesp As String
                    ' Mtx_10 is flushed so processes still being edited are in @Q0081. Example:
                    ' processes 10, 20 and 30 with a level 2 row for 20 give candidate 1 for
                    ' process 10 and candidate 2 for 30. Process number 0, or one that does not
                    ' parse, is never offered.
                    ioMtx_10.FlushToDataSource()
                    For liRow As Integer = 0 To iodbds_Q0081.Size - 1
                        Integer.TryParse(iodbds_Q0081.GetValue("U_PcsNo", liRow), liPcsNo)
                        If liPcsNo > 0 AndAlso Not liLevel2PcsNos.Contains(liPcsNo) Then
                            lsPcsCode = iodbds_Q0081.GetValue("U_PcsCode", liRow)
                            lsPcsDesp = iodbds_Q0081.GetValue("U_PcsDesp", liRow)
                            lsSql = lsSql & "union all" & vbCrLf &
                                    "select " & Convert.ToString(liLine) & ",'" & Replace(lsPcsCode, "'", "''") & "','" & Replace(lsPcsDesp, "'", "''") & "'," & Convert.ToString(liPcsNo)
                            liLine += 1
                        End If
                    Next
                    loCfl.FullSQL = lsSql
                End If

                If pVal.ColUID = "CharCode" Then
                    If pVal.SelectedForm Is Nothing Then
                        Dim loCfl As ChooseFromList = pVal.ChooseFromList
                        Dim lsSql As String = "select LineId, U_PcsNo, U_PcsCode, U_PcsDesp, U_CharCode, U_CharName from [@Q0083] where 1=0"

                        '待增加的行信息过滤
                        Dim lsMtxCharCode As String, liLevel As Integer, liPcsNo As Integer
                        ' Collects the key "PcsNo-CharCode" of every level 3 row, so a process and
                        ' characteristic pair that is already sampled is left out.
                        Dim loLevel3Keys As New ArrayList
                        For liRow As Integer = 1 To Me.ioMtx_30.VisualRowCount
                            Integer.TryParse(ioMtx_30.GetValue("Level", liRow), liLevel)
                            If liLevel = 3 Then
                                Integer.TryParse(ioMtx_30.GetValue("PcsNo", liRow), liPcsNo)
                                lsMtxCharCode = ioMtx_30.GetValue("CharCode", liRow)
                                loLevel3Keys.Add(Convert.ToString(liPcsNo) & "-" & lsMtxCharCode)
                            End If
                        Next

                        Dim liLine As Integer = 1
                        Dim lsPcsCode As String, lsPcsDesp As String
                        Dim lsCharCode As String, lsCharName As String
                        Dim loLine As New SortedList
                        ioMtx_10.FlushToDataSource()
                        For liRow As Integer = 0 To iodbds_Q0081.Size - 1
                            Integer.TryParse(iodbds_Q0081.GetValue("U_PcsNo", liRow), liPcsNo)
                            ' Maps each process number to its @Q0081 index so code and description
                            ' can be looked up. SortedList.Add throws when two records share the
                            ' same PcsNo.
                            loLine.Add(liPcsNo, liRow)
                        Next
                        For liRow As Integer = 0 To iodbds_Q0082.Size - 1
                            Integer.TryParse(iodbds_Q0082.GetValue("U_PcsNo", liRow), liPcsNo)
                            lsCharCode = iodbds_Q0082.GetValue("U_CharCode", liRow)

                            If Not loLevel3Keys.Contains(Convert.ToString(liPcsNo) & "-" & lsCharCode) AndAlso liPcsNo > 0 Then
                                lsCharName = iodbds_Q0082.GetValue("U_CharName", liRow)
                                ' Moves the @Q0081 offset to the owning process, so the GetValue
                                ' calls without a row index read its code and description.
                                iodbds_Q0081.Offset = CInt(loLine(liPcsNo))
                                lsPcsCode = iodbds_Q0081.GetValue("U_PcsCode")
                                lsPcsDesp = iodbds_Q0081.GetValue("U_PcsDesp")

                                lsSql = lsSql & vbCrLf & "union all" & vbCrLf &
                                        "                                     select " & Convert.ToString(liLine) & "," & Convert.ToString(liPcsNo) & "," & vbCrLf &
                                        "                                    '" & Replace(lsPcsCode, "'", "''") & "','" & Replace(lsPcsDesp, "'", "''") & "','" & Replace(lsCharCode, "'", "''") & "','" & Replace(lsCharName, "'", "''") & "'"
                                liLine += 1
                            End If
                        Next
                        loCfl.FullSQL = lsSql
                    End If


                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A validated sampling row spreads its plan into the Sampling flags.
    ''' </summary>
    Private Sub ioMtx_30_On_RowValidate(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_30.On_RowValidate
        If pVal.BeforeAction = False Then
            SyncSamplDetail(pVal.Row)
        End If
    End Sub

    ''' <summary>
    ''' After a sampling row is deleted, the flags are rebuilt from scratch: every process and
    ''' characteristic is reset to "N", then each remaining Mtx_30 row is synced. The reset is
    ''' needed because SyncSamplDetail only ever sets "Y".
    ''' </summary>
    Private Sub ioMtx_30_On_RowDelete(BeforeAction As Boolean, FormUID As String, ItemUID As String, StartRow As Integer, RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioMtx_30.On_RowDelete
        If BeforeAction = False Then
            ioMtx_10.FlushToDataSource()
            For liRow As Integer = 0 To iodbds_Q0081.Size - 1
                iodbds_Q0081.SetValue("U_Sampling", liRow, "N")
            Next
            ioMtx_10.LoadFromDataSource()

            For liRow As Integer = 0 To iodbds_Q0082.Size - 1
                iodbds_Q0082.SetValue("U_Sampling", liRow, "N")
            Next
            ioDtDtl.Rows.Clear()
            ioMtx_20.LoadFromDataSource()

            ' Flushed so each GetLineData in SyncSamplDetail works against @Q0083 as it stands
            ' after the deletion.
            ioMtx_30.FlushToDataSource()
            For liRow As Integer = 1 To Me.ioMtx_30.VisualRowCount
                SyncSamplDetail(liRow)
            Next
        End If
    End Sub

#End Region

#Region "Logical Method..."
    Private Sub LoadMtx20(liRow As Integer)
        Try
            ioDtDtl.Rows.Clear()
            If liRow > 0 AndAlso liRow <= Me.ioMtx_10.VisualRowCount Then
                Dim liPcsNo As Integer
                Integer.TryParse(Me.ioMtx_10.GetValue("PcsNo", liRow), liPcsNo)
                Dim lsCharCode As String, lsCharName As String, lsSampling As String
                Dim ldLowLimit As Decimal, ldUpLimit As Decimal
                Dim liRowQ0082 As Integer, liReCheckFr As Integer
                Dim liLine As Integer = 1
                For Each liRowQ0082 In Me.iodbds_Q0082.SelectRecords("[U_PcsNo]=" & Convert.ToString(liPcsNo))
                    lsCharCode = Me.iodbds_Q0082.GetValue("U_CharCode", liRowQ0082)
                    lsCharName = Me.iodbds_Q0082.GetValue("U_CharName", liRowQ0082)
                    lsSampling = Me.iodbds_Q0082.GetValue("U_Sampling", liRowQ0082)

                    Decimal.TryParse(Me.iodbds_Q0082.GetValue("U_LowLimit", liRowQ0082), ldLowLimit)
                    Decimal.TryParse(Me.iodbds_Q0082.GetValue("U_UpLimit", liRowQ0082), ldUpLimit)
                    Integer.TryParse(Me.iodbds_Q0082.GetValue("U_ReCheckFr", liRowQ0082), liReCheckFr)
                    ioDtDtl.Rows.Add(1, True)

                    ioDtDtl.SetValue("LineId", liLine.ToString)
                    ioDtDtl.SetValue("U_PcsNo", liPcsNo.ToString)
                    ioDtDtl.SetValue("U_CharCode", lsCharCode)
                    ioDtDtl.SetValue("U_CharName", lsCharName)
                    ioDtDtl.SetValue("U_Sampling", lsSampling)
                    ioDtDtl.SetValue("U_JudgeStd", Me.iodbds_Q0082.GetValue("U_JudgeStd", liRowQ0082))
                    ioDtDtl.SetValue("U_QcRsltGp", Me.iodbds_Q0082.GetValue("U_QcRsltGp", liRowQ0082))
                    ioDtDtl.SetValue("U_LowLimit", ldLowLimit.ToString)
                    ioDtDtl.SetValue("U_UpLimit", ldUpLimit.ToString)
                    ioDtDtl.SetValue("U_RangeType", Me.iodbds_Q0082.GetValue("U_RangeType", liRowQ0082))

                    ioDtDtl.SetValue("U_FixedValue", GetStandardStr(Me.iodbds_Q0082.GetValue("U_FixedValue", liRowQ0082)))
                    ioDtDtl.SetValue("U_UndValue", GetStandardStr(Me.iodbds_Q0082.GetValue("U_UndValue", liRowQ0082)))

                    ioDtDtl.SetValue("U_Standard", Me.iodbds_Q0082.GetValue("U_Standard", liRowQ0082))
                    ioDtDtl.SetValue("U_CheckMode", Me.iodbds_Q0082.GetValue("U_CheckMode", liRowQ0082))
                    ioDtDtl.SetValue("U_CheckFreq", Me.iodbds_Q0082.GetValue("U_CheckFreq", liRowQ0082))
                    ioDtDtl.SetValue("U_CheckFQty", GetStandardStr(Me.iodbds_Q0082.GetValue("U_CheckFQty", liRowQ0082)))
                    ioDtDtl.SetValue("U_ReCheckFr", liReCheckFr.ToString)

                    ioDtDtl.SetValue("DbLineId", Me.iodbds_Q0082.GetValue("LineId", liRowQ0082))
                    liLine += 1
                Next
            End If
            ioMtx_20.LoadFromDataSource()
            ' Adds the blank trailing row, then sets limit editability on every row from its Judge
            ' value.
            ioMtx_20.AddAutoRow()
            For liRow = 1 To Me.ioMtx_20.VisualRowCount
                SetCellEditableMtx_20(liRow)
            Next
        Catch ioEx As Exception
            MyApplication.SetStatusBarMessage(ioEx.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The limits of the row are editable only where Judge is "Y", as SetMtx_Q10Status does in Q0E010.
    ''' </summary>
    Private Sub SetCellEditableMtx_20(liRow As Integer)
        Dim lbJudge As Boolean = Me.ioMtx_20.GetValue("Judge", liRow) = "Y"
        Me.ioMtx_20.CommonSetting.SetCellEditable(liRow, Me.ioMtx_20.Columns.Item("LowLimit").Index, lbJudge)
        Me.ioMtx_20.CommonSetting.SetCellEditable(liRow, Me.ioMtx_20.Columns.Item("UpLimit").Index, lbJudge)
    End Sub

    ''' <summary>
    ''' For a row number in range, sets editability of the cells at column indexes 3 and 5 from the
    ''' row's Level. With 0 or an out-of-range number, it applies the same rule to every row. Level
    ''' 2 opens index 3 and Level 3 opens index 5. Any other Level, including 1, closes both.
    ''' </summary>
    Private Sub SetCellEditableMtx_30(Optional liRow As Integer = 0)
        If liRow > 0 AndAlso liRow <= Me.ioMtx_30.VisualRowCount Then
            Dim liLevel As Integer
            Integer.TryParse(Me.ioMtx_30.GetValue("Level", liRow), liLevel)
            If liLevel = 2 Then
                Me.ioMtx_30.CommonSetting.SetCellEditable(liRow, 3, True)
                Me.ioMtx_30.CommonSetting.SetCellEditable(liRow, 5, False)
            ElseIf liLevel = 3 Then
                Me.ioMtx_30.CommonSetting.SetCellEditable(liRow, 3, False)
                Me.ioMtx_30.CommonSetting.SetCellEditable(liRow, 5, True)
            ElseIf liLevel = 1 Then
                Me.ioMtx_30.CommonSetting.SetCellEditable(liRow, 3, False)
                Me.ioMtx_30.CommonSetting.SetCellEditable(liRow, 5, False)
            Else
                Me.ioMtx_30.CommonSetting.SetCellEditable(liRow, 3, False)
                Me.ioMtx_30.CommonSetting.SetCellEditable(liRow, 5, False)
            End If
        Else
            For liRow = 1 To Me.ioMtx_30.VisualRowCount
                SetCellEditableMtx_30(liRow)
            Next
        End If
    End Sub

    Private Sub SyncSamplDetail(liRow As Integer)
        iodbds_Q0083.Offset = liRow - 1
        ioMtx_30.GetLineData(liRow)
        Dim lsLevel As String = iodbds_Q0083.GetValue("U_Level")
        Dim lsSampling As String, liRow2 As Integer, lsSamplPlan As String, lsCharCode As String
        '单独检索冗余数据
        If lsLevel = "1" Then
            lsSamplPlan = iodbds_Q0083.GetValue("U_SamplPlan")
            If Not String.IsNullOrEmpty(lsSamplPlan) Then
                ' liRow is reused as the loop counter; the grid row has already been read by this
                ' point.
                For liRow = 0 To iodbds_Q0081.Size - 1
                    lsSampling = iodbds_Q0081.GetValue("U_Sampling", liRow)
                    If lsSampling <> "Y" Then
                        iodbds_Q0081.SetValue("U_Sampling", liRow, "Y")
                    End If
                Next

                For liRow = 0 To iodbds_Q0082.Size - 1
                    lsSampling = iodbds_Q0082.GetValue("U_Sampling", liRow)
                    If lsSampling <> "Y" Then
                        iodbds_Q0082.SetValue("U_Sampling", liRow, "Y")
                    End If
                Next
            End If
            ioMtx_10.LoadFromDataSource()
            ioDtDtl.Rows.Clear()
            ioMtx_20.LoadFromDataSource()
        ElseIf lsLevel = "2" Then
            Dim liPcsNO As Integer
            Integer.TryParse(iodbds_Q0083.GetValue("U_PcsNo"), liPcsNO)
            lsSamplPlan = iodbds_Q0083.GetValue("U_SamplPlan")
            If liPcsNO > 0 AndAlso Not String.IsNullOrEmpty(lsSamplPlan) Then
                liRow = iodbds_Q0081.SelectRecord("[U_PcsNo]=" & liPcsNO.ToString())
                If liRow > -1 Then
                    lsSampling = iodbds_Q0081.GetValue("U_Sampling", liRow)
                    If lsSampling <> "Y" Then
                        iodbds_Q0081.SetValue("U_Sampling", liRow, "Y")
                    End If
                End If
                ' Every characteristic of the process is marked, matching what the process-level
                ' list choice does for a sampled process.
                For Each liRow2 In iodbds_Q0082.SelectRecords("[U_PcsNo]=" & liPcsNO.ToString())
                    lsSampling = iodbds_Q0082.GetValue("U_Sampling", liRow2)
                    If lsSampling <> "Y" Then
                        iodbds_Q0082.SetValue("U_Sampling", liRow2, "Y")
                    End If
                Next
            End If
            ioMtx_10.LoadFromDataSource()
            ioDtDtl.Rows.Clear()
            ioMtx_20.LoadFromDataSource()
        ElseIf lsLevel = "3" Then
            Dim liPcsNO As Integer
            Integer.TryParse(iodbds_Q0083.GetValue("U_PcsNo"), liPcsNO)
            lsSamplPlan = iodbds_Q0083.GetValue("U_SamplPlan")
            lsCharCode = iodbds_Q0083.GetValue("U_CharCode")
            If liPcsNO > 0 AndAlso Not String.IsNullOrEmpty(lsCharCode) AndAlso Not String.IsNullOrEmpty(lsSamplPlan) Then
                liRow2 = iodbds_Q0082.SelectRecord("[U_PcsNo]=" & liPcsNO.ToString() & " and [U_CharCode]=" & """" + lsCharCode + """")
                If liRow2 > -1 Then
                    lsSampling = iodbds_Q0082.GetValue("U_Sampling", liRow2)
                    If lsSampling <> "Y" Then
                        iodbds_Q0082.SetValue("U_Sampling", liRow2, "Y")
                    End If
                End If
            End If
            ioMtx_10.LoadFromDataSource()
            ioDtDtl.Rows.Clear()
            ioMtx_20.LoadFromDataSource()
        End If
    End Sub

    ''' <summary>
    ''' Opens form type B1250 modally, with the entry as a controllable DocEntry parameter. The
    ''' On_Form_SonClose handler picks up its close and stores the entry back in the header.
    ''' </summary>
    Private Sub OpenAttachmentForm(liAtchEntry As Integer)
        Dim AttachmentCreateParams As FormCreationParams
        AttachmentCreateParams = MyApplication.CreateObject(BoCreatableObjectType.cot_FormCreationParams)
        AttachmentCreateParams.FormType = "B1250"
        AttachmentCreateParams.Modal = True
        AttachmentCreateParams.Params.Add("DocEntry", liAtchEntry, BoParamPermission.pp_Controllable)
        MyApplication.Forms.AddEx(AttachmentCreateParams)
    End Sub
#End Region

End Class
