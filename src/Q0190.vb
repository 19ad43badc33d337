' Edits the single record with key Q0 of the form's business object, held in @Q0190 with the child
' tables @Q0191, @Q0192 and @Q0193. Mtx_10 edits the @Q0191 status codes, which RefreshStatusVvs
' turns into the choices of the ManQcType combo, and Mtx_20 edits the @Q0192 lines. Mtx_30 is
' bound to the DataTable Result rather than to @Q0193. LoadMatrix_30 fills it with the @Q0193
' records whose U_BsLine equals the LineId of the chosen Mtx_20 line, and the Mtx_30 row events
' write changes back. The @Q0192 LineId is what ties a line to its @Q0193 records.
Imports boCoreEx.Constants
Imports boUIExt
Imports sapb1.Application

Public Class Q0190 : Inherits FormExt
    Private WithEvents ioBtn_OK As Button

    Private WithEvents ioBtn_ItemQc As Button

    Private WithEvents ioFld_10 As Folder,
                       ioFld_20 As Folder

    Private WithEvents ioMtx_10 As Matrix,
                       ioMtx_20 As Matrix,
                       ioMtx_30 As Matrix

    Private ioRec_10 As Rectangle

    Private ioCmb_ManQc As ComboBox

    Private ioDbds_Q0190 As DBDataSource,
            ioDbds_Q0191 As DBDataSource,
            ioDbds_Q0192 As DBDataSource,
            ioDbds_Q0193 As DBDataSource

    Private ioDt_Result As DataTable

    Private Sub Q0190_On_Form_Create(BeforeAction As Boolean, CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Create
        If BeforeAction Then Exit Sub

        ioBtn_OK = GetItemSpecific("1")
        ioBtn_ItemQc = GetItemSpecific("ItemQc")

        ioFld_10 = GetItemSpecific("Fld_10")
        ioFld_20 = GetItemSpecific("Fld_20")

        ioMtx_10 = GetItemSpecific("Mtx_10")
        ioMtx_20 = GetItemSpecific("Mtx_20")
        ioMtx_30 = GetItemSpecific("Mtx_30")

        ioRec_10 = GetItemSpecific("Rec_10")
        ioCmb_ManQc = GetItemSpecific("ManQcType")

        ioDbds_Q0190 = GetDBDataSource("@Q0190")
        ioDbds_Q0191 = GetDBDataSource("@Q0191")
        ioDbds_Q0192 = GetDBDataSource("@Q0192")
        ioDbds_Q0193 = GetDBDataSource("@Q0193")

        ioDt_Result = GetDataTable("Result")

        ' Each matrix allows one selected row and keeps an automatic empty row keyed on its first
        ' entry column.
        ioMtx_10.AutoSelectRow = True
        ioMtx_10.SetSelectionModeEx(BoMatrixSelect.ms_Single, False)
        ioMtx_10.SetAutoAddRow("Code", True)

        ioMtx_20.AutoSelectRow = True
        ioMtx_20.SetSelectionModeEx(BoMatrixSelect.ms_Single, False)
        ioMtx_20.SetAutoAddRow("ObjType", True)
        ioMtx_30.AutoSelectRow = True
        ioMtx_30.SetSelectionModeEx(BoMatrixSelect.ms_Single, False)
        ioMtx_30.SetAutoAddRow("EmpID", True)

        '整单查询
        Dim key = "Q0"

        ' GetByKey fills the data sources with the record whose key is Q0.
        MyForm.BusinessObject.GetByKey(key)

        ' An empty Code means no record was loaded. The form then switches to add mode and clicks
        ' the OK button (item 1) to add one, and then tries the same key again.
        If String.IsNullOrEmpty(ioDbds_Q0190.GetValue("Code", 0)) Then
            MyForm.Mode = BoFormMode.fm_ADD_MODE

            ioBtn_OK.Item.Click(BoCellClickType.ct_Regular)

            MyForm.BusinessObject.GetByKey(key)
        End If

        RefreshStatusVvs()
    End Sub

    Private Sub Q0190_On_Form_Resize(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Resize
        ' The Items.Count check skips resize events that arrive before the form has items. The
        ' rectangle is kept 10 wider and 15 taller than Mtx_10 so that it frames the matrix.
        If pVal.BeforeAction OrElse MyForm.Items.Count <= 0 Then Exit Sub

        ioRec_10.Item.Width = ioMtx_10.Item.Width + 10
        ioRec_10.Item.Height = ioMtx_10.Item.Height + 15
    End Sub

    Private Sub ioMtx_10_On_RowValidate(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_10.On_RowValidate
        If pVal.BeforeAction Then
            ioMtx_10.FlushToDataSource()
            Dim lsNewVal = ioDbds_Q0191.GetValue("U_Code", pVal.Row - 1)
            If Not String.IsNullOrEmpty(lsNewVal) Then
                Dim lsCode As String
                For i = 0 To ioDbds_Q0191.Size - 1
                    If i = pVal.Row - 1 Then Continue For
                    lsCode = ioDbds_Q0191.GetValue("U_Code", i)
                    If lsNewVal = lsCode Then
                        BubbleEvent = False
                        SetStatusBarMessage("Q0190", String.Format("状态与行：{0}重复", i + 1), Nothing, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
                        Exit Sub
                    End If
                Next
            End If
            '入值
            RefreshStatusVvs()
        End If
    End Sub

    ''' <summary>
    ''' Does the delete itself in the before-phase and then cancels the built-in one. It removes the
    ''' record at StartRow and renumbers LineId from 1, so deleting row 2 of 4 leaves 1, 2, 3. It
    ''' then reloads the grid and the combo.
    ''' </summary>
    Private Sub ioMtx_10_On_RowDelete(BeforeAction As Boolean, FormUID As String, ItemUID As String, StartRow As Integer, RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioMtx_10.On_RowDelete
        If BeforeAction Then
            ioMtx_10.FlushToDataSource()
            ioDbds_Q0191.Offset = StartRow - 1

            ioDbds_Q0191.RemoveRecord(StartRow - 1)
            For i = 0 To ioDbds_Q0191.Size - 1
                ioDbds_Q0191.SetValue("LineId", i, Convert.ToString(i + 1))
            Next
            ioMtx_10.LoadFromDataSource()
            RefreshStatusVvs()
            ' Because BubbleEvent is set to False, the form mode is moved from OK to update here,
            ' so the change can still be saved.
            If MyForm.Mode = BoFormMode.fm_OK_MODE Then
                MyForm.Mode = BoFormMode.fm_UPDATE_MODE
            End If
            BubbleEvent = False
        Else

        End If
    End Sub


    Private Sub Q0190_On_FormData_Load(pVal As BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles MyBase.On_FormData_Load
        If pVal.BeforeAction Then Exit Sub

        ' After a record loads, the combo is rebuilt and Result is emptied, so Mtx_30 stays blank
        ' until a Mtx_20 row is chosen.
        RefreshStatusVvs()

        ioDt_Result.Rows.Clear()
        ioMtx_30.LoadFromDataSource()
    End Sub

    Private Sub ioMtx_20_On_RowAdd(BeforeAction As Boolean, FormUID As String, ItemUID As String, StartRow As Integer, RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_RowAdd
        If BeforeAction Then Exit Sub

        '重置行序
        ioMtx_20.FlushToDataSource()
        ' The offset points the parameterless GetValue and SetValue calls at the new row.
        ioDbds_Q0192.Offset = StartRow - 1
        ioMtx_20.GetLineData(StartRow)
        ' The new LineId is one above what Methods.GetMaxId returns for @Q0192. For example, a
        ' result of 5 gives 6, and this id becomes the U_BsLine of the line's @Q0193 records.
        ioDbds_Q0192.SetValue("LineId", Convert.ToString(Methods.GetMaxId(ioDbds_Q0192, "LineId") + 1))

        ' Writes the new LineId from the data source back into the grid row.
        ioMtx_20.SetLineData(StartRow)
    End Sub

    Private Sub ioMtx_20_On_RowChange(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_RowChange
        If pVal.BeforeAction Then Exit Sub

        Try
            MyForm.Freeze(True)
            Dim liLineId As Integer
            ' A LineId that does not parse leaves 0, which LoadMatrix_30 turns into an empty list.
            ' The freeze is always lifted in Finally.
            Integer.TryParse(ioMtx_20.GetValue("LineId", pVal.Row), liLineId)
            LoadMatrix_30(liLineId)

        Catch ex As Exception
            ' Errors are shown in the status bar instead of being raised.
            MyApplication.SetStatusBarMessage(ex.ToString())
        Finally
            MyForm.Freeze(False)
        End Try
    End Sub

    Private Sub ioMtx_20_On_RowDelete(BeforeAction As Boolean, FormUID As String, ItemUID As String, StartRow As Integer, RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioMtx_20.On_RowDelete
        ' Before a line goes, its @Q0193 records are removed by U_BsLine and Mtx_30 is emptied.
        ' BubbleEvent stays True, so the built-in delete still removes the Mtx_20 row.
        If BeforeAction Then
            ioDbds_Q0192.Offset = StartRow - 1
            ioMtx_20.GetLineData(StartRow)
            Dim liLineId As Integer
            Integer.TryParse(ioDbds_Q0192.GetValue("LineId"), liLineId)

            ioDbds_Q0193.RemoveRecords("[U_BsLine]=" & liLineId.ToString())

            ioDt_Result.Rows.Clear()
            ioMtx_30.LoadFromDataSource()

        End If
    End Sub

    Private Sub ioMtx_30_On_RowAdd(BeforeAction As Boolean, FormUID As String, ItemUID As String, StartRow As Integer, RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioMtx_30.On_RowAdd
        If BeforeAction Then Exit Sub

        ' New Result rows are numbered only while a Mtx_20 row within the visible rows is
        ' selected. If none is selected, the value is at or below 0 and the row keeps no LineId.
        Dim li_Row = ioMtx_20.GetNextSelectedRow(0, BoOrderType.ot_RowOrder)
        If li_Row <= 0 OrElse li_Row > ioMtx_20.VisualRowCount Then Exit Sub
        ioDt_Result.Rows.Offset = StartRow - 1
        ioMtx_30.GetLineData(StartRow)
        ' The new row gets the LineId one above what Methods.GetMaxId returns for Result. No
        ' @Q0193 record is written here; that happens on validation once an EmpID is entered.
        ioDt_Result.SetValue("LineId", Convert.ToString(Methods.GetMaxId(ioDt_Result, "LineId") + 1))
        ioMtx_30.SetLineData(StartRow)

    End Sub

    Private Sub ioMtx_30_On_RowDelete(BeforeAction As Boolean, FormUID As String, ItemUID As String, StartRow As Integer, RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioMtx_30.On_RowDelete
        ' The line comes from the active row of Mtx_20. Only the @Q0193 record with both that
        ' U_BsLine and this row's U_EmpID is removed. A row with a blank EmpID has nothing stored,
        ' so nothing is removed for it.
        If BeforeAction Then
            Dim liLineId As Integer
            Integer.TryParse(ioMtx_20.GetValue("LineId", ioMtx_20.ActiveRow), liLineId)
            ioDt_Result.Rows.Offset = StartRow - 1
            ioMtx_30.GetLineData(StartRow)

            Dim lsEmpId As String = ioDt_Result.GetValue("U_EmpID")
            If Not String.IsNullOrEmpty(lsEmpId) Then
                ioDbds_Q0193.RemoveRecords("[U_BsLine]=" & liLineId.ToString() & " and [U_EmpID]=""" & lsEmpId & """")
            End If
        End If
    End Sub

    Private Sub ioMtx_30_On_RowValidate(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_30.On_RowValidate
        ' After a Mtx_30 row is validated, all @Q0193 records of the current line are rebuilt from
        ' the whole Result table. If the validated row's EmpID is empty, nothing changes.
        If pVal.BeforeAction Then Exit Sub
        Try
            MyForm.Freeze(True)

            Dim liLineId As Integer = CInt(ioMtx_20.GetValue("LineId", ioMtx_20.ActiveRow))
            ioDt_Result.Rows.Offset = pVal.Row - 1
            Dim lsEmpId As String = ioDt_Result.GetValue("U_EmpID")

            If Not String.IsNullOrEmpty(lsEmpId) Then
                ' Old records of the line are removed first, and then one record is written for
                ' each Result row with a non-empty EmpID. For example, Result rows E1, blank, E2
                ' give two records.
                ioDbds_Q0193.RemoveRecords("[U_BsLine]=" & liLineId.ToString())

                ioMtx_30.FlushToDataSource()
                For i As Integer = 0 To ioDt_Result.Rows.Count - 1
                    ioDt_Result.Rows.Offset = i

                    lsEmpId = ioDt_Result.GetValue("U_EmpID")
                    If String.IsNullOrEmpty(lsEmpId) Then Continue For

                    ' A single @Q0193 record with an empty EmpID is filled in rather than left
                    ' beside a new one. Every other case appends at the end.
                    If ioDbds_Q0193.Size = 1 AndAlso String.IsNullOrEmpty(ioDbds_Q0193.GetValue("U_EmpID", 0)) Then
                        ioDbds_Q0193.Offset = 0
                    Else
                        ioDbds_Q0193.InsertRecord(ioDbds_Q0193.Size, True)
                    End If
                    ioDbds_Q0193.SetValue("U_EmpID", ioDt_Result.GetValue("U_EmpID"))
                    ioDbds_Q0193.SetValue("U_EmpName", ioDt_Result.GetValue("U_EmpName"))
                    ioDbds_Q0193.SetValue("U_BsLine", liLineId.ToString())

                Next
            End If

        Catch ex As Exception
            Throw ex
        Finally
            MyForm.Freeze(False)
        End Try
    End Sub

    Private Sub ioBtn_ItemQc_On_Pressed(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn_ItemQc.On_Pressed
        If pVal.BeforeAction Then Exit Sub
        ' Opens form type Q0180 as a modal form, passing ItemCode and ItemName as empty read-write
        ' parameters.
        Dim lFormParams As FormCreationParams = MyApplication.CreateObject(BoCreatableObjectType.cot_FormCreationParams)
        lFormParams.FormType = "Q0180"
        lFormParams.Modal = True
        lFormParams.Params.Add("ItemCode", String.Empty, BoParamPermission.pp_ReadWrite)
        lFormParams.Params.Add("ItemName", String.Empty, BoParamPermission.pp_ReadWrite)
        MyApplication.Forms.AddEx(lFormParams)
    End Sub

    Private Sub RefreshStatusVvs()
        Dim lSl As New SortedList(Of String, String)
        ' The grid is flushed first so that unsaved Mtx_10 edits are counted.
        ioMtx_10.FlushToDataSource()
        Dim lsCode, lsName As String
        For i As Integer = 0 To ioDbds_Q0191.Size - 1
            lsCode = ioDbds_Q0191.GetValue("U_Code", i)
            If String.IsNullOrEmpty(lsCode) Then Continue For
            ' Empty codes are skipped. For a repeated code the first row's name is kept, and the
            ' SortedList orders the combo by code, so rows B, A, B give A then B with the first
            ' B's name.
            If lSl.ContainsKey(lsCode) Then Continue For
            lsName = ioDbds_Q0191.GetValue("U_Name", i)

            lSl.Add(lsCode, lsName)
        Next

        ioCmb_ManQc.ValidValues.Clear(False)

        For Each item In lSl
            ioCmb_ManQc.ValidValues.Add(item.Key, item.Value)
        Next

    End Sub

    ''' <summary>
    ''' Rows get LineIds 1 to n in the order found, so three matching records become 1, 2, 3.
    ''' Values outside 1 to the largest LineId of ioMtx_20 leave the list empty.
    ''' </summary>
    Private Sub LoadMatrix_30(ByRef liLineId As Integer)

        ' Result is cleared first, so any id that is not loaded still ends with an empty, reloaded
        ' grid.
        ioDt_Result.Rows.Clear()


        If liLineId > 0 AndAlso liLineId <= Methods.GetMaxId(ioDbds_Q0192, "LineId") Then

            Dim liOffset As Integer()

            ' SelectRecords gives the offsets of the matching @Q0193 records. Each one is made
            ' current before the parameterless GetValue calls read it.
            liOffset = ioDbds_Q0193.SelectRecords("[U_BsLine]=" & liLineId.ToString())
            For item As Integer = 0 To liOffset.Length - 1
                ioDbds_Q0193.Offset = liOffset(item)
                ioDt_Result.Rows.Add(1)
                ' Appends a row, moves the offset to it and numbers it with the new row count.
                ioDt_Result.Rows.Offset = ioDt_Result.Rows.Count - 1
                ioDt_Result.SetValue("LineId", ioDt_Result.Rows.Count.ToString)
                ioDt_Result.SetValue("U_EmpID", ioDbds_Q0193.GetValue("U_EmpID"))
                ioDt_Result.SetValue("U_EmpName", ioDbds_Q0193.GetValue("U_EmpName"))
            Next

        End If

        ' Shows the rebuilt rows and adds an empty row for entry.
        ioMtx_30.LoadFromDataSource()
        ioMtx_30.AddAutoRow()
    End Sub
End Class
