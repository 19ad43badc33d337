' Drives a form with a header data source @Q0040 and a line data source @Q0041 shown in a
' single-select matrix. Creation binds the controls and data sources, and every later handler
' depends on those fields. Each new matrix row gets a LineId one above the highest existing one.
' The header's sampling flag decides whether the SamplPlan item is enabled, and this is checked
' again on data load and after each press of the sampling checkbox.
Imports boUIExt
Public Class Q0040
    Inherits FormExt

    Private WithEvents ioBtn_OK As Button
    Private WithEvents ioCbx_Sampling As CheckBox  '是否抽样
    Private WithEvents ioCmb_QcRsltGp As ComboBox         '质检结果组
    Private ioFld_10 As Folder
    Private WithEvents ioMtx_10 As Matrix
    Private ioRec_10 As Rectangle
    Private ioDbds_Q0040, ioDbds_Q0041 As DBDataSource

    Private Sub Q0040_On_Form_Create(BeforeAction As Boolean, CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Create
        If BeforeAction = False Then
            Me.ioBtn_OK = Me.GetItemSpecific("1")
            Me.ioCbx_Sampling = Me.GetItemSpecific("Sampling")
            Me.ioCmb_QcRsltGp = Me.GetItemSpecific("QcRsltGp")
            Me.ioFld_10 = Me.GetItemSpecific("Fld_10")
            Me.ioMtx_10 = Me.GetItemSpecific("Mtx_10")
            Me.ioRec_10 = Me.GetItemSpecific("Rec_10")

            Me.ioDbds_Q0040 = Me.GetDBDataSource("@Q0040")
            Me.ioDbds_Q0041 = Me.GetDBDataSource("@Q0041")

            Me.ioMtx_10.SetAutoAddRow("CharCode", True)
            Me.ioMtx_10.SetSelectionModeEx(BoMatrixSelect.ms_Single, False)
            Me.ioMtx_10.AutoSelectRow = True
            Me.ioMtx_10.FillMultiRowsValue = True

        End If
    End Sub
    Private Sub Q0040_On_Form_Resize(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Resize
        ' Skips resize events that arrive before the form has items, when the control fields may
        ' still be unset.
        If pVal.BeforeAction = False AndAlso Me.MyForm.Items.Count > 0 Then
            ' Keeps the rectangle 10 units wider and 15 taller than the matrix; for example, a 400
            ' by 200 matrix gives a 410 by 215 frame.
            ioRec_10.Item.Width = ioMtx_10.Item.Width + 10
            ioRec_10.Item.Height = ioMtx_10.Item.Height + 15
        End If
    End Sub
    Private Sub Q0040_On_FormData_Load(pVal As BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles MyBase.On_FormData_Load
        If pVal.BeforeAction = False Then
            SetItemEnabled()
        End If
    End Sub

    Private Sub ioCbx_Sampling_On_Pressed(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioCbx_Sampling.On_Pressed
        If pVal.BeforeAction = False Then
            SetItemEnabled()
        End If
    End Sub

    Private Sub ioMtx_10_On_RowAdd(BeforeAction As Boolean, FormUID As String, ItemUID As String, StartRow As Integer, RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioMtx_10.On_RowAdd
        If BeforeAction = False Then
            ' Matrix rows count from 1 and data source rows from 0, so the new row StartRow is
            ' addressed at offset StartRow - 1.
            ioDbds_Q0041.Offset = StartRow - 1
            ' Copies the new row's cells into the line source first, so writing the row back below
            ' keeps them alongside the new LineId.
            ioMtx_10.GetLineData(StartRow)
            ioDbds_Q0041.SetValue("LineId", GetQ0041NewLineId().ToString)
            ioMtx_10.SetLineData(StartRow)
        End If
    End Sub
#Region " ˜ÓƒÈ·½·¨ "

    '获取子表的新LineId
    Private Function GetQ0041NewLineId() As Integer
        ' Scans every row of the line source for the largest LineId and returns one more; LineIds
        ' 1, 2 and 5 give 6, and gaps are never reused.
        Dim intLineId As Integer
        Dim intNewLineId As Integer = 0

        ' Pushes unsaved matrix edits into the line source first, so rows typed but not yet
        ' flushed are counted.
        Me.ioMtx_10.FlushToDataSource()

        For i As Integer = 0 To ioDbds_Q0041.Size - 1
            ' A value that fails to parse, such as an empty cell, leaves intLineId at 0 and so
            ' never raises the maximum; with no parseable rows the result is 1.
            Integer.TryParse(ioDbds_Q0041.GetValue("LineId", i), intLineId)
            If intLineId > intNewLineId Then
                intNewLineId = intLineId
            End If
        Next
        Return intNewLineId + 1
    End Function

    '根据数据源设置控件可用不可用
    Private Sub SetItemEnabled()
        ' Only a header U_Sampling of exactly "Y" enables SamplPlan; "N", empty or any other value
        ' disables it.
        Dim strSampling As String = ioDbds_Q0040.GetValue("U_Sampling", 0)
        If strSampling = "Y" Then
            Me.GetItem("SamplPlan").Enabled = True
        Else
            Me.GetItem("SamplPlan").Enabled = False
        End If
    End Sub

#End Region
End Class
