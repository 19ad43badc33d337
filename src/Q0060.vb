' Switches the edit and combo controls of a form bound to the @Q0060 header between editable and
' read-only, according to four header fields: range type, check frequency, sampling flag and item
' type. Form creation binds all controls and then applies the rules once. Data load, the sampling
' checkbox and the three combo selections apply them again through SetItemEnabled, which always
' reads row 0 of the header. The combo handlers freeze the form while the attributes change and
' unfreeze it in a Finally block. Because every rule is recomputed from the data source, the
' handlers rely on creation having assigned the fields first.
Imports boUIExt
Public Class Q0060
    Inherits FormExt

    Private WithEvents ioCbx_Sampling As CheckBox   '是否抽样
    Private ioEdit_Low As EditText
    Private ioEdit_Up As EditText
    Private ioEdit_FixedValue As EditText
    Private ioEdit_UndValue As EditText
    Private ioEdit_CheckFQty As EditText '检查数量
    Private WithEvents ioCmb_ItemType As ComboBox        '项目类型
    Private WithEvents ioCmb_RangeType As ComboBox       '范围类型
    Private WithEvents ioCmb_QcRsltGp As ComboBox        '质检结果组
    Private WithEvents ioCmb_CheckFreq As ComboBox       '检查频率
    Private ioDbds_Q0060 As DBDataSource

    Private Sub Q0060_On_Form_Create(BeforeAction As Boolean, CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Create
        If BeforeAction = False Then
            Me.ioCbx_Sampling = Me.GetItemSpecific("Sampling")
            Me.ioEdit_Low = Me.GetItemSpecific("LowLimit")
            Me.ioEdit_Up = Me.GetItemSpecific("UpLimit")
            Me.ioEdit_FixedValue = Me.GetItemSpecific("FixedValue")
            Me.ioEdit_UndValue = Me.GetItemSpecific("UndValue")
            Me.ioEdit_CheckFQty = Me.GetItemSpecific("CheckFQty")
            ' Taken straight from the form's DBDataSources collection; SetItemEnabled reads every
            ' rule field from this source.
            Me.ioDbds_Q0060 = Me.MyForm.DataSources.DBDataSources.Item("@Q0060")
            Me.ioCmb_ItemType = Me.GetItemSpecific("ItemType")            '项目类型
            Me.ioCmb_RangeType = Me.GetItemSpecific("RangeType")        '范围类型
            Me.ioCmb_CheckFreq = Me.GetItemSpecific("CheckFreq")        '检查频率
            Me.ioCmb_QcRsltGp = Me.GetItemSpecific("QcRsltGp")            '质检结果组
            ' Applies the rules at creation so the controls match the initial data before any load
            ' or selection happens.
            SetItemEnabled()
        End If
    End Sub
    Private Sub Q0060_On_FormData_Load(pVal As BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles MyBase.On_FormData_Load
        If pVal.BeforeAction = False Then
            ' Applies the rules again once a record has been loaded into the data source, since
            ' each record can carry different types.
            SetItemEnabled()
        End If
    End Sub

    Private Sub ioCbx_Sampling_On_Pressed(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioCbx_Sampling.On_Pressed
        If pVal.BeforeAction = False Then
            ' Runs after the press has been processed, so the rules see the sampling flag's new
            ' state.
            SetItemEnabled()
        End If
    End Sub
    Private Sub ioCmb_ItemType_On_ComboSelect(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioCmb_ItemType.On_ComboSelect

        If pVal.BeforeAction = False Then
            Try
                ' Freezing stops the form from redrawing while several attributes change; the
                ' Finally below thaws it even when SetItemEnabled throws, so the form is never
                ' left frozen.
                Me.MyForm.Freeze(True)
                SetItemEnabled()
            Catch ex As Exception
                ' The exception is passed on to the event caller, with the Finally block running
                ' first.
                Throw ex
            Finally
                Me.MyForm.Freeze(False)
            End Try

        End If
    End Sub

    Private Sub ioCmb_RangeType_On_ComboSelect(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioCmb_RangeType.On_ComboSelect
        If pVal.BeforeAction = False Then
            Try
                Me.MyForm.Freeze(True)
                ' Same freeze-and-thaw pattern as the item type handler, since a range type change
                ' switches four fields at once.
                SetItemEnabled()
            Catch ex As Exception
                Throw ex
            Finally
                Me.MyForm.Freeze(False)
            End Try

        End If
    End Sub

    Private Sub ioCmb_CheckFreq_On_ComboSelect(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioCmb_CheckFreq.On_ComboSelect
        If pVal.BeforeAction = False Then
            Try
                Me.MyForm.Freeze(True)
                ' Same freeze-and-thaw pattern; a check frequency change switches CheckFQty and
                ' the other rules together.
                SetItemEnabled()
            Catch ex As Exception
                Throw ex
            Finally
                Me.MyForm.Freeze(False)
            End Try

        End If
    End Sub
#Region " ˜ÓƒÈ·½·¨ "

    Private Sub SetItemEnabled()
        ' Range type "1" makes LowLimit and UpLimit editable, "2" makes FixedValue and UndValue
        ' editable, and any other value, including empty, locks all four.
        Dim strRangeType As String = ioDbds_Q0060.GetValue("U_RangeType", 0)
        If strRangeType = "1" Then
            ' The OK, Add and Find mode flags are summed into one mask; mvb_True makes the field
            ' editable in each of those modes, and mvb_False makes it read-only.
            Me.ioEdit_Low.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok + BoAutoFormMode.afm_Add + BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_True)
            Me.ioEdit_Up.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok + BoAutoFormMode.afm_Add + BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_True)
            Me.ioEdit_FixedValue.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok + BoAutoFormMode.afm_Add + BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_False)
            Me.ioEdit_UndValue.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok + BoAutoFormMode.afm_Add + BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_False)
        ElseIf strRangeType = "2" Then
            Me.ioEdit_Low.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok + BoAutoFormMode.afm_Add + BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_False)
            Me.ioEdit_Up.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok + BoAutoFormMode.afm_Add + BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_False)
            Me.ioEdit_FixedValue.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok + BoAutoFormMode.afm_Add + BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_True)
            Me.ioEdit_UndValue.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok + BoAutoFormMode.afm_Add + BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_True)
        Else
            Me.ioEdit_Low.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok + BoAutoFormMode.afm_Add + BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_False)
            Me.ioEdit_Up.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok + BoAutoFormMode.afm_Add + BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_False)
            Me.ioEdit_FixedValue.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok + BoAutoFormMode.afm_Add + BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_False)
            Me.ioEdit_UndValue.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok + BoAutoFormMode.afm_Add + BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_False)
        End If

        ' Check frequency "1" alone makes CheckFQty editable; every other value, including empty,
        ' locks it.
        Dim strCheckFreq As String = ioDbds_Q0060.GetValue("U_CheckFreq", 0)
        If strCheckFreq = "1" Then
            Me.ioEdit_CheckFQty.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok + BoAutoFormMode.afm_Add + BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_True)
        Else
            Me.ioEdit_CheckFQty.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok + BoAutoFormMode.afm_Add + BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_False)
        End If

        Dim strSampling As String = ioDbds_Q0060.GetValue("U_Sampling", 0)
        ' SamplPlan is disabled when the form is in Edit mode, when U_Sampling is empty, or when
        ' it is "N". It is enabled only for "Y" outside Edit mode, so "Y" in Add mode enables it
        ' while "Y" in Edit mode disables it. Any other non-empty value outside Edit mode leaves
        ' its current state unchanged.
        If Not ((Me.MyForm.Mode <> BoFormMode.fm_EDIT_MODE) AndAlso (Not String.IsNullOrEmpty(strSampling))) OrElse strSampling = "N" Then
            Me.GetItem("SamplPlan").Enabled = False
        ElseIf strSampling = "Y" Then
            Me.GetItem("SamplPlan").Enabled = True
        End If

        Dim strItemType As String = ioDbds_Q0060.GetValue("U_ItemType", 0)
        ' Item types "2", "3" and "4" make the result group combo editable. Types "1", "5", "6"
        ' and any other value, including empty, lock it, so the last two branches end the same
        ' way.
        If strItemType = "2" Or strItemType = "3" Or strItemType = "4" Then
            Me.ioCmb_QcRsltGp.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok + BoAutoFormMode.afm_Add + BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_True)
        ElseIf strItemType = "1" Or strItemType = "5" Or strItemType = "6" Then
            Me.ioCmb_QcRsltGp.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok + BoAutoFormMode.afm_Add + BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_False)
        Else
            Me.ioCmb_QcRsltGp.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok + BoAutoFormMode.afm_Add + BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_False)
        End If

    End Sub


#End Region
End Class
