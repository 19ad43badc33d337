''' <summary>质检方案维护</summary>
Public NotInheritable Class Q0181
    Inherits boUIExt.FormExt

#Region "初始化业务窗体"

    ''' <summary>[事件方法-Q0181-窗口创建后/当创建标准窗口后,需要处理的其他内容,在此方法内书写代码]</summary>
    ''' <param name="BeforeAction">[参数-/true-前事件 /false-后事件]</param>
    ''' <param name="CreationParam">[参数-/窗体创建参数(BeforeAction为true,传入一个空的创建参数,否则是已填入的参数)]</param>
    ''' <param name="BubbleEvent">[参数-/true-向帽窗体传递,非触发窗体是否处理事件 /false-向帽窗体传递,非触发窗体不处理事件]</param>
    ''' <remarks>使用Me.MyForm使用已经创建的窗体/使用Me.MyApplication.CreateObject创建新的窗体创建参数,如果BeforeAction为true,则使用Me.MyApplication.Forms.AddEx(CreationParam)将窗体添加到窗体集合</remarks>
    Private Sub Q0181_On_Form_Create(ByVal BeforeAction As Boolean, ByVal CreationParam As boUIExt.FormCreationParams, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Create
        ' Runs only in the after phase, once the form exists, so the new button can be placed
        ' relative to item "2".
        If BeforeAction = False Then
            Dim RelativeItem As boUIExt.Item
            Dim NewItem As boUIExt.Item
            RelativeItem = Me.GetItem("2")
            NewItem = Me.MyForm.Items.Add("Q0181", boUIExt.BoFormItemTypes.it_BUTTON)
            NewItem.FromPane = 0
            NewItem.ToPane = 0
            ' The button is 45 wider than item "2" and sits 2 to its right on the same row; e.g.
            ' item "2" at Left 10, Width 65 gives Left 77, Width 110.
            NewItem.Width = RelativeItem.Width + 45
            NewItem.Height = RelativeItem.Height
            NewItem.Left = RelativeItem.Left + RelativeItem.Width + 2
            NewItem.Top = RelativeItem.Top
            ' Storing the specific object in the WithEvents field is what connects the On_Pressed
            ' handler below.
            ioBtn_ItemQc = NewItem.Specific
            ioBtn_ItemQc.Caption = "质检方案维护"
        End If
    End Sub
#End Region

#Region "定义元素"
    ''' <summary>
    ''' Set only by the after-create handler; the pressed and data-load handlers rely on it being
    ''' assigned first.
    ''' </summary>
    Private WithEvents ioBtn_ItemQc As boUIExt.Button
#End Region


    ''' <summary>
    ''' Fires in both the before and after phases; only the after phase does anything.
    ''' </summary>
    Private Sub ioBtn_ItemQc_On_Pressed(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn_ItemQc.On_Pressed
        If pVal.BeforeAction = False Then
            ' Presses are ignored unless the form is in OK or view mode.
            If Me.MyForm.Mode = boUIExt.BoFormMode.fm_OK_MODE OrElse Me.MyForm.Mode = boUIExt.BoFormMode.fm_VIEW_MODE Then
                Dim ItemCode As String
                Dim ItemName As String

                ItemCode = Me.GetItemSpecific("5").Value
                ItemName = Me.GetItemSpecific("7").Value
                ' The code is trimmed, so a null, empty or all-blank value ends the handler
                ' without opening a form.
                If String.IsNullOrEmpty(ItemCode) = False Then
                    ItemCode = ItemCode.Trim()
                End If
                If String.IsNullOrEmpty(ItemCode) Then
                    Return
                End If

                ' Opens a modal form of type Q0180, passing the trimmed code and the untrimmed
                ' name as read-write parameters.
                Dim pCp As boUIExt.FormCreationParams = Me.MyApplication.CreateObject(boUIExt.BoCreatableObjectType.cot_FormCreationParams)
                pCp.FormType = "Q0180"
                pCp.Params.Add("ItemCode", ItemCode, boUIExt.BoParamPermission.bopp_ReadWrite)
                pCp.Params.Add("ItemName", ItemName, boUIExt.BoParamPermission.bopp_ReadWrite)
                pCp.Modal = True
                Me.MyApplication.Forms.AddEx(pCp)
            End If
        End If
    End Sub

    Private Sub Q0181_On_FormData_Load(pVal As boUIExt.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles MyBase.On_FormData_Load
        If pVal.BeforeAction = False Then
            ' Re-enables the button each time record data finishes loading.
            ioBtn_ItemQc.Item.Enabled = True
        End If
    End Sub



End Class
