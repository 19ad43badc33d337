Imports boUIExt
''' <summary>
''' The sampling document: opened with the DocEntry of a document above 0, it shows that document.
''' </summary>
Public Class B1250
    Inherits FormExt

    Private Sub B1250_On_Form_Create(BeforeAction As Boolean, CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Create
        If BeforeAction = False Then
            Dim liDocEntry As Integer
            Integer.TryParse(Convert.ToString(MyForm.Params("DocEntry").Value), liDocEntry)
            If liDocEntry > 0 Then MyForm.BusinessObject.GetByKey(liDocEntry.ToString)
        End If
    End Sub
End Class
