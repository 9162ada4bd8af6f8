' The page's jobs through the running site, on bills of the tests' own day (3 Feb 2001) in the site's database.
Public Class SiteTests
    ''' <summary>
    ''' Written dd/MM/yyyy, as the page's date boxes take it, to match the rows dated 2001-02-03.
    ''' </summary>
    Private Const Day As String = "03/02/2001"
    Private ReadOnly _site As New Site

    Public Sub New()
        ' Deletes the day's bills and the test patients' diagnoses, then inserts them again, so
        ' each test starts from the same rows even after SaveReview changed them. TB-OP1 is
        ' unreviewed and has visit ICD T01.1. TB-OP2 and TB-OP3 are first-reviewed, with only
        ' TB-OP2 having a bill ICD. The recursive query adds twelve bills, TB-PG1 to TB-PG12,
        ' numbered 900101 to 900112. A name with an apostrophe tests HTML encoding.
        TestDb.Run(Site.DatabaseFile,
            "DELETE FROM OPBILL WHERE date(BILLDATE) = '2001-02-03'; DELETE FROM IPBILL WHERE date(BILLDATE) = '2001-02-03';" +
            "DELETE FROM OPDIAGNOSIS WHERE PT_NO IN ('TP1', 'TP2'); DELETE FROM IPDIAGNOSIS WHERE PT_NO IN ('TP1', 'TP2');" +
            "INSERT OR REPLACE INTO PATIENT (PT_NO, SAL, PTC_PTNAME, GENDER, AGE) VALUES ('TP1', 'Ms.', 'Tess O''Test', 'F', 30), ('TP2', 'Mr.', 'Tom Test', 'M', 40);" +
            "INSERT OR REPLACE INTO DOCTOR VALUES ('TD1', 'Testdoc', 'GEN');" +
            "INSERT INTO OPBILL (MODULENO, MODULENAME, CUSTCODE, BILLNO, BILLDATE, BILLAMOUNT, PT_NO, DO_CODE, VSC_SLNO, FIRSTREVIEWDT, FIRSTREVIEWUSER) VALUES " +
            "(900001, 'OPB', 'OPC', 'TB-OP1', '2001-02-03 08:00:00', 100, 'TP1', 'TD1', 'TV1', NULL, NULL), (900002, 'OPB', 'OPC', 'TB-OP2', '2001-02-03 09:00:00', 100, 'TP1', 'TD1', NULL, '2001-02-03 10:00:00', 'rev1')," +
            "(900003, 'OPB', 'OPC', 'TB-OP3', '2001-02-03 09:00:00', 100, 'TP1', 'TD1', NULL, '2001-02-03 10:00:00', 'rev1'), (900004, 'PKG', 'PBL', 'TB-PK1', '2001-02-03 09:00:00', 100, 'TP1', 'TD1', NULL, NULL, NULL);" +
            "INSERT INTO OPBILL (MODULENO, MODULENAME, CUSTCODE, BILLNO, BILLDATE, BILLAMOUNT, PT_NO, DO_CODE) WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 12) " +
            "SELECT 900100 + i, 'OPB', 'OPC', 'TB-PG' || i, '2001-02-03 12:00:00', 100, 'TP2', 'TD1' FROM n;" +
            "INSERT INTO OPDIAGNOSIS (PT_NO, VSC_SLNO, ICD_CODE) VALUES ('TP1', 'TV1', 'T01.1');" +
            "INSERT INTO OPDIAGNOSIS (PT_NO, MODULENO, MODULENAME, DO_CODE, ICD_CODE) VALUES ('TP1', 900002, 'OPB', 'TD1', 'T02.2');" +
            "INSERT INTO IPBILL (MODULENO, DM_NO, IP_NO, BILLDATE, BILLAMOUNT, ADMITDATE, PT_NO, DO_CODE) VALUES (900011, 'TB-IP1', 'TIP1', '2001-02-03 09:00:00', 100, '2001-02-01 09:00:00', 'TP1', 'TD1');" +
            "INSERT INTO IPDIAGNOSIS (IP_NO, PT_NO, ICD_CODE) VALUES ('TIP1', 'TP1', 'T11.1');")
    End Sub

    Private Function Search(ByVal page As String, ByVal ParamArray changes() As String) As String
        _site.SignIn(page)
        ' Signs in for the page kind, then clicks Search with both dates set to Day. The caller's
        ' changes come after these pairs, so they can override a date.
        Return _site.PostBack(Site.Prefix + "btnSearch", {Site.Prefix + "txtDateFrom", Day, Site.Prefix + "txtDateTo", Day}.Concat(changes).ToArray())
    End Function

    <Fact>
    Public Sub AVisitorWhoHasNotSignedIn_LandsOnTheSignInPage()
        _site.Get(Site.PagePath + "?Page=FirstReview")

        Assert.Contains("/Login.aspx?Logout=1", _site.Url)
        Assert.Contains("txtUserCode", _site.Html)
    End Sub

    <Fact>
    Public Sub AfterSigningIn_ThePageOpensOnTodayWithOPBills()
        _site.SignIn("FirstReview")
        Dim today As String = Date.Today.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)

        Assert.Contains(Site.PagePath + "?Page=FirstReview", _site.Url)
        Assert.Equal(today, _site.Field("txtDateFrom"))
        Assert.Equal(today, _site.Field("txtDateTo"))
        ' The OP bills radio is ticked when the page opens.
        Assert.Matches("<input[^>]*value=""rdoOPBills""[^>]*checked=", _site.Html)
    End Sub

    <Fact>
    Public Sub SearchOfOPBills_ListsTheBillsNotYetReviewed_WithPatientAndIcd()
        Dim html As String = Search("FirstReview")

        Assert.Contains(">TB-OP1</td>", html)
        ' The apostrophe is HTML-encoded in the cell, and the hidden field and title decode back
        ' to the plain name.
        Assert.Contains("Ms. Tess O&#39;Test", html)
        Assert.Equal("Tess O'Test", Net.WebUtility.HtmlDecode(Text.RegularExpressions.Regex.Match(html, "id='hdnOPName' value='([^']*)'").Groups(1).Value))
        Assert.Equal("Tess O'Test", Net.WebUtility.HtmlDecode(Text.RegularExpressions.Regex.Match(html, "class='contentval' title='([^']*)'").Groups(1).Value))
        Assert.Contains(">T01.1</td>", html)
        ' TB-OP2 is already first-reviewed, and TB-PK1 is a package bill, so neither is on the OP
        ' first-review list.
        Assert.DoesNotContain("TB-OP2", html)
        Assert.DoesNotContain("TB-PK1", html)
    End Sub

    <Fact>
    Public Sub SecondReview_ListsOnlyFirstReviewedBills_AndShowsTheConfirmButton()
        Dim html As String = Search("SecReview")

        ' With no visit, the ICD comes from the bill's module. TB-OP3 has none, so its data-icd is
        ' empty.
        Assert.Contains("data-slno=900002 data-name=OPB data-topup=N data-icd='T02.2'>", html)
        Assert.Contains("data-slno=900003 data-name=OPB data-topup=N data-icd=''>", html)
        Assert.DoesNotContain("TB-OP1", html)
        Assert.Contains("$('#DoctorContentPlaceHolder_btnconfirm').css('display','block');", html)
    End Sub

    <Fact>
    Public Sub ADateRangeThatEndsBeforeItStarts_GetsTheWarning()
        Dim html As String = Search("FirstReview", Site.Prefix + "txtDateFrom", "04/02/2001")

        ' With the from date a day after the to date, the page warns instead of listing.
        Assert.Contains("ShowError('Warning','To date is less than from date');", html)
        Assert.DoesNotContain("TB-OP1", html)
    End Sub

    <Fact>
    Public Sub SaveReviewAndSaveAudit_MoveTheBillOn_AndABillWithoutIcdIsRefused()
        _site.SignIn("SecReview")

        ' Each paramData field is a "~"-terminated list with one entry per bill. A bill sent with
        ' an empty ICD gets the refusal message.
        Assert.Equal("Data saved", _site.CallMethod("SaveReview", "{""paramData"":{""OPIP"":""OP"",""slno"":""900002~"",""module"":""OPB~"",""topup"":""N~"",""icd"":""T02.2~""}}"))
        Assert.Equal("Some bills cannot confirmed, Icd missing...", _site.CallMethod("SaveReview", "{""paramData"":{""OPIP"":""OP"",""slno"":""900003~"",""module"":""OPB~"",""topup"":""N~"",""icd"":""~""}}"))
        Assert.Contains("TB-OP2", Search("Auditing"))
        ' Html still holds the Auditing search page; TB-OP3 is absent because its review was
        ' refused.
        Assert.DoesNotContain("TB-OP3", _site.Html)
        Assert.Equal("Data saved", _site.CallMethod("SaveAudit", "{""paramData"":{""OPIP"":""OP"",""slno"":""900002~"",""module"":""OPB~"",""topup"":""N~""}}"))
        ' Once audited, the bill leaves the auditing list.
        Assert.DoesNotContain("TB-OP2", Search("Auditing"))
    End Sub

    <Fact>
    Public Sub IPAndPackageSearches_ListTheirOwnKind()
        ' The Filter radio value chooses IP or package bills in place of OP bills.
        Dim ip As String = Search("FirstReview", Site.Prefix + "Filter", "rdoIPBills")
        Assert.Contains("tblIPBills", ip)
        Assert.Contains(">TB-IP1</td>", ip)
        Assert.Contains(">T11.1</td>", ip)
        Assert.DoesNotContain("TB-OP1", ip)

        Dim package As String = Search("FirstReview", Site.Prefix + "Filter", "rdoPBills")
        Assert.Contains(">TB-PK1</td>", package)
        Assert.DoesNotContain("TB-OP1", package)
    End Sub

    <Fact>
    Public Sub FindingOneBill_ByBillNo_AndByPatientId()
        Search("FirstReview")
        ' The hidden search with a bill number finds one of the twelve TB-PG bills and nothing
        ' else.
        Dim byBill As String = _site.PostBack(Site.Prefix + "hdn_btn_search", Site.Prefix + "hdn_billno", "TB-PG3")
        Assert.Contains(">TB-PG3</td>", byBill)
        Assert.DoesNotContain("TB-OP1", byBill)

        ' A lowercase patient id still finds TP1's bills, and leaves out TP2's TB-PG bills.
        Dim byPatient As String = _site.PostBack(Site.Prefix + "hdn_btn_search", Site.Prefix + "hdn_pt_no", "tp1")
        Assert.Contains(">TB-OP1</td>", byPatient)
        Assert.DoesNotContain("TB-PG", byPatient)
    End Sub

    <Fact>
    Public Sub TheSecondPageOfAListLongerThanThePageSize()
        Search("FirstReview")
        ' The first-review list has 13 bills, TB-OP1 and TB-PG1 to TB-PG12, which take two pages.
        Assert.Equal("2", _site.Field("hdnPageCount"))

        ' Clicking the btnRefresh image button posts its click coordinates as .x and .y, which a
        ' browser would send, together with the chosen page.
        Dim html As String = _site.PostBack("", Site.Prefix + "hdnSelectedPage", "2", Site.Prefix + "hdnLoadFromViewState", "Y",
                                            Site.Prefix + "btnRefresh.x", "5", Site.Prefix + "btnRefresh.y", "5")

        Assert.Contains(">TB-PG12</td>", html)
        ' TB-PG12 sorts last (12:00, highest module number) and is numbered 13 on the second page.
        Assert.Contains("<td style='width:3%' class='content'>13</td>", html)
        Assert.DoesNotContain("TB-OP1", html)
    End Sub
End Class
