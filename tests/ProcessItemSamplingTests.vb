Imports boUIExt
Imports Xunit

''' <summary>
''' Covers forms Q0040, Q0060 and Q0070, each on a fresh database. The checks are stored
''' characteristic lines, a Sampling switch that enables the plan field, fields locked or opened by
''' type values, and layout after resize. Editable reads an item's auto-managed editable attribute
''' for a given form mode, so each check holds for that mode rather than only the current one.
''' </summary>
Public Class ProcessItemSamplingTests

    Private Shared Function Editable(f As Form, item As String, mode As BoAutoFormMode) As Boolean
        Return f.Items(item).GetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, mode)
    End Function

    <Fact>
    Public Sub Q0040StoresChosenCharacteristicsAndFollowsSampling()
        Dim app = Client.Start()
        app.Execute("insert into [@Q0060] (Code, Name) values ('C1', 'Length'), ('C2', 'Width')")
        Dim f = app.Open("Q0040")
        f.EnterValue("Code", "P1")
        f.EnterValue("Name", "Cut")
        ' Picking two characteristics on row 1 fills rows 1 and 2 and adds a blank third row,
        ' hence LineIds 1,2,3.
        f.ChooseFromList("Mtx_10", "CharCode", 1, {"C1", "C2"})
        Dim m As Matrix = f.Items("Mtx_10").Specific
        Assert.Equal("1,2,3", Column(m, "LineId"))
        f.ClickItem("Sampling")
        Assert.True(f.Items("SamplPlan").Enabled)
        f.ClickItem("1")
        ' Only the two filled lines are stored, with names copied from @Q0060.
        Assert.Equal("P1:1:C1:Length,P1:2:C2:Width", Rows("select Code, LineId, U_CharCode, U_CharName from [@Q0041] order by LineId"))
        ' Two more clicks turn Sampling on and off, disabling SamplPlan. Reloading P1, saved with
        ' sampling on, enables it again.
        f.ClickItem("Sampling")
        f.ClickItem("Sampling")
        Assert.False(f.Items("SamplPlan").Enabled)
        f.BusinessObject.GetByKey("P1")
        Assert.True(f.Items("SamplPlan").Enabled)
        f.Resize(700, 500)
        ' The rectangle stays 10 wider and 15 taller than the matrix.
        Assert.Equal(m.Item.Width + 10, f.Items("Rec_10").Width)
        Assert.Equal(m.Item.Height + 15, f.Items("Rec_10").Height)
    End Sub

    <Fact>
    Public Sub Q0060LocksFieldsByTypesAndTakesChosenPlan()
        Dim app = Client.Start()
        app.Execute("insert into [@Q0070] (Code, Name, U_SamplType, U_SamplRate, U_Dstructive) values ('S1', 'Tenth', '2', '10', 'Y')")
        app.Execute("insert into [@Q0060] (Code, Name, U_RangeType, U_ItemType, U_Sampling) values ('C1', 'Length', '2', '3', 'Y')")
        Dim f = app.Open("Q0060")
        ' Before any type is chosen, the limit, fixed value and result group fields are locked in
        ' every mode.
        For Each mode In {BoAutoFormMode.afm_Ok, BoAutoFormMode.afm_Add, BoAutoFormMode.afm_Find}
            Assert.False(Editable(f, "LowLimit", mode) OrElse Editable(f, "FixedValue", mode) OrElse Editable(f, "QcRsltGp", mode))
        Next
        f.EnterValue("RangeType", "1")
        f.EnterValue("CheckFreq", "1")
        f.EnterValue("ItemType", "2")
        ' RangeType 1 opens the limits, CheckFreq 1 the check quantity and ItemType 2 the result
        ' group, while UndValue stays locked.
        Assert.True(Editable(f, "LowLimit", BoAutoFormMode.afm_Find) AndAlso Editable(f, "UpLimit", BoAutoFormMode.afm_Ok) AndAlso Editable(f, "CheckFQty", BoAutoFormMode.afm_Add) AndAlso Editable(f, "QcRsltGp", BoAutoFormMode.afm_Ok))
        Assert.False(Editable(f, "UndValue", BoAutoFormMode.afm_Add))
        f.EnterValue("ItemType", "5")
        ' ItemType 5 locks the result group again.
        Assert.False(Editable(f, "QcRsltGp", BoAutoFormMode.afm_Ok))
        f.ClickItem("Sampling")
        Assert.True(f.Items("SamplPlan").Enabled)
        f.ChooseFromList("SamplPlan", {"S1"})
        ' Choosing S1 copies its name, type, rate and destructive flag from @Q0070.
        Assert.Equal("S1 Tenth 2 10 Y", String.Join(" ", {"SamplPlan", "SamplName", "SamplType", "SamplRate", "Dstructive"}.Select(Function(i) f.Items(i).Value)))
        f.ClickItem("Sampling")
        Assert.False(f.Items("SamplPlan").Enabled)
        f.BusinessObject.GetByKey("C1")
        ' Loading C1 applies its stored RangeType 2, ItemType 3 and Sampling Y: fixed value and
        ' result group open, limits and check quantity locked, plan enabled.
        Assert.True(Editable(f, "FixedValue", BoAutoFormMode.afm_Ok) AndAlso Editable(f, "QcRsltGp", BoAutoFormMode.afm_Ok) AndAlso f.Items("SamplPlan").Enabled)
        Assert.False(Editable(f, "LowLimit", BoAutoFormMode.afm_Ok) OrElse Editable(f, "CheckFQty", BoAutoFormMode.afm_Ok))
    End Sub

    <Fact>
    Public Sub Q0070SetsRateAndLocksByTypeAndLaysOutQuery()
        Dim app = Client.Start()
        Dim f = app.Open("Q0070")
        Dim m As Matrix = f.Items("Mtx_10").Specific
        ' The parameter matrix starts with four fixed parameters, the last one marked with a star.
        Assert.Equal("@ItemCode,@ItemVer,@Quantity,@SamplQty *", Column(m, "ParamVal"))
        f.EnterValue("SamplType", "3")
        ' SamplType 3 forces rate 100 and locks the rate, custom SQL and parameter matrix.
        Assert.Equal("100", f.Items("SamplRate").Value)
        Assert.False(Editable(f, "SamplRate", BoAutoFormMode.afm_Add) OrElse Editable(f, "CusSql", BoAutoFormMode.afm_Add) OrElse Editable(f, "Mtx_10", BoAutoFormMode.afm_Ok))
        f.EnterValue("SamplType", "4")
        ' Type 4 forces rate 0 and opens custom SQL and the matrix, but keeps the rate locked.
        ' Type 1 reopens the rate and changes its label.
        Assert.Equal("0", f.Items("SamplRate").Value)
        Assert.True(Editable(f, "CusSql", BoAutoFormMode.afm_Add) AndAlso Editable(f, "Mtx_10", BoAutoFormMode.afm_Find))
        Assert.False(Editable(f, "SamplRate", BoAutoFormMode.afm_Add))
        Assert.Equal("抽样比例(%)", CType(f.Items("LSamplRate").Specific, StaticText).Caption)
        f.EnterValue("SamplType", "1")
        Assert.True(Editable(f, "SamplRate", BoAutoFormMode.afm_Add))
        Assert.False(Editable(f, "CusSql", BoAutoFormMode.afm_Add))
        Assert.Equal("抽样数量", CType(f.Items("LSamplRate").Specific, StaticText).Caption)
        f.Resize(600, 400)
        ' At width 600 the rectangle is 570 wide and CusSql 450. The matrix starts right after
        ' CusSql, at the same top.
        Assert.Equal(570, f.Items("Rec_10").Width)
        Assert.Equal(450, f.Items("CusSql").Width)
        Assert.Equal(f.Items("CusSql").Left + 450, m.Item.Left)
        Assert.Equal(f.Items("CusSql").Top, m.Item.Top)
    End Sub

End Class
