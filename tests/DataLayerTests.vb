Imports Cylaza.Mediware.CAS.Domain

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The rules of the data layer, each on a database of the test's own.
Public Class DataLayerTests
    ''' <summary>
    ''' Two patients and two doctors with different specialities, GEN and ORT, so the speciality and
    ''' doctor filters can each pick out a single bill. The DOCTOR insert is positional: code, name,
    ''' speciality.
    ''' </summary>
    Private Const People As String = "INSERT INTO PATIENT (PT_NO, PTC_PTNAME, GENDER) VALUES ('P1', 'Ann', 'F'), ('P2', 'Bob', 'M');" +
        "INSERT INTO DOCTOR VALUES ('D1', 'Kumar', 'GEN'), ('D2', 'Rao', 'ORT');"

    Private ReadOnly _bll As New DiagnoLinkBLL
    ''' <summary>
    ''' Used as both ends of every range, so each search covers exactly one whole day.
    ''' </summary>
    Private ReadOnly _day As New Date(2026, 3, 10)

    ''' <summary>
    ''' The defaults are "All" bills with custCode OPC, and finalized is always "N". The bill
    ''' numbers are joined in query order, so each expected string also checks the sort by bill
    ''' date, then module number.
    ''' </summary>
    Private Function OpBills(Optional ByVal tpa As String = "", Optional ByVal ins As String = "", Optional ByVal searchType As String = "All",
                             Optional ByVal custCode As String = "OPC", Optional ByVal billNo As String = "", Optional ByVal patientNo As String = "",
                             Optional ByVal topUp As String = "", Optional ByVal spe As String = "", Optional ByVal doctor As String = "") As String
        Dim dt As DataTable = _bll.GetOPBills(_day, _day, tpa, ins, searchType, "N", custCode, billNo, patientNo, topUp, spe, doctor)
        Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) r("BILLNO").ToString()))
    End Function

    <Fact>
    Public Sub GetOPBills_EachFilterLeavesOutTheOtherBills()
        ' Around the day's edges, B1 at 23:30 is in, while B5 at midnight of the 11th and B6 at
        ' 23:59:59 of the 9th are out. B3 is a PBL bill and B4 is finalized, so neither shows by
        ' default. B2 differs from B1 in amount (0), ICD marking, TPA, insurance, patient and
        ' doctor.
        TestDb.Create(People + "INSERT INTO OPBILL (MODULENO, MODULENAME, CUSTCODE, BILLNO, BILLDATE, BILLAMOUNT, PT_NO, DO_CODE, TP_CODE, IN_CODE, ICD_MARKED, FINALIZED) VALUES " +
            "(1, 'OPB', 'OPC', 'B1', '2026-03-10 23:30:00', 100, 'P1', 'D1', 'T1', 'I1', 'Y', 'N'), (2, 'OPB', 'OPC', 'B2', '2026-03-10 08:00:00', 0, 'P2', 'D2', 'T2', 'I2', 'N', 'N')," +
            "(3, 'PKG', 'PBL', 'B3', '2026-03-10 09:00:00', 100, 'P1', 'D1', 'T1', 'I1', 'Y', 'N'), (4, 'OPB', 'OPC', 'B4', '2026-03-10 09:00:00', 100, 'P1', 'D1', 'T1', 'I1', 'Y', 'Y')," +
            "(5, 'OPB', 'OPC', 'B5', '2026-03-11 00:00:00', 100, 'P1', 'D1', 'T1', 'I1', 'Y', 'N'), (6, 'OPB', 'OPC', 'B6', '2026-03-09 23:59:59', 100, 'P1', 'D1', 'T1', 'I1', 'Y', 'N');")

        ' B2 (08:00) comes before B1 (23:30) because rows are sorted by bill date.
        Assert.Equal("B2,B1", OpBills())
        Assert.Equal("B3", OpBills(custCode:="PBL"))
        Assert.Equal("B1", OpBills(tpa:="T1"))
        Assert.Equal("B1", OpBills(ins:="I1"))
        Assert.Equal("B2", OpBills(billNo:="B2"))
        Assert.Equal("B2", OpBills(patientNo:="P2"))
        Assert.Equal("B1", OpBills(spe:="GEN"))
        Assert.Equal("B2", OpBills(doctor:="D2"))
        Assert.Equal("B2", OpBills(searchType:="Pending"))
        Assert.Equal("B1", OpBills(searchType:="Marked"))
        ' A topUpBill of "Y" drops B2, whose amount is 0.
        Assert.Equal("B1", OpBills(topUp:="Y"))
    End Sub

    <Fact>
    Public Sub GetOPBills_GivesTheColumnsThatThePageReads()
        TestDb.Create(People + "INSERT INTO OPBILL (MODULENO, MODULENAME, CUSTCODE, BILLNO, BILLDATE, PT_NO, DO_CODE, TOPUPBILL, TPUPFIRSTREVIEWDT, TPUPFIRSTREVIEWUSCODE) VALUES " +
            "(1, 'OPB', 'OPC', 'B1', '2026-03-10 14:05:09', 'P1', 'D1', 'Y', '2026-03-10 15:00:00', 'rev1');")

        Dim row As DataRow = _bll.GetOPBills(_day, _day, "", "", "All", "N", "OPC", "", "", "", "", "").Rows(0)

        ' 14:05:09 is shown on the 12-hour clock as 02:05:09 PM.
        Assert.Equal("10/03/2026 02:05:09 PM", row("BILLDATE"))
        Assert.Equal(New Date(2026, 3, 10, 15, 0, 0), row("TPUPFIRSTREVIEWDT"))
        ' TPUPFIRSTREVIEWUSER is the alias of TPUPFIRSTREVIEWUSCODE.
        Assert.Equal("rev1", row("TPUPFIRSTREVIEWUSER"))
        ' AUDITS and Sal are not in the insert, so these are the values the schema fills in.
        Assert.Equal("N", row("AUDITS"))
        Assert.Equal(".", row("Sal"))
    End Sub

    <Fact>
    Public Sub GetIPBills_FiltersByBillNoAndRange_AndGivesDatesAsText()
        ' IB1 has no discharge date, so its DisDate is "". IB3 is billed on the 11th and falls
        ' outside the range.
        TestDb.Create(People + "INSERT INTO IPBILL (MODULENO, DM_NO, IP_NO, BILLDATE, ADMITDATE, DISDATE, PT_NO, DO_CODE) VALUES " +
            "(11, 'IB1', 'IP1', '2026-03-10 09:00:00', '2026-03-01 10:00:00', NULL, 'P1', 'D1'), (12, 'IB2', 'IP2', '2026-03-10 10:00:00', '2026-03-02 10:00:00', '2026-03-10 08:00:00', 'P2', 'D2')," +
            "(13, 'IB3', 'IP3', '2026-03-11 10:00:00', '2026-03-02 10:00:00', '2026-03-11 08:00:00', 'P2', 'D2');")

        Dim all As DataTable = _bll.GetIPBills(_day, _day, "", "", "All", "N", "", "", "", "", "")
        ' The bill number IB2 is matched against DM_NO.
        Dim one As DataTable = _bll.GetIPBills(_day, _day, "", "", "All", "N", "IB2", "", "", "", "")

        Assert.Equal(2, all.Rows.Count)
        Assert.Equal("01/03/2026", all.Rows(0)("admitdate"))
        Assert.Equal("", all.Rows(0)("DisDate"))
        Assert.Equal("10/03/2026", one.Rows(0)("DisDate"))
        Assert.Equal(1, one.Rows.Count)
    End Sub

    <Fact>
    Public Sub SecondReviewAndAudit_RecordTheUser_OnTheTopUpPairForATopUpBill()
        TestDb.Create(People + "INSERT INTO OPBILL (MODULENO, MODULENAME, CUSTCODE, BILLNO, BILLDATE, PT_NO, DO_CODE) VALUES (1, 'OPB', 'OPC', 'B1', '2026-03-10 09:00:00', 'P1', 'D1');" +
            "INSERT INTO IPBILL (MODULENO, DM_NO, IP_NO, BILLDATE, ADMITDATE, PT_NO, DO_CODE, TOPUPBILL) VALUES (11, 'IB1', 'IP1', '2026-03-10 09:00:00', '2026-03-01 10:00:00', 'P1', 'D1', 'Y');")

        ' The first call fails on the page, and the second because a PKG bill numbered 1 does not
        ' exist. Neither changes a row.
        Assert.False(_bll.SaveConfirmReview("OPB", "1", "FirstReview", "OP", "N", "u1"))
        Assert.False(_bll.SaveConfirmReview("PKG", "1", "SecReview", "OP", "N", "u1"))
        Assert.True(_bll.SaveConfirmReview("OPB", "1", "SecReview", "OP", "N", "u1"))
        Assert.True(_bll.SaveAudit("1", "OP", "OPB", "N", "u2"))
        ' IP calls pass an empty module name, since IP bills are matched by number alone.
        Assert.True(_bll.SaveConfirmReview("", "11", "SecReview", "IP", "Y", "u1"))
        Assert.True(_bll.SaveAudit("11", "IP", "", "Y", "u2"))

        Dim op As DataRow = _bll.GetOPBills(_day, _day, "", "", "All", "N", "OPC", "", "", "", "", "").Rows(0)
        Dim ip As DataRow = _bll.GetIPBills(_day, _day, "", "", "All", "N", "", "", "", "", "").Rows(0)
        Assert.Equal("u1", op("SECREVIEWUSER"))
        Assert.IsType(Of Date)(op("SECREVIEWDT"))
        Assert.Equal("Y", op("AUDITS"))
        ' On a top-up IP bill only the top-up columns are written; the regular review date stays
        ' null and AUDITS stays "N".
        Assert.True(IsDBNull(ip("SECREVIEWDT")))
        Assert.Equal("u1", ip("TPUPSECREVIEWUSCODE"))
        Assert.IsType(Of Date)(ip("TPUPSECREVIEWDT"))
        Assert.Equal("N", ip("AUDITS"))
        Assert.Equal("Y", ip("TPUPAUDITS"))
    End Sub

    <Fact>
    Public Sub GetDiagnosisIPOP_OfTheVisit_OrElseOfTheBill_OrOfTheAdmission()
        ' Diagnoses are kept either by visit or by bill module. The PKG row shares module number 7
        ' to show that the module name must match too.
        TestDb.Create("INSERT INTO OPDIAGNOSIS (PT_NO, VSC_SLNO, ICD_CODE) VALUES ('P1', 'V1', 'J06.9'), ('P1', 'V2', 'R51');" +
            "INSERT INTO OPDIAGNOSIS (PT_NO, MODULENO, MODULENAME, DO_CODE, ICD_CODE) VALUES ('P1', 7, 'OPB', 'D1', 'A09'), ('P1', 7, 'OPB', 'D1', 'K59.1'), ('P1', 7, 'PKG', 'D1', 'Z00');" +
            "INSERT INTO IPDIAGNOSIS (IP_NO, PT_NO, ICD_CODE) VALUES ('IP1', 'P1', 'I10');")

        Assert.Equal("J06.9", _bll.GetDiagnosisIPOP("OP", "", "V1", "P1", "D1", "", "", ""))
        Assert.Equal("A09,K59.1", _bll.GetDiagnosisIPOP("OP", "", "", "P1", "D1", "7", "OPB", "B7"))
        Assert.Equal("I10", _bll.GetDiagnosisIPOP("IP", "IP1", "IP1", "P1", "D1", "", "", ""))
        ' A visit with no diagnoses yields "", not an error.
        Assert.Equal("", _bll.GetDiagnosisIPOP("OP", "", "V3", "P1", "D1", "", "", ""))
    End Sub

    <Fact>
    Public Sub GetRemarksEntry_OnlyOfTheBillsOfTheRangeAndKind()
        TestDb.Create(People + "INSERT INTO OPBILL (MODULENO, MODULENAME, CUSTCODE, BILLNO, BILLDATE, PT_NO, DO_CODE) VALUES " +
            "(1, 'OPB', 'OPC', 'B1', '2026-03-10 09:00:00', 'P1', 'D1'), (2, 'OPB', 'OPC', 'B2', '2026-03-12 09:00:00', 'P1', 'D1'), (3, 'PKG', 'PBL', 'B3', '2026-03-10 09:00:00', 'P1', 'D1');" +
            "INSERT INTO OPREMARKS VALUES (1, 'OPB', 'LAB'), (2, 'OPB', 'LAB'), (3, 'PKG', 'TREATMENT');")

        ' Of three remarks, only the OPC bill billed on the day qualifies.
        Dim remarks As DataTable = _bll.GetRemarksEntry("", "OPC", "N", _day, _day, "")

        Assert.Equal(1, remarks.Rows.Count)
        Assert.Equal(1L, remarks.Rows(0)("Mslno"))
        Assert.Equal("LAB", remarks.Rows(0)("ProcType"))
    End Sub

    <Fact>
    Public Sub PatientNumberConvert_GivesThePatientNumberAsStored()
        TestDb.Create(People)

        ' Spaces are trimmed and the case is ignored, and the stored form "P2" comes back.
        Assert.Equal("P2", New PatientBLL().PatientNumberConvert(" p2 "))
    End Sub

    <Fact>
    Public Sub ConvertToDate_SaysFalseOnADateNotInTheFormat()
        Dim result As Date

        ' 31 February is no date, so parsing fails even though the text fits the format.
        Assert.False(New GenFunction().ConvertToDate("31/02/2026", result, "dd/MM/yyyy"))
        Assert.False(New GenFunction().ConvertToDate("2026-03-10", result, "dd/MM/yyyy"))
        ' Round-trips the BILLDATE text format that GetOPBills produces.
        Assert.True(New GenFunction().ConvertToDate("10/03/2026 02:05:09 PM", result, "dd/MM/yyyy hh:mm:ss tt"))
        Assert.Equal(New Date(2026, 3, 10, 14, 5, 9), result)
    End Sub
End Class
