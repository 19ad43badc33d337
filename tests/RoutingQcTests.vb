Imports boUIExt
Imports Xunit

Public Class RoutingQcTests

    Private Shared Function Routing() As (Application, Form)
        Dim app = Client.Start()
        app.Execute("insert into [@Q0030] values ('WC1', 'Lathe'), ('WC2', 'Press')")
        app.Execute("insert into [@Q0040] (Code, Name) values ('P1', 'Cut')")
        app.Execute("insert into [@Q0060] (Code, Name) values ('C1', 'Length'), ('C2', 'Width')")
        app.Execute("insert into [@Q0080] (Code, Name, U_Code, U_Version) values ('P01-2', 'Plan', 'P01', '2')")
        app.Execute("insert into [@Q0081] (Code, LineId, U_PcsNo, U_PcsCode, U_PcsDesp, U_WorkCenter, U_IssueTask) values ('P01-2', 1, '10', 'P1', 'Cut', 'WC1', 'T1'), ('P01-2', 2, '30', 'P1', 'Cut', 'WC2', 'T3')")
        app.Execute("insert into [@Q0082] (Code, LineId, U_PcsNo, U_CharCode, U_CharName, U_Judge, U_LowLimit, U_UpLimit) values ('P01-2', 1, '10', 'C1', 'Length', 'Y', '1', '5'), ('P01-2', 2, '10', 'C2', 'Width', 'N', '', ''), ('P01-2', 3, '30', 'C2', 'Width', 'N', '', '')")
        Dim f = app.Open("M0090")
        f.ChooseFromList("QcPlan", {"P01-2"})
        f.EnterValue("Mtx_10", "PcsNo", 1, "100")
        f.ClickItem("Fld_50")
        f.ChooseFromList("Q0PcsCode", {"10"})
        Return (app, f)
    End Function

    Private Shared Function Chars(f As Form) As String
        Return Column(f.Items("Mtx_Q10").Specific, "CharCode")
    End Function

    <Fact>
    Public Sub PlanProcessCopiesCharacteristicsForTheRoutingLine()
        Dim r = Routing()
        Dim app = r.Item1, f = r.Item2
        Dim fields = Function() String.Join(" ", {"Q0PcsCode", "Q0PcsDesp", "Q0PcsNo", "Q0WC", "Q0IsueTsk"}.Select(Function(i) f.Items(i).Value))
        ' The work center choices come from @Q0030.
        Assert.Equal("WC1,WC2", String.Join(",", CType(f.Items("Q0WC").Specific, ComboBox).ValidValues.Select(Function(v) v.Value)))
        Assert.Equal("P01 Plan 2 P01-2", String.Join(" ", {"QcPlan", "QcName", "QcVer", "QcCode"}.Select(Function(i) f.Items(i).Value)))
        Assert.Equal("P1 Cut 10 WC1 T1", fields())
        ' Each copied line takes the routing line's PcsNo 100, not the plan's 10.
        Assert.Equal("C1:100:1,C2:100:2", Recs(f, "@M009EQ001", "U_CharCode", "U_PcsNo", "LineId"))
        Assert.Equal("C1,C2,", Chars(f))
        Dim m As Matrix = f.Items("Mtx_Q10").Specific
        Dim low = m.Columns("LowLimit").Index
        Assert.True(m.CommonSetting.GetCellEditable(1, low))
        Assert.False(m.CommonSetting.GetCellEditable(2, low))
        ' Picking the same process again replaces the records instead of adding duplicates.
        f.ChooseFromList("Q0PcsCode", {"10"})
        Assert.Equal("C1:100:1,C2:100:2", Recs(f, "@M009EQ001", "U_CharCode", "U_PcsNo", "LineId"))

        f.EnterValue("Mtx_Q10", "CharCode", 3, "C9")
        ' A low limit above the upper limit 5, and then an upper limit below the low limit 1, are
        ' both refused with messages. Neither value is stored.
        f.EnterValue("Mtx_Q10", "LowLimit", 1, "9")
        Assert.Equal("下限值错误，下限值不能大于上限值", app.StatusBarMessage)
        f.EnterValue("Mtx_Q10", "UpLimit", 1, "0")
        Assert.Equal("上限值错误，上限值不能小于下限值", app.StatusBarMessage)
        f.DeleteRow("Mtx_Q10", 2)
        ' Deleting row 2 removes C2, and the hand-typed C9 is kept with empty limits.
        Assert.Equal("C1:1:5,C9::", Recs(f, "@M009EQ001", "U_CharCode", "U_LowLimit", "U_UpLimit"))

        f.AddRow("Mtx_10")
        f.EnterValue("Mtx_10", "PcsNo", 2, "300")
        f.ChooseFromList("Q0PcsCode", {"30"})
        Assert.Equal("P1 Cut 30 WC2 T3", fields())
        Assert.Equal("C2,", Chars(f))
        f.ClickCell("Mtx_10", "PcsNo", 1)
        Assert.Equal("C1,C9,", Chars(f))
        f.ChooseFromList("Q0PcsCode", {"30"})
        Assert.Equal("C2,", Chars(f))
        Assert.Equal("C2:300,C2:100", Recs(f, "@M009EQ001", "U_CharCode", "U_PcsNo"))
        f.ClickItem("Fld_02")
        Assert.Equal(7, f.PaneLevel)
        f.Mode = BoFormMode.fm_FIND_MODE
        f.ClickItem("Fld_40")
        f.ClickItem("Fld_50")
        ' In find mode the QC tab shows no rows at all.
        Assert.Equal("", Chars(f))
        Assert.Equal(0, m.VisualRowCount)
    End Sub

    <Fact>
    Public Sub LinksOpenTheirFormsAndRoutingIsStored()
        Dim r = Routing()
        Dim app = r.Item1, f = r.Item2
        ' Each link button opens its target form on the value shown in the field.
        For Each link In {("LbQcPlan", "Q0080", "P01-2"), ("LbQ0PcsCod", "Q0040", "P1"), ("LbQ0WC", "Q0030", "WC1")}
            f.ClickItem(link.Item1)
            Assert.Equal(link.Item2 & " " & link.Item3, app.Forms.ActiveForm.TypeEx & " " & app.Forms.ActiveForm.Items("Code").Value)
        Next
        ' The link in row 2 of Mtx_Q10 opens Q0060 on C2.
        f.PressLink("Mtx_Q10", "CharCode", 2)
        Assert.Equal("Q0060 C2", app.Forms.ActiveForm.TypeEx & " " & app.Forms.ActiveForm.Items("Code").Value)

        f.EnterValue("Code", "R1")
        f.ClickItem("1")
        Assert.Equal("R1:100:C1,R1:100:C2", Rows("select Code, U_PcsNo, U_CharCode from [@M009EQ001] order by LineId"))
        f.BusinessObject.GetByKey("R1")
        f.ClickCell("Mtx_10", "PcsNo", 1)
        Assert.Equal("C1,C2,", Chars(f))
    End Sub

End Class
