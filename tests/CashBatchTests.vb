Imports System.Globalization
Imports Xunit

''' <summary>The jobs of the two controls, through the example page, and the rules they rest on.</summary>
Public Class CashBatchTests
    ''' <summary>
    ''' Gives the year the page uses, Today.Year less 1911: in 2024 this is 113, and the date checks
    ''' expect that number followed by "/MM/dd".
    ''' </summary>
    Private Shared ReadOnly intYear As Integer = Today.Year - 1911

    ''' <summary>A stored batch of the default year: kind K, memo "stored", lines A1 (order 5) and A2 (order 7).</summary>
    Private Shared Sub Seed(intNo As Integer)
        ' The batch number is "9" joined to the number, so 101 gives "9101"; a count of 2 and
        ' money of 30 agree with the two lines inserted next.
        Browser.Sql("INSERT INTO cashMain2 (csmYear, csmNo, csmKind, csmCnt, csmMoney, csmBatchNo, csmMemo) VALUES (@p0, @p1, 'K', 2, 30, @p2, 'stored')", intYear, intNo, "9" & intNo)
        ' Orders 5 and 7 leave gaps on purpose, so the edit test can show that a new line takes
        ' the highest order plus one (8), not the line count. No reject cause is set, so Lines
        ' shows an empty last field.
        Browser.Sql("INSERT INTO cashDtl2 (csmYear, csmNo, csmOrderFlag, acmWordNum, acvMoney, csmPassFlag, csmRejectFlag) VALUES (@p0, @p1, 5, 'A1', 10, '0', '0'), (@p0, @p1, 7, 'A2', 20, '0', '0')", intYear, intNo)
    End Sub

    Private Shared Function Header(intNo As Integer) As DataRow
        ' Rows(0) throws when the header is missing, so callers use it only after a seed or a save
        ' that should have written one.
        Return Browser.Sql("SELECT * FROM cashMain2 WHERE csmYear = @p0 AND csmNo = @p1", intYear, intNo).Rows(0)
    End Function

    ''' <summary>The stored lines as voucher:order:pass:reject:cause, in order.</summary>
    Private Shared Function Lines(intNo As Integer) As String
        Dim lstLines As New List(Of String)
        ' Sorting by csmOrderFlag keeps the joined text stable whatever order the rows were
        ' inserted in.
        For Each objDR As DataRow In Browser.Sql("SELECT * FROM cashDtl2 WHERE csmYear = @p0 AND csmNo = @p1 ORDER BY csmOrderFlag", intYear, intNo).Rows
            ' An unset cause comes back as DBNull and joins as empty text, which gives the
            ' trailing colon in strings such as "A1:5:0:0:".
            lstLines.Add(String.Join(":", objDR("acmWordNum"), objDR("csmOrderFlag"), objDR("csmPassFlag"), objDR("csmRejectFlag"), objDR("csmRejectCause")))
        Next
        ' With no stored lines this returns an empty string, which the failing-save test relies
        ' on.
        Return String.Join(" ", lstLines)
    End Function

    <Fact>
    Public Sub ViewShowsTheStoredBatchLocked()
        Seed(101)
        Dim objPage As New Browser("?no=101")
        Assert.Equal("stored", objPage.Value("ctl_CsmMemo"))
        Assert.Contains("disabled", objPage.Input("ctl_CsmMemo"))
        Assert.Contains(">A2</span>", objPage.Page)
    End Sub

    <Fact>
    Public Sub AddFillsTheDefaultsAndSavesTheHeaderWithItsNumberedLines()
        ' The expected number is the year's highest batch number plus one, or 1 when the year has
        ' none. It is read before the page adds, so nothing else may insert in between.
        Dim intNo As Integer = CInt(Browser.Sql("SELECT COALESCE(MAX(csmNo), 0) + 1 FROM cashMain2 WHERE csmYear = @p0", intYear).Rows(0)(0))
        Dim objPage As New Browser("?csmKind=C")
        objPage.Click("btnAdd")
        Assert.Equal(CStr(intNo), objPage.Value("ctl_CsmNo"))
        ' On 2024-03-05 this expects "113/03/05".
        Assert.Equal(intYear & Today.ToString("/MM/dd", CultureInfo.InvariantCulture), objPage.Value("ctl_CsmSDate"))
        ' Takes the first of the month, adds a month and steps back a day: March gives the 31st,
        ' and February 2024 gives the 29th.
        Dim datEnd As Date = New Date(Today.Year, Today.Month, 1).AddMonths(1).AddDays(-1)
        Assert.Equal(intYear & datEnd.ToString("/MM/dd", CultureInfo.InvariantCulture), objPage.Value("ctl_CsmEDate"))
        Assert.DoesNotContain("disabled", objPage.Input("ctl_CsmMemo"))
        objPage.Click("btnAddLine", "txtWordNum", "N1", "txtMoney", "12.5")
        ' The blank amount counts as 0, so the three lines total 12.5 + 0 + 3 = 15.5 with a count
        ' of 3.
        objPage.Click("btnAddLine", "txtWordNum", "N2", "txtMoney", "")
        objPage.Click("btnAddLine", "txtWordNum", "N3", "txtMoney", "3")
        objPage.Click("btnSave")

        ' csmKind comes from the page params; a blank amount counts 0.
        Dim objHeader As DataRow = Header(intNo)
        Assert.Equal({"C", "3", "15.5"}, {objHeader("csmKind"), objHeader("csmCnt").ToString(), objHeader("csmMoney").ToString()})
        Assert.Equal(objHeader("csmBatchNo"), objPage.Value("ctl_CsmBatchNo"))
        ' New lines are numbered 1, 2, 3 in the order they were added, with pass and reject set to
        ' 0.
        Assert.Equal("N1:1:0:0: N2:2:0:0: N3:3:0:0:", Lines(intNo))
    End Sub

    <Fact>
    Public Sub EditUpdatesTheHeaderAndReplacesTheLinesKeepingTheirNumbers()
        Seed(102)
        Dim objPage As New Browser("?no=102")
        objPage.Click("btnEdit")
        objPage.Click("btnAddLine", "txtWordNum", "A3", "txtMoney", "5")
        ' The extra pair posts under the field's form name and overrides the memo value scraped
        ' from the page.
        objPage.Click("btnSave", "ucMain$ctl_CsmMemo", "edited")

        ' An empty csmKind in the page params leaves the stored kind.
        Dim objHeader As DataRow = Header(102)
        ' The count and money cover the kept lines plus A3, so 10 + 20 + 5 gives 35 over 3 lines.
        Assert.Equal({"edited", "K", "3", "35"}, {objHeader("csmMemo"), objHeader("csmKind"), objHeader("csmCnt").ToString(), objHeader("csmMoney").ToString()})
        Assert.Equal("A1:5:0:0: A2:7:0:0: A3:8:0:0:", Lines(102))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheBatchAndClearsTheFields()
        Seed(103)
        Dim objPage As New Browser("?no=103")
        objPage.Click("btnDelete")
        ' Both counts are added, so the sum is zero only when the header and every line are gone.
        Assert.Equal(0, Browser.Sql("SELECT * FROM cashMain2 WHERE csmNo = 103").Rows.Count + Browser.Sql("SELECT * FROM cashDtl2 WHERE csmNo = 103").Rows.Count)
        Assert.Equal("", objPage.Value("ctl_CsmMemo"))
        Assert.DoesNotContain(">A1</span>", objPage.Page)
    End Sub

    <Fact>
    Public Sub CancelLocksTheFieldsAndShowsTheStoredRecord()
        Seed(104)
        Dim objPage As New Browser("?no=104")
        objPage.Click("btnEdit")
        ' A memo is typed, yet Cancel must discard it in favour of the stored "stored".
        objPage.Click("btnCancel", "ucMain$ctl_CsmMemo", "typed")
        Assert.Equal("stored", objPage.Value("ctl_CsmMemo"))
        Assert.Contains("disabled", objPage.Input("ctl_CsmMemo"))
        Assert.Equal("stored", Header(104)("csmMemo"))
    End Sub

    <Fact>
    Public Sub ReviewShowsLinksAndDtlPassSavesTheRejection()
        Seed(105)
        Dim objReview As New Browser("?no=105&mode=2")
        ' Grid row ctl02 holds A1 and ctl03 holds A2, as the last check of this test shows.
        Assert.Contains("<a id=""ucDtl_GV_cashDtl2_ctl02_HLdgAcmWordNum", objReview.Page)
        Assert.DoesNotContain("LBdgAcmWordNum", objReview.Page)
        Assert.DoesNotContain("HLdgAcmWordNum", New Browser("?no=105").Page)
        Assert.Contains("disabled", objReview.Input("ctl02_ctl_CsmRejectCause"))

        Dim objPage As New Browser("?no=105&mode=2&pass=1")
        objPage.Click("btnEdit")
        ' Click sends "on" only for checked boxes, so ticking a box means posting "on" under its
        ' form name.
        objPage.Click("btnSave", "ucDtl$GV_cashDtl2$ctl02$ctl_CsmRejectFlag", "on", "ucDtl$GV_cashDtl2$ctl02$ctl_CsmRejectCause", "wrong amount",
                      "ucDtl$GV_cashDtl2$ctl03$ctl_CsmPassFlag", "on")
        Assert.Equal("A1:5:0:1:wrong amount A2:7:1:0:", Lines(105))
    End Sub

    <Fact>
    Public Sub AFailingSaveRollsBack()
        ' The lines own their transaction: a voucher twice in one batch fails, the error goes to
        ' the page, which stays in its mode, and the deleted lines are back.
        Seed(106)
        Dim objPage As New Browser("?no=106")
        objPage.Click("btnEdit")
        ' A1 is already in the batch, so saving now makes a voucher appear twice.
        objPage.Click("btnAddLine", "txtWordNum", "A1", "txtMoney", "1")
        objPage.Click("btnSave")
        Assert.Matches("lblMessage"">[^<]+<", objPage.Page)
        Assert.DoesNotContain("disabled", objPage.Input("ctl_CsmMemo"))
        Assert.Equal("A1:5:0:0: A2:7:0:0:", Lines(106))

        Dim objAddTwice As New Browser("")
        objAddTwice.Click("btnAdd")
        objAddTwice.Click("btnAddLine", "txtWordNum", "B1", "txtMoney", "1")
        ' The same voucher twice in a new batch must fail without leaving any stored lines.
        objAddTwice.Click("btnAddLine", "txtWordNum", "B1", "txtMoney", "2")
        objAddTwice.Click("btnSave")
        Assert.Matches("lblMessage"">[^<]+<", objAddTwice.Page)
        Assert.Equal("", Lines(CInt(objAddTwice.Value("ctl_CsmNo"))))

        ' The header throws to the page: its number was taken meanwhile, and nothing is written.
        Dim objAdd As New Browser("")
        objAdd.Click("btnAdd")
        Dim intNo As Integer = CInt(objAdd.Value("ctl_CsmNo"))
        ' Seeds the very number the page reserved, so the save collides with an existing header
        ' and must leave the seeded header and lines as they were.
        Seed(intNo)
        objAdd.Click("btnAddLine", "txtWordNum", "B1", "txtMoney", "1")
        objAdd.Click("btnSave")
        Assert.Matches("lblMessage"">[^<]+<", objAdd.Page)
        Assert.Equal("stored", Header(intNo)("csmMemo"))
        Assert.Equal("A1:5:0:0: A2:7:0:0:", Lines(intNo))
    End Sub
End Class
