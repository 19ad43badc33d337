Imports boUIExt
Imports Xunit

''' <summary>
''' Runs master-data forms on a fresh database each time and checks the stored rows directly with
''' Rows. Q0010 has its own checks that refuse an empty code or name in add and update mode. The
''' other form types share one add, find and update cycle.
''' </summary>
Public Class MasterDataTests

    <Fact>
    Public Sub Q0010RefusesEmptyCodeAndNameInAddAndUpdate()
        Dim app = Client.Start()
        Dim f = app.Open("Q0010")
        f.EnterValue("Name", "Piece")
        ' With no code the add is refused with a status message and nothing reaches @Q0010. An
        ' empty name is refused the same way.
        f.ClickItem("1")
        Assert.Equal("缺少代码！", app.StatusBarMessage)
        f.EnterValue("Code", "C1")
        f.EnterValue("Name", "")
        f.ClickItem("1")
        Assert.Equal("名称不可为空！", app.StatusBarMessage)
        Assert.Equal("", Rows("select Code from [@Q0010]"))
        f.EnterValue("Name", "Piece")
        f.ClickItem("1")
        Assert.Equal("C1:Piece", Rows("select Code, Name from [@Q0010]"))
        f.BusinessObject.GetByKey("C1")
        f.EnterValue("Name", "")
        Assert.Equal(BoFormMode.fm_UPDATE_MODE, f.Mode)
        ' The update with an empty name is refused as well, so the stored name stays Piece.
        f.ClickItem("1")
        Assert.Equal("名称不可为空！", app.StatusBarMessage)
        Assert.Equal("C1:Piece", Rows("select Code, Name from [@Q0010]"))
        f.Mode = BoFormMode.fm_FIND_MODE
        app.StatusBarMessage = ""
        ' In find mode an empty search still lands on C1, the only record.
        f.ClickItem("1")
        Assert.Equal("C1", f.Items("Code").Value)
    End Sub

    <Theory>
    <InlineData("Q0020")>
    <InlineData("Q0030")>
    <InlineData("Q0050")>
    <InlineData("Q0090")>
    <InlineData("Q0150")>
    <InlineData("Q0040")>
    <InlineData("Q0080")>
    Public Sub PlainFormAddsFindsAndUpdates(formType As String)
        Dim app = Client.Start()
        Dim f = app.Open(formType)
        f.EnterValue("Name", "None")
        f.ClickItem("1")
        ' With Code empty the insert breaks the table's NOT NULL rule, so the status bar reports
        ' it and no row is stored.
        f.ClickItem("1")
        Assert.Contains("NOT NULL", app.StatusBarMessage)
        Assert.Equal("", Rows($"select Name from [@{formType}]"))
        f.EnterValue("Code", "A")
        f.EnterValue("Name", "First")
        f.ClickItem("1")
        f.Mode = BoFormMode.fm_FIND_MODE
        f.EnterValue("Code", "A")
        f.ClickItem("1")
        Assert.Equal("First", f.Items("Name").Value)
        f.EnterValue("Name", "Second")
        f.ClickItem("1")
        Assert.Equal(BoFormMode.fm_OK_MODE, f.Mode)
        Assert.Equal("A:Second", Rows($"select Code, Name from [@{formType}]"))
    End Sub

End Class
