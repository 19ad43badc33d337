Imports boUIExt
Imports Xunit

Public Class QcPlanTests

    Private Shared Function Plan() As (Application, Form)
        Dim app = Client.Start()
        app.Execute("insert into [@Q0070] (Code, Name, U_SamplType, U_SamplRate) values ('S1', 'Tenth', '2', '10')")
        app.Execute("insert into [@Q0040] (Code, Name, U_Sampling, U_SamplPlan) values ('P1', 'Cut', 'N', ''), ('P2', 'Weld', 'Y', 'S1')")
        app.Execute("insert into [@Q0060] (Code, Name, U_Sampling, U_SamplPlan, U_QcRsltGp, U_JudgeStd) values ('C1', 'Length', 'Y', 'S1', 'G60', 'Y'), ('C2', 'Width', 'N', '', 'G60', 'N')")
        app.Execute("insert into [@Q0041] (Code, LineId, U_CharCode, U_CharName, U_QcRsltGp, U_Judge) values ('P1', 1, 'C1', 'Length', '', 'Y'), ('P1', 2, 'C2', 'Width', 'G41', 'N')")
        Dim f = app.Open("Q0080")
        f.ClickCell("Mtx_10", "ChkAll", 1)
        f.ChooseFromList("Mtx_10", "PcsCode", 1, {"P1", "P2"})
        Return (app, f)
    End Function

    <Fact>
    Public Sub ProcessesFillCharacteristicsAndSamplingRules()
        Dim f = Plan().Item2
        ' Process numbers step by 10 per row, and a blank third row waits for the next pick.
        Assert.Equal("10:P1,20:P2,30:", Recs(f, "@Q0081", "U_PcsNo", "U_PcsCode"))
        ' P1's lines become characteristics of process 10. The empty group on C1's line falls back
        ' to C1's G60 from @Q0060, while C2's G41 is kept.
        Assert.Equal("10:C1:Y:G60:Y,10:C2:N:G41:N", Recs(f, "@Q0082", "U_PcsNo", "U_CharCode", "U_Sampling", "U_QcRsltGp", "U_Judge"))
        ' C1, which samples with S1, gets a level-3 rule under process 10; P2 gets a level-2 rule
        ' with no characteristic.
        Assert.Equal("3:10:C1:S1,2:20::S1", Recs(f, "@Q0083", "U_Level", "U_PcsNo", "U_CharCode", "U_SamplPlan"))
        Dim m30 As Matrix = f.Items("Mtx_30").Specific
        f.EnterValue("Mtx_30", "Level", 3, "2")
        ' A level-2 rule opens column 3 and locks column 5; a level-3 rule does the reverse.
        Assert.True(m30.CommonSetting.GetCellEditable(3, 3))
        Assert.False(m30.CommonSetting.GetCellEditable(3, 5))
        f.ChooseFromList("Mtx_30", "PcsCode", 3, {"1"})
        ' The process list for rules offers P1 but not P2, which already has a level-2 rule.
        Assert.Contains("'P1'", f.ChooseFromLists("CFL_Pcs30").FullSQL)
        Assert.DoesNotContain("'P2'", f.ChooseFromLists("CFL_Pcs30").FullSQL)
        f.ChooseFromList("Mtx_30", "SamplPlan", 3, {"S1"})
        ' A level-2 rule on process 10 sets sampling Y on that process and on all its
        ' characteristics.
        Assert.Equal("10:Y,20:Y,30:", Recs(f, "@Q0081", "U_PcsNo", "U_Sampling"))
        Assert.Equal("C1:Y,C2:Y", Recs(f, "@Q0082", "U_CharCode", "U_Sampling"))
        f.EnterValue("Mtx_30", "Level", 4, "3")
        Assert.True(m30.CommonSetting.GetCellEditable(4, 5))
        Assert.False(m30.CommonSetting.GetCellEditable(4, 3))
        f.ChooseFromList("Mtx_30", "CharCode", 4, {})
        ' The characteristic list offers C2 but not C1, which already has a level-3 rule.
        Assert.Contains("'C2'", f.ChooseFromLists("CFL_Char30").FullSQL)
        Assert.DoesNotContain("'C1'", f.ChooseFromLists("CFL_Char30").FullSQL)
        f.EnterValue("Mtx_30", "Level", 5, "1")
        ' After the P1 rule is deleted, process 10 and C2 fall back to N, while C1 keeps Y from
        ' its own level-3 rule.
        f.DeleteRow("Mtx_30", 3)
        Assert.Equal("10:N,20:Y,30:N", Recs(f, "@Q0081", "U_PcsNo", "U_Sampling"))
        Assert.Equal("C1:Y,C2:N", Recs(f, "@Q0082", "U_CharCode", "U_Sampling"))
        f.DeleteRow("Mtx_10", 1)
        Assert.Equal("", Recs(f, "@Q0082", "U_CharCode"))
        ' Deleting process 10 removes its characteristics and its rule; the other rules keep their
        ' order.
        Assert.Equal("2:20,3:,1:", Recs(f, "@Q0083", "U_Level", "U_PcsNo"))
    End Sub

    <Fact>
    Public Sub CharacteristicsGridReachesQ0082()
        Dim r = Plan()
        Dim app = r.Item1, f = r.Item2
        Dim m20 As Matrix = f.Items("Mtx_20").Specific
        ' Mtx_20 shows the characteristics of the selected process 10, plus a blank row.
        Assert.Equal("C1,C2,", Column(m20, "CharCode"))
        Dim low = m20.Columns("LowLimit").Index
        ' LowLimit is editable only where Judge is on; ticking Judge on row 2 opens it.
        Assert.True(m20.CommonSetting.GetCellEditable(1, low))
        Assert.False(m20.CommonSetting.GetCellEditable(2, low))
        f.ClickCell("Mtx_20", "Judge", 2)
        Assert.True(m20.CommonSetting.GetCellEditable(2, low))
        f.ClickCell("Mtx_10", "PcsCode", 2)
        ' Process 20 has no characteristics yet, so only the blank row shows.
        Assert.Equal(1, m20.VisualRowCount)
        f.EnterValue("Mtx_20", "CharCode", 1, "C2")
        f.EnterValue("Mtx_20", "CharName", 1, "Width")
        f.ChooseFromList("Mtx_20", "CharCode", 2, {"C1"})
        f.EnterValue("Mtx_20", "QcRsltGp", 2, "G9")
        f.EnterValue("Mtx_20", "CharCode", 3, "C3")
        f.EnterValue("Mtx_20", "CharName", 3, "Depth")
        ' Rows entered under process 20 are stored with PcsNo 20, and C1, which samples, gets a
        ' level-3 rule there. The Replace calls strip the seeded group codes.
        Assert.Equal("10:C1,10:C2,20:C2:,20:C1:G9,20:C3:", Recs(f, "@Q0082", "U_PcsNo", "U_CharCode", "U_QcRsltGp").Replace(":G60", "").Replace(":G41", ""))
        Assert.Contains("3:20:C1", Recs(f, "@Q0083", "U_Level", "U_PcsNo", "U_CharCode"))
        ' Deleting the trailing blank row and then C1 removes its record and its rule, with no
        ' status message.
        f.DeleteRow("Mtx_20", 4)
        f.DeleteRow("Mtx_20", 2)
        Assert.Equal("C2,C3", Column(m20, "CharCode"))
        Assert.Equal("", app.StatusBarMessage)
        Assert.Equal("10:C1,10:C2,20:C2,20:C3", Recs(f, "@Q0082", "U_PcsNo", "U_CharCode"))
        Assert.DoesNotContain("3:20:C1", Recs(f, "@Q0083", "U_Level", "U_PcsNo", "U_CharCode"))
    End Sub

    <Fact>
    Public Sub PlanIsStoredAttachedAndLaidOut()
        Dim r = Plan()
        Dim app = r.Item1, f = r.Item2
        f.EnterValue("Code", "QP-1")
        f.ClickItem("1")
        ' Only filled process rows are stored, each with the saved key QP-1 as Code.
        Assert.Equal("QP-1:10:P1,QP-1:20:P2", Rows("select Code, U_PcsNo, U_PcsCode from [@Q0081] order by LineId"))
        Assert.Equal("2", Rows("select count(*) from [@Q0082]"))
        Assert.Equal("3:10,2:20", Rows("select U_Level, U_PcsNo from [@Q0083] order by LineId"))
        f.BusinessObject.GetByKey("QP-1")
        Dim m10 As Matrix = f.Items("Mtx_10").Specific
        Assert.Equal(1, m10.GetNextSelectedRow())
        f.ClickCell("Mtx_10", "PcsCode", 2)
        f.EnterValue("Name", "Plan")
        f.ClickItem("1")
        ' After the update is saved, row 1 is selected again, as it was after loading.
        Assert.Equal(1, m10.GetNextSelectedRow())
        Assert.Equal("Plan", Rows("select Name from [@Q0080]"))
        f.ChooseFromList("Mtx_10", "PcsCode", 3, {"P1"})
        f.EnterValue("Mtx_30", "Level", 3, "2")
        f.ChooseFromList("Mtx_30", "PcsCode", 3, {"1"})
        f.ChooseFromList("Mtx_30", "SamplPlan", 3, {"S1"})
        f.EnterValue("Mtx_30", "Level", 4, "1")
        f.ChooseFromList("Mtx_30", "SamplPlan", 4, {"S1"})
        f.ClickItem("1")
        ' New rules are stored in row order: level 2 under process 10, and level 1 with no
        ' process.
        Assert.Equal("3:10:C1,2:20:,2:10:,1::", Rows("select U_Level, U_PcsNo, U_CharCode from [@Q0083] order by LineId"))
        f.DeleteRow("Mtx_10", 1)
        f.ClickItem("1")
        ' Deleting process 10 and saving drops its rules from @Q0083 as well.
        Assert.Equal("2:20,1:", Rows("select U_Level, U_PcsNo from [@Q0083] order by LineId"))

        ' With no attachment, a double-click opens B1250 in add mode, and closing it unsaved
        ' leaves the plan in OK mode.
        f.DoubleClickItem("AtchEntry")
        Dim doc = app.Forms.ActiveForm
        Assert.Equal("B1250", doc.TypeEx)
        Assert.Equal(BoFormMode.fm_ADD_MODE, doc.Mode)
        doc.Close()
        Assert.Equal(BoFormMode.fm_OK_MODE, f.Mode)
        f.DoubleClickItem("AtchEntry")
        doc = app.Forms.ActiveForm
        doc.ClickItem("1")
        doc.ClickItem("1")
        doc.BusinessObject.GetByKey("2")
        doc.Close()
        ' Attachment 2, loaded before closing, is written into AtchEntry and puts the plan in
        ' update mode; after saving, a double-click opens that entry.
        Assert.Equal("2", f.Items("AtchEntry").Value)
        Assert.Equal(BoFormMode.fm_UPDATE_MODE, f.Mode)
        f.ClickItem("1")
        f.DoubleClickItem("AtchEntry")
        Assert.Equal("2", app.Forms.ActiveForm.Items("DocEntry").Value)

        f.Resize(800, 600)
        Dim top = f.Items("Mtx_30").Top
        ' At 800 by 600, Mtx_10 shares Mtx_30's top and is 180 high. The Mtx_20 label sits 183
        ' below that top and the 200-high matrix 200 below.
        Assert.Equal({top, 180, top + 183, top + 200, 200}, {m10.Item.Top, m10.Item.Height, f.Items("LMtx_20").Top, f.Items("Mtx_20").Top, f.Items("Mtx_20").Height})
    End Sub

End Class
