Imports boUIExt
Imports Xunit

Public Class SettingsTests

    <Fact>
    Public Sub OpeningAddsRecordQ0Once()
        Dim app = Client.Start()
        Dim f = app.Open("Q0190")
        Assert.Equal(BoFormMode.fm_OK_MODE, f.Mode)
        Assert.Equal("Q0", f.Items("Code").Value)
        app.Open("Q0190")
        ' Opening the form twice still leaves a single Q0 record.
        Assert.Equal("Q0", Rows("select Code from [@Q0190]"))
    End Sub

    <Fact>
    Public Sub StatusCodesAreUniqueAndFillTheChoices()
        Dim app = Client.Start()
        Dim f = app.Open("Q0190")
        f.EnterValue("Mtx_10", "Code", 1, "B")
        f.EnterValue("Mtx_10", "Name", 1, "Bee")
        f.EnterValue("Mtx_10", "Code", 2, "A")
        f.EnterValue("Mtx_10", "Name", 2, "Ay")
        f.EnterValue("Mtx_10", "Code", 3, "B")
        Assert.Equal("状态与行：1重复", app.StatusBarMessage)
        Dim choices = CType(f.Items("ManQcType").Specific, ComboBox).ValidValues
        Assert.Equal("A:Ay,B:Bee", String.Join(",", choices.Select(Function(v) v.Value & ":" & v.Description)))
        f.EnterValue("Mtx_10", "Code", 3, "C")
        f.ClickItem("1")
        f.DeleteRow("Mtx_10", 1)
        ' Deleting row 1 renumbers the lines, drops B from the choices and puts the form in update
        ' mode.
        Assert.Equal("A:1,C:2", Recs(f, "@Q0191", "U_Code", "LineId"))
        Assert.Equal("A,C", String.Join(",", choices.Select(Function(v) v.Value)))
        Assert.Equal(BoFormMode.fm_UPDATE_MODE, f.Mode)
    End Sub

    <Fact>
    Public Sub DocumentTypesKeepTheirEmployees()
        Dim app = Client.Start()
        Dim f = app.Open("Q0190")
        f.EnterValue("Mtx_20", "ObjType", 1, "13")
        f.EnterValue("Mtx_20", "ObjType", 2, "15")
        Assert.Equal("13:1,15:2", Recs(f, "@Q0192", "U_ObjType", "LineId"))
        f.ClickCell("Mtx_20", "ObjType", 1)
        f.EnterValue("Mtx_30", "EmpID", 1, "E1")
        f.EnterValue("Mtx_30", "EmpID", 2, "E2")
        f.EnterValue("Mtx_30", "EmpID", 3, "E3")
        f.DeleteRow("Mtx_30", 4)
        ' Deleting the trailing blank row and then row 2 leaves E1 and E3.
        f.DeleteRow("Mtx_30", 2)
        Dim m30 As Matrix = f.Items("Mtx_30").Specific
        Assert.Equal("E1,E3", Column(m30, "EmpID"))
        f.ClickCell("Mtx_20", "ObjType", 2)
        m30 = f.Items("Mtx_30").Specific
        Assert.Equal(1, m30.VisualRowCount)
        f.EnterValue("Mtx_30", "EmpID", 1, "E9")
        ' Employees carry their type line's LineId: 1 for type 13, 2 for type 15.
        Assert.Equal("E1:1,E3:1,E9:2", Recs(f, "@Q0193", "U_EmpID", "U_BsLine"))
        f.ClickItem("1")
        f = app.Open("Q0190")
        f.ClickCell("Mtx_20", "ObjType", 1)
        m30 = f.Items("Mtx_30").Specific
        ' Reopening loads the saved employees of type 13, plus a blank row.
        Assert.Equal("E1,E3,", Column(m30, "EmpID"))
        f.DeleteRow("Mtx_20", 1)
        f.ClickItem("1")
        Assert.Equal("E9:2", Rows("select U_EmpID, U_BsLine from [@Q0193]"))
        f.EnterValue("Mtx_20", "ObjType", 2, "17")
        f.EnterValue("Mtx_30", "EmpID", 1, "E7")
        f.DeleteRow("Mtx_20", 1)
        f.ClickCell("Mtx_20", "ObjType", 1)
        ' E7, entered for the new type 17, follows that line when the row above is deleted and it
        ' moves up to row 1.
        Assert.Equal("E7,", Column(f.Items("Mtx_30").Specific, "EmpID"))

        f.ClickItem("ItemQc")
        Assert.Equal("Q0180", app.Forms.ActiveForm.TypeEx)
        ' ItemQc opens Q0180 as a child of the settings form.
        Assert.Same(f, app.Forms.ActiveForm.Father)
        f.Resize(700, 500)
        Assert.Equal(f.Items("Mtx_10").Width + 10, f.Items("Rec_10").Width)
        ' The rectangle stays 10 wider and 15 taller than Mtx_10.
        Assert.Equal(f.Items("Mtx_10").Height + 15, f.Items("Rec_10").Height)
    End Sub

End Class
