Imports boCoreEx.Constants
Imports boUIExt
Imports sapb1.Application

''' <summary>
''' Form class that hooks form creation and OK-button presses so that the record's code and name can
''' be checked before the OK action goes ahead.
''' </summary>
Public Class Q0010 : Inherits FormExt

    Private ioDbsQ0010 As DBDataSource

    Private WithEvents ioBtnOK As Button

    Private Sub Q0010_On_Form_Create(BeforeAction As Boolean, CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Create
        ' Work happens only after creation, when the form's data sources and items exist.
        If BeforeAction Then Exit Sub
        ioDbsQ0010 = MyForm.DataSources.DBDataSources.Item("@Q0010")

        ' Wrapping item "1" routes its presses to ioBtnOK_On_Pressed.
        ioBtnOK = GetItemSpecific("1")

    End Sub

    Private Sub ioBtnOK_On_Pressed(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtnOK.On_Pressed
        ' Checks run only in the before phase, where setting BubbleEvent to False cancels the
        ' press.
        If pVal.BeforeAction Then
            '检查必填
            Dim lsCode = ioDbsQ0010.GetValue("Code", 0)
            ' Only add and update are checked. Other modes, such as find, pass with empty
            ' fields.
            If MyForm.Mode = BoFormMode.fm_ADD_MODE OrElse MyForm.Mode = BoFormMode.fm_UPDATE_MODE Then
                ' Code is checked first, so when it is empty, Name is never read and only one
                ' message appears.
                If String.IsNullOrEmpty(lsCode) Then
                    MyForm.SetStatusBarMessage("Q0010001", "缺少代码！", Nothing, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
                    ' Stops the press, so the OK action does not proceed with the missing field.
                    BubbleEvent = False
                    Exit Sub
                End If

                Dim lsName = ioDbsQ0010.GetValue("Name")
                If String.IsNullOrEmpty(lsName) Then
                    MyForm.SetStatusBarMessage("Q0010002", "名称不可为空！", Nothing, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
                    BubbleEvent = False
                    Exit Sub
                End If
            Else
            End If
        Else
        End If
    End Sub

End Class
