Imports boUIExt
Public Class Q0030
    Inherits FormExt
    Private ioDbds_Q0030 As DBDataSource

    Private Sub Q0030_On_Form_Create(BeforeAction As Boolean, CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Create
        ' The before-action pass does nothing, so only the after-action pass sets the field.
        If BeforeAction = False Then
            Me.ioDbds_Q0030 = Me.MyForm.DataSources.DBDataSources.Item("@Q0030")
        End If
    End Sub
End Class
