' Maintains the quality-check items of one inspection document in three bound data sources: a
' header (@M0090), routing lines (@M0091) and one flat item table (@M009EQ001) that holds the
' items of every routing line, keyed by U_PcsNo. The matrix Mtx_Q10 never binds to that table
' directly. It shows the items of the current routing line through the DataTable CharDtl, which is
' rebuilt from @M009EQ001 on each pane or row change. Row validation writes edits back into
' @M009EQ001, and row deletion removes them from it. Picking a process step reloads the items
' defined by the QC plan for that step.
Imports boUIExt

''' <summary>
''' 文本类表单，继承FormExt
''' </summary>
''' <remarks></remarks>
Public Class Q0E010
    Inherits FormExt

    ''' <summary>
    ''' Handlers are wired by WithEvents, so each of these fields must be assigned in the create
    ''' handler before its events can fire.
    ''' </summary>
    Private WithEvents ioBtn_OK As Button
    Private ioCmb_Q0WorkCenter As ComboBox
    Private WithEvents ioEdit_QcPlan As EditText
    Private WithEvents ioEdit_Q0PcsCode As EditText
    Private WithEvents ioFld_02 As Folder
    Private WithEvents ioFld_50 As Folder
    Private WithEvents ioMtx_10 As Matrix
    Private WithEvents ioMtx_Q10 As Matrix
    Private WithEvents ioLb_LbQcPlan As LinkedButton
    Private WithEvents ioLb_LbQ0PcsCod As LinkedButton
    Private WithEvents ioLb_LbQ0WC As LinkedButton

    ''' <summary>
    ''' Header record; its U_Q0_QcCode holds the plan code used to look up the plan's check items.
    ''' </summary>
    Private ioDbds_M0090 As DBDataSource
    ''' <summary>
    ''' Current routing line; U_PcsNo identifies the line and U_Q0_PcsNo the QC plan step chosen for
    ''' it.
    ''' </summary>
    Private ioDbds_M0091 As DBDataSource
    ''' <summary>
    ''' Check items of all routing lines together, told apart by U_PcsNo and identified by LineId.
    ''' </summary>
    Private ioDbds_M009EQ001 As DBDataSource
    Private ioDt_CharDtl As DataTable
    ''' <summary>
    ''' The step value captured before the choose-from-list runs, compared afterwards to detect a
    ''' change of step.
    ''' </summary>
    Private isQ0_PcsNo As String

#Region "表单及控件事件"
    ' 表单创建完毕事件
    Private Sub Q0E010_On_Form_Create(BeforeAction As Boolean, CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles Me.On_Form_Create
        ' All lookups run only after the form exists; AddChooseFromList and SetLinkedButton rely
        ' on the item fields set here.
        If Not BeforeAction Then
            ioBtn_OK = GetItemSpecific("1")
            ioCmb_Q0WorkCenter = GetItemSpecific("Q0WC")
            ioEdit_QcPlan = GetItemSpecific("QcPlan")
            ioEdit_Q0PcsCode = GetItemSpecific("Q0PcsCode")
            ioFld_02 = GetItemSpecific("Fld_02")
            ioFld_50 = GetItemSpecific("Fld_50")
            ioMtx_10 = GetItemSpecific("Mtx_10")
            ioMtx_Q10 = GetItemSpecific("Mtx_Q10")
            ioLb_LbQcPlan = GetItemSpecific("LbQcPlan")
            ioLb_LbQ0PcsCod = GetItemSpecific("LbQ0PcsCod")
            ioLb_LbQ0WC = GetItemSpecific("LbQ0WC")

            ioDbds_M0090 = GetDBDataSource("@M0090")
            ioDbds_M0091 = GetDBDataSource("@M0091")
            ioDbds_M009EQ001 = GetDBDataSource("@M009EQ001")
            ioDt_CharDtl = GetDataTable("CharDtl")

            ' 将ioFld_50 & ioFld_40组合
            ioFld_50.GroupWith("Fld_40")

            ' MATRIX - ioMtx_Q10
            ' SetIsAutoAddRow by Last Column "CharCode"
            ioMtx_Q10.SetAutoAddRow("CharCode", True)
            ' 行选择模式
            ioMtx_Q10.SetSelectionModeEx(BoMatrixSelect.ms_Single, False)
            ' 自动选择行
            ioMtx_Q10.AutoSelectRow = True
            ' Keeps CharDtl in step with matrix edits; GetLineData, SetLineData and
            ' FlushToDataSource elsewhere move data between them explicitly.
            ioMtx_Q10.SynchronizeDatasource = True

            ' 添加Choose From List
            AddChooseFromList()
            ' 加载ValidValues
            LoadVvs()
            ' 设置LinkedButton
            SetLinkedButton()
        End If
    End Sub

    ' 面板切换后事件
    Private Sub Q0E010_On_Form_PaneChange(BeforeAction As Boolean, PaneLevel As Integer, ByRef BubbleEvent As Boolean) Handles Me.On_Form_PaneChange
        If Not BeforeAction Then
            ' Rebuilds the item matrix whenever the pane changes, so pane 7 always shows the items
            ' of the current routing line.
            LoadQcCharDetail()
        End If
    End Sub

    ' ioEdit_Q0PcsCode选择带出事件
    Private Sub ioEdit_Q0PcsCode_On_ChooseFromList(ByVal FormUID As String, ByVal pVal As ChooseFromListEvent, ByRef BubbleEvent As Boolean) Handles ioEdit_Q0PcsCode.On_ChooseFromList
        ' The step before the choice, so that a different step can replace the line's items.
        If pVal.BeforeAction Then isQ0_PcsNo = ioDbds_M0091.GetValue("U_Q0_PcsNo")
        ' Runs only when a value was actually chosen; a cancelled list leaves the items untouched.
        If Not pVal.BeforeAction AndAlso pVal.AffectsRowCount > 0 Then
            Try
                ' Freezing stops the matrix redrawing for each inserted record; the Finally block
                ' always unfreezes.
                MyForm.Freeze(True)

                Dim liPcsNo As Integer
                ' A missing or non-numeric value parses to 0.
                Int32.TryParse(ioDbds_M0091.GetValue("U_PcsNo"), liPcsNo)
                Dim liQ0_PcsNo As Integer
                Int32.TryParse(ioDbds_M0091.GetValue("U_Q0_PcsNo"), liQ0_PcsNo)
                Dim liLine As Integer
                ' Offset 0 is the only header record.
                Dim lsQcCode As String = ioDbds_M0090.GetValue("U_Q0_QcCode", 0)
                Dim lsSql As String

                ' A different step than before replaces the items of this routing line.
                If isQ0_PcsNo <> liQ0_PcsNo.ToString Then
                    ioDbds_M009EQ001.RemoveRecords("[U_PcsNo]=""" & liPcsNo.ToString & """")
                    Mtx_Q10_LoadFromDBDS(liPcsNo)
                End If

                ' Items are copied from the plan only when this routing line has none, so choosing
                ' the same step again keeps edited limits.
                If ioDbds_M009EQ001.SelectRecord("[U_PcsNo]=""" & liPcsNo.ToString & """") = -1 Then

                    ' Shared scratch table, also used by LoadVvs; each query replaces its previous
                    ' contents.
                    Dim iodt_Temp As DataTable = GetDataTable("Q0_Sql")

                    ' 检查QC计划组件detail中是否含有该QC组件规格，获取规格内所有检测项目
                    lsSql = "select t10.U_CharCode, t10.U_CharName, t10.U_Judge, t10.U_LowLimit, t10.U_UpLimit from [@Q0082] t10 " & vbCrLf & _
                            "                    where t10.Code = '" & Replace(lsQcCode, "'", "''") & "' and t10.U_PcsNo = '" & liQ0_PcsNo.ToString & "'"
                    ' 添加QC计划检测项目检测结果至M009EQ001
                    iodt_Temp.ExecuteQuery(lsSql)

                    ' A step with no plan items leaves the matrix as it is.
                    If Not iodt_Temp.IsEmpty Then
                        '　获取M009EQ001当前最大行ID
                        liLine = GetM009EQ001NewLineId()

                        ' 添加QC计划检测项目检测结果至M009EQ001
                        For i = 0 To iodt_Temp.Rows.Count - 1
                            ' An empty data source still holds one blank record; that record is
                            ' reused, and every later row is appended at the end.
                            If ioDbds_M009EQ001.Size = 1 AndAlso String.IsNullOrEmpty(ioDbds_M009EQ001.GetValue("U_CharCode", 0)) Then
                                ioDbds_M009EQ001.Offset = 0
                            Else ioDbds_M009EQ001.InsertRecord(ioDbds_M009EQ001.Size, True)
                            End If


                            ' SetValue writes at the current Offset, which the branch above has
                            ' just pointed at the target record.
                            ioDbds_M009EQ001.SetValue("LineId", liLine.ToString)
                            ioDbds_M009EQ001.SetValue("U_PcsNo", liPcsNo.ToString)
                            ioDbds_M009EQ001.SetValue("U_CharCode", iodt_Temp.GetValue("U_CharCode", i))
                            ioDbds_M009EQ001.SetValue("U_CharName", iodt_Temp.GetValue("U_CharName", i))
                            ioDbds_M009EQ001.SetValue("U_Judge", iodt_Temp.GetValue("U_Judge", i))
                            ioDbds_M009EQ001.SetValue("U_LowLimit", iodt_Temp.GetValue("U_LowLimit", i))
                            ioDbds_M009EQ001.SetValue("U_UpLimit", iodt_Temp.GetValue("U_UpLimit", i))

                            ' Each inserted record gets its own id.
                            liLine += 1
                        Next
                        ' 加载Panel7 Detail Matrix
                        Mtx_Q10_LoadFromDBDS(liPcsNo)
                    End If

                End If

            Catch ex As Exception
                ' Any failure is shown on the status bar and the event is cancelled.
                SetStatusBarMessage("Q0E010", ex.Message)
                BubbleEvent = False
            Finally
                MyForm.Freeze(False)
            End Try
        End If
    End Sub
    

    ' Folder - ioFld_02
    Private Sub ioFld_02_On_Pressed(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioFld_02.On_Pressed
        If Not pVal.BeforeAction Then
            ' Switches the form to Fld_50's pane only if that folder is already selected and the
            ' pane is not already shown, avoiding a needless pane change.
            If ioFld_50.Selected AndAlso MyForm.PaneLevel <> ioFld_50.Pane Then
                MyForm.PaneLevel = ioFld_50.Pane
            Else

            End If
        Else

        End If
    End Sub

    ' MATRIX - ioMtx_10
    ' Mtx_10_On_RowChange
    Private Sub ioMtx_10_On_RowChange(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_10.On_RowChange
        ' A new row in the routing matrix means a different routing line, so its items must be
        ' reloaded.
        If Not pVal.BeforeAction Then
            LoadQcCharDetail()
        End If
    End Sub


    ' MATRIX - ioMtx_Q10
    ' Mtx_Q10_On_RowAdd
    Private Sub ioMtx_Q10_On_RowAdd(BeforeAction As Boolean, FormUID As String, ItemUID As String, StartRow As Integer, RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioMtx_Q10.On_RowAdd
        If Not BeforeAction Then
            ' 首先将添加的行号数据写进buffer
            ioDt_CharDtl.Rows.Offset = StartRow - 1
            ioMtx_Q10.GetLineData(StartRow)

            ' 给新行设置行号
            ioDt_CharDtl.SetValue("LineId", GetMtx_Q10NewLineId().ToString)
            ioDt_CharDtl.SetValue("DbLineId", "-1")
            ' 将buffer写回matrix
            ioMtx_Q10.SetLineData(StartRow)
        End If
    End Sub

    ' Mtx_Q10_On_RowDelete
    Private Sub ioMtx_Q10_On_RowDelete(BeforeAction As Boolean, FormUID As String, ItemUID As String, StartRow As Integer, RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioMtx_Q10.On_RowDelete
        ' Runs before the deletion, while the row's DbLineId can still be read from the matrix.
        Dim liLine As Integer
        If BeforeAction Then
            Int32.TryParse(ioMtx_Q10.GetValue("DbLineId", StartRow), liLine)
            ' Rows with -1 were never written to @M009EQ001, so there is nothing to remove.
            If liLine > -1 Then
                ioDbds_M009EQ001.RemoveRecords("[LineId]=" & liLine.ToString())
            End If
        End If
    End Sub

    ' Mtx_Q10_On_RowValidate
    Private Sub ioMtx_Q10_On_RowValidate(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_Q10.On_RowValidate
        ' Copies the validated matrix row into @M009EQ001, inserting a record the first time and
        ' updating it afterwards.
        If Not pVal.BeforeAction Then
            Dim liLine As Integer
            Dim liOffset As Integer
            Dim liPcsNo As Integer
            ' Items are filed under the routing line that is current at validation time.
            Int32.TryParse(ioDbds_M0091.GetValue("U_PcsNo"), liPcsNo)

            ' 首先将添加的行号数据写进buffer
            ioDt_CharDtl.Rows.Offset = pVal.Row - 1
            ioMtx_Q10.GetLineData(pVal.Row)

            ' DbLineId decides between updating an existing record and creating one.
            Int32.TryParse(ioDt_CharDtl.GetValue("DbLineId"), liLine)
            If liLine > -1 Then
                ' Positions the data source on the record that backs this row, so the SetValue
                ' calls below update it.
                liOffset = ioDbds_M009EQ001.SelectRecord("[LineId]=" & liLine.ToString)
                ioDbds_M009EQ001.Offset = liOffset
            Else
                ' Same blank-record reuse and id rule as in the choose-from-list handler.
                liLine = GetM009EQ001NewLineId()
                If ioDbds_M009EQ001.Size = 1 AndAlso String.IsNullOrEmpty(ioDbds_M009EQ001.GetValue("U_CharCode", 0)) Then
                    ioDbds_M009EQ001.Offset = 0
                Else ioDbds_M009EQ001.InsertRecord(ioDbds_M009EQ001.Size, True)
                End If
                ' The new id is also written into the matrix row's DbLineId, so the next
                ' validation of this row updates the record instead of inserting another.
                ioDbds_M009EQ001.SetValue("LineId", liLine.ToString)
                ' 给新行设置行号
                ioDt_CharDtl.SetValue("DbLineId", liLine.ToString())

                ' 将buffer写回matrix
                ioMtx_Q10.SetLineData(pVal.Row)
            End If

            ' Copies every field on both paths, so edits to existing rows are kept as well.
            ioDbds_M009EQ001.SetValue("U_PcsNo", liPcsNo.ToString())
            ioDbds_M009EQ001.SetValue("U_CharCode", ioDt_CharDtl.GetValue("U_CharCode"))
            ioDbds_M009EQ001.SetValue("U_CharName", ioDt_CharDtl.GetValue("U_CharName"))
            ioDbds_M009EQ001.SetValue("U_Judge", ioDt_CharDtl.GetValue("U_Judge"))
            ioDbds_M009EQ001.SetValue("U_LowLimit", ioDt_CharDtl.GetValue("U_LowLimit"))
            ioDbds_M009EQ001.SetValue("U_UpLimit", ioDt_CharDtl.GetValue("U_UpLimit"))
        End If
    End Sub

    ' Mtx_Q10_On_Validate
    Private Sub ioMtx_Q10_On_Validate(ByVal FormUID As String, ByVal pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx_Q10.On_Validate
        ' Only the limit columns are checked, and only before the value is accepted, so the edit
        ' can be refused.
        If pVal.BeforeAction AndAlso (pVal.ColUID = "LowLimit" OrElse pVal.ColUID = "UpLimit") Then
            Dim liLine As Integer
            Dim decLow As Decimal
            Dim decUp As Decimal

            ' 首先将添加的行号数据写进buffer
            ioDt_CharDtl.Rows.Offset = pVal.Row - 1
            ioMtx_Q10.GetLineData(pVal.Row)

            ' The limit check applies only to rows already stored in @M009EQ001.
            Int32.TryParse(ioDt_CharDtl.GetValue("DbLineId"), liLine)
            If liLine > -1 Then
                ' Unparsable limits count as 0. Example: low 5 and up 3 fails, so the edit is
                ' blocked with the message for the column being edited.
                Decimal.TryParse(ioDt_CharDtl.GetValue("U_LowLimit"), decLow)
                Decimal.TryParse(ioDt_CharDtl.GetValue("U_UpLimit"), decUp)
                If decLow > decUp Then
                    If pVal.ColUID = "LowLimit" Then
                        BubbleEvent = False
                        SetStatusBarMessage("Q0E010", "下限值错误，下限值不能大于上限值")
                    ElseIf pVal.ColUID = "UpLimit" Then
                        BubbleEvent = False
                        SetStatusBarMessage("Q0E010", "上限值错误，上限值不能小于下限值")
                    Else

                    End If

                Else
                End If
            Else

            End If
        Else

        End If
    End Sub

#End Region

#Region "LoadVvs"
    ' 加载ValidValues
    Private Sub LoadVvs()
        ' Fills the work-centre combo with Code as value and Name as description; clearing first
        ' avoids duplicates if it runs again.
        Dim iodt_Temp As DataTable = GetDataTable("Q0_Sql")
        Dim lsSql As String
        Dim iocmbVvs As ValidValues

        ' 加载“Q0工作中心”
        iocmbVvs = ioCmb_Q0WorkCenter.ValidValues
        iocmbVvs.Clear()

        lsSql = "select t10.Code, t10.Name from [@Q0030] t10"
        iodt_Temp.ExecuteQuery(lsSql)

        If Not iodt_Temp.IsEmpty Then
            For i As Integer = 0 To iodt_Temp.Rows.Count - 1
                iocmbVvs.Add(iodt_Temp.GetValue("Code", i), iodt_Temp.GetValue("Name", i))
            Next
        End If

    End Sub
#End Region

#Region "添加Choose From List"
    ''' <summary>
    ''' Creates two single-select lists; the second is filtered by the plan code that the first
    ''' fills in, so a plan must be chosen before a step.
    ''' </summary>
    Private Sub AddChooseFromList()
        Dim ioCFL As ChooseFromList
        Dim ioCFLcp As ChooseFromListCreationParams

        ' 添加 CFL_Q0QcPlan
        ioCFLcp = ChooseFromListCreationParams.GetCreationParams()
        ioCFLcp.UniqueID = "Q0_CFL001"
        ioCFLcp.ObjectType = "206"
        ioCFLcp.Parent = ioEdit_QcPlan
        ioCFLcp.MultiSelection = False
        ioCFL = MyForm.ChooseFromLists.Add(ioCFLcp)
        ' The list shows objects of type Q0080; after a pick, the FillRelations below copy the
        ' returned fields into form items.
        ioCFL.Code = "Q0080"  ' QcPlan Object Code
        ' Filtering starts on the Code field.
        ioCFL.DefaultFilter = "Code"
        ioCFL.ReturnType = BoCFLReturnType.bo_Values
        ' Each relation copies one returned field into a form item, written here as
        ' $[$ItemUID.0.0].
        ioCFL.FillRelations.Add("U_Code", "", _
                                "$[$QcPlan.0.0]", "", "", False)  ' Field_Name, Column_Name, Value, fill_empty, add_fld_name, editable
        ioCFL.FillRelations.Add("Name", "", _
                                "$[$QcName.0.0]")
        ioCFL.FillRelations.Add("U_Version", "", _
                                "$[$QcVer.0.0]")
        ioCFL.FillRelations.Add("Code", "", _
                                "$[$QcCode.0.0]")
        ' Bind ChooseFromList to field "QcPlan"
        ioEdit_QcPlan.ChooseFromListUID = "Q0_CFL001"


        ' 添加 CFL_Q0PcsCode
        ioCFLcp = ChooseFromListCreationParams.GetCreationParams()
        ioCFLcp.UniqueID = "Q0_CFL002"
        ioCFLcp.ObjectType = "206"
        ioCFLcp.Parent = ioEdit_Q0PcsCode
        ioCFLcp.MultiSelection = False
        ioCFL = MyForm.ChooseFromLists.Add(ioCFLcp)
        ioCFL.Code = "Q0083"  ' QcPlanPcs Object Code
        ' [%0] takes its value from form item QcCode, so only steps of the chosen plan are listed.
        ioCFL.ParamRelations.Add(New ParamRelation("[%0]", "", BoSQLParamType.bo_spt_QString, _
                                 "$[$QcCode.0.0]"))
        ioCFL.ReturnType = BoCFLReturnType.bo_Values
        ioCFL.FillRelations.Add("U_PcsCode", "", _
                                "$[$Q0PcsCode.0.0]")
        ioCFL.FillRelations.Add("U_PcsDesp", "", _
                                "$[$Q0PcsDesp.0.0]")
        ' Fills the step number that the choose-from-list handler reads back as U_Q0_PcsNo.
        ioCFL.FillRelations.Add("U_PcsNo", "", _
                                "$[$Q0PcsNo.0.0]")
        ioCFL.FillRelations.Add("U_WorkCenter", "", _
                                "$[$Q0WC.0.0]")
        ioCFL.FillRelations.Add("U_IssueTask", "", _
                                "$[$Q0IsueTsk.0.0]")
        ' Bind ChooseFromList to field "Q0PcsCode"
        ioEdit_Q0PcsCode.ChooseFromListUID = "Q0_CFL002"

    End Sub
#End Region

#Region "设置LinkedButton的LinkedObject字段"
    ' 设置LinkedButton
    Private Sub SetLinkedButton()
        ' Each linked button opens the object given by Code, using the value of the item named in
        ' LinkTo.
        ioLb_LbQcPlan.Code = "Q0080"
        ioLb_LbQcPlan.Item.LinkTo = "QcPlan"

        ioLb_LbQ0PcsCod.Code = "Q0040"
        ioLb_LbQ0PcsCod.Item.LinkTo = "Q0PcsCode"

        ioLb_LbQ0WC.Code = "Q0030"
        ioLb_LbQ0WC.Item.LinkTo = "Q0WC"

        Dim iocol As Column
        Dim iolb As LinkedButton

        ' 检测项目
        iocol = ioMtx_Q10.Columns.Item("CharCode")
        iolb = iocol.ExtendedObject
        iolb.Code = "Q0060"
    End Sub
#End Region

#Region "用以添加矩阵行时，确定行ID号"
    ' Mtx_Q10_GetNewLineId
    Private Function GetMtx_Q10NewLineId() As Integer
        ' 返回矩阵行号ID最大值
        Dim liMaxID As Integer = 0
        Dim liTmp As Integer

        ' Flushes the matrix first, so rows not yet copied into CharDtl are counted. Returns 1
        ' when CharDtl is empty.
        ioMtx_Q10.FlushToDataSource()
        For i = 0 To ioDt_CharDtl.Rows.Count - 1
            Int32.TryParse(ioDt_CharDtl.GetValue("LineId", i), liTmp)
            If liTmp > liMaxID Then
                liMaxID = liTmp
            End If
        Next

        Return liMaxID + 1
    End Function
    Private Function GetM009EQ001NewLineId() As Integer
        ' 返回矩阵行号ID最大值
        Dim liMaxID As Integer = 0
        Dim liTmp As Integer
        For i = 0 To ioDbds_M009EQ001.Size - 1
            Int32.TryParse(ioDbds_M009EQ001.GetValue("LineId", i), liTmp)
            If liTmp > liMaxID Then
                liMaxID = liTmp
            End If
        Next

        Return liMaxID + 1
    End Function
#End Region

#Region "LoadQcCharDetail"
    ' Load Panel7 Detail by QcCharDtl
    Private Sub LoadQcCharDetail()
        Dim liPcsNo As Integer
        Try
            ' Only pane 7 with an active routing row loads items; in every other case the matrix
            ' keeps its contents.
            MyForm.Freeze(True)
            liPcsNo = 0
            Select Case MyForm.PaneLevel
                Case 7
                    If ioMtx_10.ActiveRow > 0 Then
                        Int32.TryParse(ioDbds_M0091.GetValue("U_PcsNo"), liPcsNo)
                        Mtx_Q10_LoadFromDBDS(liPcsNo)
                    Else

                    End If
                Case Else

            End Select
        Catch ex As Exception
            ' The exception propagates to the caller after Finally unfreezes the form.
            Throw ex
        Finally
            MyForm.Freeze(False)
        End Try
    End Sub

    ' Load Mtx_Q10 Data From DBDataSource
    Private Sub Mtx_Q10_LoadFromDBDS(ByVal liPcsNo As Integer)
        ' Rebuilds CharDtl from scratch on every call; liPcsNo 0 leaves the matrix empty.
        Dim Lines() As Integer
        ioDt_CharDtl.Rows.Clear()

        If liPcsNo > 0 Then
            ' Returns the record indexes of this routing line's items in @M009EQ001.
            Lines = ioDbds_M009EQ001.SelectRecords("[U_PcsNo]=""" & liPcsNo.ToString & """")

            For Each i As Integer In Lines
                ioDt_CharDtl.Rows.Add()
                ' The matrix LineId is just the 1-based row position, while DbLineId keeps the
                ' stored record's id.
                ioDt_CharDtl.SetValue("LineId", ioDt_CharDtl.Rows.Count.ToString())
                ioDt_CharDtl.SetValue("DbLineId", ioDbds_M009EQ001.GetValue("LineId", i))
                ioDt_CharDtl.SetValue("U_CharCode", ioDbds_M009EQ001.GetValue("U_CharCode", i))
                ioDt_CharDtl.SetValue("U_CharName", ioDbds_M009EQ001.GetValue("U_CharName", i))
                ioDt_CharDtl.SetValue("U_Judge", ioDbds_M009EQ001.GetValue("U_Judge", i))
                ioDt_CharDtl.SetValue("U_LowLimit", ioDbds_M009EQ001.GetValue("U_LowLimit", i))
                ioDt_CharDtl.SetValue("U_UpLimit", ioDbds_M009EQ001.GetValue("U_UpLimit", i))
            Next
        End If

        ' Pushes the rebuilt CharDtl into the matrix.
        ioMtx_Q10.LoadFromDataSource()

        ' 非查找模式和查看模式添加自动新增行
        If MyForm.Mode <> BoFormMode.fm_FIND_MODE AndAlso MyForm.Mode <> BoFormMode.fm_VIEW_MODE Then
            ' Only modes that allow input get a blank row for new items.
            ioMtx_Q10.AddAutoRow()
        End If

        ' A row is selected only when the matrix's pane is the one shown.
        If ioMtx_Q10.VisualRowCount > 0 AndAlso MyForm.PaneLevel = ioMtx_Q10.Item.FromPane Then
            ioMtx_Q10.SelectRow(1, True, False)
        Else

        End If

        ' 刷新Panel7状态
        RefreshPanel7()
    End Sub

    ' 刷新Panel7状态
    Private Sub RefreshPanel7()
        ' Find and view modes set the editable attribute for all modes without the
        ' visual-behaviour argument; other modes pass mvb_True and then set the limit cells row by
        ' row.
        If MyForm.Mode = BoFormMode.fm_FIND_MODE OrElse MyForm.Mode = BoFormMode.fm_VIEW_MODE Then
            ioMtx_Q10.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All)
            GetItem("Q0PcsCode").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All)
            GetItem("Q0IsueTsk").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All)
        Else
            ioMtx_Q10.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
            GetItem("Q0PcsCode").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
            GetItem("Q0IsueTsk").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
            SetMtx_Q10Status()
        End If
    End Sub

    ' 设置Mtx_Q10的可编辑状态
    Private Sub SetMtx_Q10Status(Optional ByVal liRow As Integer = 0)
        Dim lsJudge As String

        ' With the default 0 or an out-of-range row, the call recurses over every visible row;
        ' otherwise the limit cells of that row are editable only when Judge is "Y".
        If liRow > 0 AndAlso liRow <= ioMtx_Q10.VisualRowCount Then
            lsJudge = ioMtx_Q10.GetValue("Judge", liRow)
            If lsJudge = "Y" Then
                ioMtx_Q10.CommonSetting.SetCellEditable(liRow, ioMtx_Q10.Columns.Item("LowLimit").Index, True)
                ioMtx_Q10.CommonSetting.SetCellEditable(liRow, ioMtx_Q10.Columns.Item("UpLimit").Index, True)
            Else
                ioMtx_Q10.CommonSetting.SetCellEditable(liRow, ioMtx_Q10.Columns.Item("LowLimit").Index, False)
                ioMtx_Q10.CommonSetting.SetCellEditable(liRow, ioMtx_Q10.Columns.Item("UpLimit").Index, False)
            End If
        Else
            For i As Integer = 1 To ioMtx_Q10.VisualRowCount
                SetMtx_Q10Status(i)
            Next
        End If
    End Sub
#End Region
End Class
