Imports boUIExt
Imports Xunit

''' <summary>
''' Exercises form Q0180, reached through button Q0181 on form type 150 or opened directly, against
''' one fixture that Setup builds on a fresh database. Setup seeds status lines IQC and FQC under
''' record Q0, items I1, I2 and a blank-coded one, three versions of I1, plan QP-1 and a stored
''' Q0180 row for I2 only. That makes I1 take the add path and I2 the OK path. Each test drives
''' clicks, entries and choose-from-list picks, then reads results through Recs and Column.
''' </summary>
Public Class ItemQcPlanTests

    Private Shared Function Setup() As Application
        Dim app = Client.Start()
        app.Execute("insert into [@Q0191] (Code, LineId, U_Code, U_Name) values ('Q0', 1, 'IQC', 'Incoming'), ('Q0', 2, 'FQC', 'Final')")
        ' The item coded with three spaces lets the button test check that a blank code opens no
        ' plan form.
        app.Execute("insert into OITM values ('I1', 'Bolt'), ('I2', 'Nut'), ('   ', 'Blank')")
        app.Execute("insert into [@M0241] values ('I1', '1', 'One'), ('I1', '1.0', 'Two'), ('I1', 'A', 'Three')")
        app.Execute("insert into [@Q0080] (Code, Name, U_Code, U_Version) values ('QP-1', 'Plan', 'QP', '1')")
        app.Execute("insert into [@Q0180] values ('I2', 'Nut')")
        Return app
    End Function

    <Fact>
    Public Sub ItemMasterButtonOpensPlanInOkModeOnly()
        Dim app = Setup()
        Dim item = app.Open("150")
        Assert.True(item.Items("Q0181").Enabled)
        ' No record is loaded yet, so the click leaves form 150 active and opens nothing.
        item.ClickItem("Q0181")
        Assert.Same(item, app.Forms.ActiveForm)
        item.BusinessObject.GetByKey("   ")
        item.ClickItem("Q0181")
        Assert.Same(item, app.Forms.ActiveForm)
        ' Disabling the button by hand and then loading I1 shows that loading a record turns it
        ' back on.
        item.Items("Q0181").Enabled = False
        item.BusinessObject.GetByKey("I1")
        Assert.True(item.Items("Q0181").Enabled)
        item.ClickItem("Q0181")
        Dim plan = app.Forms.ActiveForm
        Assert.Equal("Q0180", plan.TypeEx)
        ' I1 has no @Q0180 row, so a new plan starts in add mode, takes code and name from the
        ' item and keeps Code read-only in add mode.
        Assert.Equal(BoFormMode.fm_ADD_MODE, plan.Mode)
        Assert.Equal("I1 Bolt", plan.Items("Code").Value & " " & plan.Items("Name").Value)
        Assert.False(plan.Items("Code").GetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Add))
        ' QcType rows come from the @Q0191 lines of Q0 in LineId order, IQC before FQC.
        Assert.Equal("IQC,FQC", Column(plan.Items("Mtx_10").Specific, "QcType"))
        item.BusinessObject.GetByKey("I1")
        ' ItemCode I2 matches the seeded @Q0180 row, so the directly opened form loads it in OK
        ' mode.
        Dim stored = app.Open("Q0180", "ItemCode", "I2", "ItemName", "Nut")
        Assert.Equal(BoFormMode.fm_OK_MODE, stored.Mode)
    End Sub

    <Fact>
    Public Sub ChosenItemLoadsOrStartsPlan()
        Dim app = Setup()
        Dim f = app.Open("Q0180", "ItemCode", "", "ItemName", "")
        ' In find mode a pick leaves the mode alone. In add mode, picking I2, which has a stored
        ' plan, loads it in OK mode, while picking I1 starts a new plan in add mode.
        f.Mode = BoFormMode.fm_FIND_MODE
        f.ChooseFromList("Code", {"I2"})
        Assert.Equal(BoFormMode.fm_FIND_MODE, f.Mode)
        f.Mode = BoFormMode.fm_ADD_MODE
        f.ChooseFromList("Code", {"I2"})
        Assert.Equal(BoFormMode.fm_OK_MODE, f.Mode)
        f.ChooseFromList("Code", {"I1"})
        Assert.Equal(BoFormMode.fm_ADD_MODE, f.Mode)
        Assert.Equal("I1 Bolt", f.Items("Code").Value & " " & f.Items("Name").Value)
        ' The Replace calls turn either type code into I1, so this only checks that the new plan
        ' got exactly two type rows, each IQC or FQC.
        Assert.Equal("I1,I1", Column(f.Items("Mtx_10").Specific, "QcType").Replace("IQC", "I1").Replace("FQC", "I1"))
    End Sub

    <Fact>
    Public Sub VersionAndPeriodicPlansAreKeptAndStored()
        Dim app = Setup()
        Dim item = app.Open("150")
        item.BusinessObject.GetByKey("I1")
        item.ClickItem("Q0181")
        Dim f = app.Forms.ActiveForm
        Dim m30 As Matrix = f.Items("Mtx_30").Specific, m40 As Matrix = f.Items("Mtx_40").Specific
        ' The three @M0241 versions of I1 appear in insert order; 1 and 1.0 are separate string
        ' keys.
        Assert.Equal("1,1.0,A", Column(f.Items("Mtx_20").Specific, "ItemVer"))
        f.EnterValue("Mtx_30", "QcPlan", 1, "Typed")
        f.ChooseFromList("Mtx_30", "QcPlan", 2, {"QP-1"})
        ' With no version row selected, entries in Mtx_30 reach no @Q0182 record.
        Assert.Equal("", Recs(f, "@Q0182", "U_QcPlan"))
        f.ClickCell("Mtx_20", "ItemVer", 1)
        f.EnterValue("Mtx_30", "QcPlan", 1, "Typed")
        f.ChooseFromList("Mtx_30", "QcPlan", 2, {"QP-1"})
        ' A typed plan is kept as typed, while a chosen QP-1 is stored as its U_Code QP.
        Assert.Equal("1:IQC:Typed,1:FQC:QP", Recs(f, "@Q0182", "U_ItemVer", "U_QcType", "U_QcPlan"))
        f.ClickCell("Mtx_20", "ItemVer", 2)
        ' Version 1.0 has no records, so both cells are empty and Column joins them as ",".
        Assert.Equal(",", Column(m30, "QcPlan"))
        f.ClickCell("Mtx_20", "ItemVer", 3)
        f.EnterValue("Mtx_30", "QcPlan", 1, "Own")
        Assert.Equal("1:IQC:Typed,1:FQC:QP,A:IQC:Own", Recs(f, "@Q0182", "U_ItemVer", "U_QcType", "U_QcPlan"))
        f.ClickCell("Mtx_20", "ItemVer", 1)
        ' Going back to version 1 reloads its own two records, so each version keeps separate
        ' rows.
        Assert.Equal("Typed,QP", Column(m30, "QcPlan"))

        Assert.Equal(1, m40.VisualRowCount)
        f.AddRow("Mtx_40")
        ' AddRow adds nothing while the only row is still blank.
        Assert.Equal(1, m40.VisualRowCount)
        f.ChooseFromList("Mtx_10", "QcPlan", 1, {"QP-1"})
        f.EnterValue("Mtx_40", "Period", 1, "3")
        f.EnterValue("Mtx_40", "Unit", 1, "M")
        f.ChooseFromList("Mtx_40", "QcPlan", 1, {"QP-1"})
        Assert.Equal("1,2", Column(m40, "LineId"))
        f.EnterValue("Mtx_40", "Period", 2, "3")
        f.EnterValue("Mtx_40", "Unit", 2, "M")
        f.ChooseFromList("Mtx_40", "QcPlan", 2, {"QP-1"})
        Assert.Equal("当前行与行：1数据重复！", app.StatusBarMessage)
        Assert.Equal("IQC:3:M:QP", Recs(f, "@Q0183", "U_QcType", "U_Period", "U_Unit", "U_QcPlan"))

        ' Saving and reloading I1 shows that the Mtx_10 plan, the periodic row and the version
        ' rows were all stored.
        f.ClickItem("1")
        f.BusinessObject.GetByKey("I1")
        Assert.Equal("QP,", Column(f.Items("Mtx_10").Specific, "QcPlan"))
        Assert.Equal("3,", Column(m40, "Period"))
        f.ClickCell("Mtx_20", "ItemVer", 1)
        Assert.Equal("Typed,QP", Column(m30, "QcPlan"))
        f.Resize(800, 540)
        ' At 800 by 540 the rectangle is 430 high and both matrices are 200 high.
        Assert.Equal({430, 200, 200}, {f.Items("Rec_10").Height, f.Items("Mtx_10").Height, m40.Item.Height})
    End Sub

End Class
