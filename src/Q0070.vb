' Manages a sampling form bound to the @Q0070 header, where the sampling type decides which of
' three controls can be edited: the rate field, the custom query editor and a parameter matrix.
' Creation binds the controls and fills the Params data table with a fixed list of placeholders
' shown in the matrix. Choosing a new sampling type first presets the rate for types 3 and 4 and
' then applies the editable rules again; data load also applies them. Resizing lays the query
' editor and the matrix side by side inside a frame rectangle.
Imports boUIExt
Public Class Q0070
    Inherits FormExt

    Private WithEvents ioBtn_OK As Button
    Private WithEvents ioCmb_SamplType As ComboBox
    Private ioEdit_CusSql As EditText       '自定义查询语句
    Private ioEdit_SamplRate As EditText     '数量/百分比
    Private WithEvents ioFld_10 As Folder
    Private WithEvents ioMtx_10 As Matrix
    Private ioRec_10 As Rectangle
    Private ioStatic_LSamplRate As StaticText    '数量/百分比
    Private ioDbds_Q0070 As DBDataSource
    ''' <summary>
    ''' Backs the parameter matrix; only LoadParams fills it.
    ''' </summary>
    Private ioDt_Params As DataTable

    Private Sub Q0070_On_Form_Create(BeforeAction As Boolean, CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Create
        If BeforeAction = False Then
            Me.ioBtn_OK = Me.GetItemSpecific("1")
            Me.ioCmb_SamplType = Me.GetItemSpecific("SamplType")
            Me.ioEdit_CusSql = Me.GetItemSpecific("CusSql")
            Me.ioEdit_SamplRate = Me.GetItemSpecific("SamplRate")
            Me.ioFld_10 = Me.GetItemSpecific("Fld_10")
            Me.ioMtx_10 = Me.GetItemSpecific("Mtx_10")
            Me.ioRec_10 = Me.GetItemSpecific("Rec_10")
            Me.ioStatic_LSamplRate = Me.GetItemSpecific("LSamplRate")

            Me.ioDbds_Q0070 = Me.GetDBDataSource("@Q0070")
            Me.ioDt_Params = Me.GetDataTable("Params")

            '自定义抽样查询语句可用参数列表
            LoadParams()
        End If
    End Sub
    Private Sub Q0070_On_Form_Resize(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Resize
        ' Skips resize events that come before the form has items, when the control fields may
        ' still be unset.
        If pVal.BeforeAction = False AndAlso Me.MyForm.Items.Count > 0 Then
            ' The frame spans the form width less 30.
            ioRec_10.Item.Width = Me.MyForm.Width - 30
            ' The frame fills the gap between the folder's bottom and the OK button's top, less
            ' 10; a folder at top 50 with height 20 and OK at 400 gives 400 - 50 - 20 - 10 = 320.
            ioRec_10.Item.Height = ioBtn_OK.Item.Top - ioFld_10.Item.Top - ioFld_10.Item.Height - 10
            ' The query editor leaves 120 units at the frame's right for the 100-wide matrix, and
            ' is 15 shorter than the frame.
            ioEdit_CusSql.Item.Width = ioRec_10.Item.Width - 120
            ioEdit_CusSql.Item.Height = ioRec_10.Item.Height - 15
            ioMtx_10.Item.Width = 100
            ioMtx_10.Item.Height = ioEdit_CusSql.Item.Height
            ' The matrix starts where the editor ends and shares its top and height.
            ioMtx_10.Item.Left = ioEdit_CusSql.Item.Left + ioEdit_CusSql.Item.Width
            ioMtx_10.Item.Top = ioEdit_CusSql.Item.Top
        End If
    End Sub
    Private Sub Q0070_On_FormData_Load(pVal As BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles MyBase.On_FormData_Load
        If pVal.BeforeAction = False Then
            SetItemEnabled()
        End If
    End Sub
    Private Sub ioCmb_SamplType_On_ComboSelect(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioCmb_SamplType.On_ComboSelect
        If pVal.BeforeAction = False Then
            ' Acts only when the selection actually changed, so reselecting the same type does not
            ' overwrite the current rate.
            If pVal.ItemChanged = True Then
                Dim strSamplType As String = ioDbds_Q0070.GetValue("U_SamplType", 0)
                ' Type "3" presets the rate to 100 and type "4" to 0, and SetItemEnabled then
                ' locks the rate field for both; other types keep the current rate.
                If strSamplType = "3" Then
                    ioDbds_Q0070.SetValue("U_SamplRate", 0, "100")
                ElseIf strSamplType = "4" Then
                    ioDbds_Q0070.SetValue("U_SamplRate", 0, "0")
                End If

                SetItemEnabled()
            End If
        End If
    End Sub

#Region " ½Ó¿Ú¿Ø¼þ™e¼þ "

    Private Sub LoadParams()
        ' Clearing first keeps the list at exactly four rows if it is loaded again.
        ioDt_Params.Rows.Clear()

        ' Each Rows.Add is paired with a SetValue of ParamVal, giving the four placeholders in
        ' this order.
        ioDt_Params.Rows.Add(1, True)
        ioDt_Params.SetValue("ParamVal", "@ItemCode")
        ioDt_Params.Rows.Add(1, True)
        ioDt_Params.SetValue("ParamVal", "@ItemVer")
        ioDt_Params.Rows.Add(1, True)
        ioDt_Params.SetValue("ParamVal", "@Quantity")

        ioDt_Params.Rows.Add(1, True)
        ioDt_Params.SetValue("ParamVal", "@SamplQty *")

        ' Refreshes the matrix from the data table so the placeholders appear.
        Me.ioMtx_10.LoadFromDataSource()
    End Sub

#End Region

#Region " ˜ÓƒÈ·½·¨ "

    Private Sub SetItemEnabled()

        ' Type "4" opens the custom query and parameter matrix and locks the rate, "3" locks all
        ' three, and any other type, including empty, opens only the rate. afm_All applies each
        ' setting in every form mode.
        Dim strSamplType As String = ioDbds_Q0070.GetValue("U_SamplType", 0)
        If strSamplType = "4" Then
            Me.ioEdit_SamplRate.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_False)
            Me.ioEdit_CusSql.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
            Me.ioMtx_10.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
        ElseIf strSamplType = "3" Then
            Me.ioEdit_SamplRate.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_False)
            Me.ioEdit_CusSql.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_False)
            Me.ioMtx_10.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_False)
        Else
            Me.ioEdit_SamplRate.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
            Me.ioEdit_CusSql.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_False)
            Me.ioMtx_10.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_False)
        End If

        ' Only type "1" labels the rate as a sampling quantity; every other type, including empty,
        ' labels it as a percentage.
        If strSamplType = "1" Then
            ioStatic_LSamplRate.Caption = "抽样数量"
        Else
            ioStatic_LSamplRate.Caption = "抽样比例(%)"
        End If

    End Sub

#End Region

End Class
