' Keeps the DBDataSource of the @Q0090 table in a field once the form has been created, for the
' class's later use.
Imports boCoreEx
Imports boUIExt
Imports sapb1.Application

Public Class Q0090 : Inherits FormExt
    Private ioDbds_Q0090 As DBDataSource

    Private Sub Q0090_On_Form_Create(BeforeAction As Boolean, CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Create
        ' Runs only in the after-phase of creation, once the form and its data sources exist.
        If BeforeAction Then Exit Sub

        ioDbds_Q0090 = MyForm.DataSources.DBDataSources.Item("@Q0090")

    End Sub
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer,
        ByVal lpOperation As String, ByVal lpFile As String,
        ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Long

End Class
