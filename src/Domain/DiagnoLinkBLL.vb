Namespace Cylaza.Mediware.CAS.Domain
    ' The bills that insurance review goes through (first review, second review, audit), their ICD codes and remarks.
    ' opip is "OP" or "PBL" (table OPBILL) or "IP" (table IPBILL).
    Public Class DiagnoLinkBLL

        Private Const ReviewColumns As String = "B.FIRSTREVIEWDT, B.FIRSTREVIEWUSER, B.SECREVIEWDT, B.SECREVIEWUSER, B.AUDITS, " +
            "B.TPUPFIRSTREVIEWDT, B.TPUPFIRSTREVIEWUSCODE, B.TPUPFIRSTREVIEWUSCODE AS TPUPFIRSTREVIEWUSER, " +
            "B.TPUPSECREVIEWDT, B.TPUPSECREVIEWUSCODE, B.TPUPSECREVIEWUSCODE AS TPUPSECREVIEWUSER, B.TPUPAUDITS, " +
            "B.IN_CODE, B.TP_CODE, I.INSURANCEDESC AS InsuranceDesc, T.TPADESC AS TPADesc, B.POLICYNAME AS Policyname, " +
            "I.PAYERID AS PayerID, T.RECEIVERID AS ReceiverID, B.STATUS AS status, B.ICD_MARKED, B.TOPUPBILL, " +
            "P.SAL AS Sal, P.PTC_PTNAME, P.GENDER, P.PATIENTPHOTO, P.PTYPE AS ptype, B.DO_CODE, D.DOC_NAME AS Doc_Name "

        ''' <summary>
        ''' Starts with the alias " B", so it must follow the table name directly, as in "FROM
        ''' OPBILL" + Joins. Patient and doctor are inner joins: a bill without both rows is not
        ''' listed. Insurance and TPA are left joins, so their descriptions come back null when the
        ''' bill has none.
        ''' </summary>
        Private Const Joins As String = " B JOIN PATIENT P ON P.PT_NO = B.PT_NO JOIN DOCTOR D ON D.DO_CODE = B.DO_CODE " +
            "LEFT JOIN INSURANCE I ON I.IN_CODE = B.IN_CODE LEFT JOIN TPASCHEME T ON T.TP_CODE = B.TP_CODE "

        ' Each filter that is given (not empty) narrows the bills billed from dateFrom to dateTo, whole days.
        ' searchType: Pending (ICD not marked), Marked, All; topUpBill "Y" leaves out bills of zero amount.
        Private Const Filters As String = "WHERE date(B.BILLDATE) BETWEEN @from AND @to " +
            "AND (@tpa = '' OR B.TP_CODE = @tpa) AND (@ins = '' OR B.IN_CODE = @ins) " +
            "AND CASE @searchType WHEN 'Pending' THEN B.ICD_MARKED = 'N' WHEN 'Marked' THEN B.ICD_MARKED = 'Y' ELSE 1 END " +
            "AND (@finalized = '' OR B.FINALIZED = @finalized) AND (@ptNo = '' OR B.PT_NO = @ptNo) " +
            "AND (@topUpBill <> 'Y' OR B.BILLAMOUNT <> 0) AND (@spe = '' OR D.SP_CODE = @spe) AND (@doCode = '' OR B.DO_CODE = @doCode) "

        ''' <summary>
        ''' OP and package bills both come from OPBILL, and custCode tells them apart (OPC or PBL in
        ''' the tests). The custCode and billNo conditions are appended after Filters, which ends
        ''' with a space, and their names are added as extra pairs to FilterValues. Rows are ordered
        ''' by bill date, then module number.
        ''' </summary>
        Public Function GetOPBills(ByVal dateFrom As Date, ByVal dateTo As Date, ByVal tpaScheme As String, ByVal insurance As String, ByVal searchType As String, ByVal finalized As String, ByVal custCode As String, ByVal billNo As String, ByVal patientNo As String, ByVal topUpBill As String, ByVal speciality As String, ByVal doctor As String) As DataTable
            Dim dt As DataTable = DataAccess.GetTable("SELECT B.MODULENO, B.MODULENAME AS moduleName, B.MODULENAME AS MODULE, B.BILLNO, B.BILLDATE AS BILLDT, " +
                "B.PT_NO, P.AGE, P.MAGE, P.DAGE, B.VSC_SLNO, B.VSD_DATE, B.INS_SLNO, B.TOPUPBILLINSSLNO, " + ReviewColumns +
                "FROM OPBILL" + Joins + Filters + "AND (@custCode = '' OR B.CUSTCODE = @custCode) AND (@billNo = '' OR B.BILLNO = @billNo) " +
                "ORDER BY B.BILLDATE, B.MODULENO",
                FilterValues(dateFrom, dateTo, tpaScheme, insurance, searchType, finalized, patientNo, topUpBill, speciality, doctor, "@custCode", custCode, "@billNo", billNo))
            ' The select gives the bill date as BILLDT. BILLDATE is added here as a text column,
            ' so pages read a ready-formatted string under the original name.
            dt.Columns.Add("BILLDATE", GetType(String))
            For Each row As DataRow In dt.Rows
                ' Uses a 12-hour clock with AM/PM in the invariant culture: 2026-03-10 14:05:09
                ' becomes "10/03/2026 02:05:09 PM". GenFunction.ConvertToDate reads it back with
                ' the same format.
                row("BILLDATE") = CDate(row("BILLDT")).ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture)
            Next
            Return dt
        End Function

        ''' <summary>
        ''' Admission and discharge dates are formatted as dd/mm/YYYY text in SQL. IFNULL turns a
        ''' missing discharge date into "" instead of null. billNo is matched against DM_NO, and
        ''' there is no custCode filter for IP bills.
        ''' </summary>
        Public Function GetIPBills(ByVal dateFrom As Date, ByVal dateTo As Date, ByVal tpaScheme As String, ByVal insurance As String, ByVal searchType As String, ByVal finalized As String, ByVal billNo As String, ByVal patientNo As String, ByVal topUpBill As String, ByVal speciality As String, ByVal doctor As String) As DataTable
            Return DataAccess.GetTable("SELECT B.MODULENO AS moduleNo, B.DM_NO AS dm_no, B.IP_NO AS ip_no, B.PT_NO AS pt_no, " +
                "strftime('%d/%m/%Y', B.ADMITDATE) AS admitdate, IFNULL(strftime('%d/%m/%Y', B.DISDATE), '') AS DisDate, " +
                "P.AGE AS ptn_yearage, P.MAGE AS ptn_monthage, P.DAGE AS ptn_dayage, B.INS_SLNO AS Ins_slno, " +
                "B.INS_POLICYNO AS Ins_Policyno, B.CARDNO AS Cardno, B.CLAIMNO AS ClaimNo, " + ReviewColumns +
                "FROM IPBILL" + Joins + Filters + "AND (@billNo = '' OR B.DM_NO = @billNo) ORDER BY B.BILLDATE, B.MODULENO",
                FilterValues(dateFrom, dateTo, tpaScheme, insurance, searchType, finalized, patientNo, topUpBill, speciality, doctor, "@billNo", billNo))
        End Function

        ''' <summary>
        ''' Builds the pairs that Filters needs, then appends the caller's extra pairs. Dates become
        ''' yyyy-MM-dd text with no time, so they compare as strings with date(B.BILLDATE). A bill
        ''' at 23:30 on the 10th falls in a 10-to-10 range; one at 00:00 on the 11th does not.
        ''' </summary>
        Private Function FilterValues(ByVal dateFrom As Date, ByVal dateTo As Date, ByVal tpaScheme As String, ByVal insurance As String, ByVal searchType As String, ByVal finalized As String, ByVal patientNo As String, ByVal topUpBill As String, ByVal speciality As String, ByVal doctor As String, ByVal ParamArray more() As Object) As Object()
            Return New Object() {"@from", dateFrom.ToString("yyyy-MM-dd"), "@to", dateTo.ToString("yyyy-MM-dd"), "@tpa", tpaScheme, "@ins", insurance,
                "@searchType", searchType, "@finalized", finalized, "@ptNo", patientNo, "@topUpBill", topUpBill, "@spe", speciality, "@doCode", doctor}.Concat(more).ToArray()
        End Function

        ' The remarks (Mslno, module, ProcType) entered on OP or package bills of the range; moduleNo and procType narrow them when given.
        Public Function GetRemarksEntry(ByVal moduleNo As String, ByVal custCode As String, ByVal finalized As String, ByVal dateFrom As Date, ByVal dateTo As Date, ByVal procType As String) As DataTable
            ' A remark counts only through its bill, matched on module number and name. Remarks
            ' whose bill lies outside the range or has another custCode are dropped: in the tests,
            ' a bill on the 12th and a PBL bill are both left out. An empty moduleNo or procType
            ' does not narrow the list.
            Return DataAccess.GetTable("SELECT R.MSLNO AS Mslno, R.MODULE AS module, R.PROCTYPE AS ProcType FROM OPREMARKS R " +
                "JOIN OPBILL B ON B.MODULENO = R.MSLNO AND B.MODULENAME = R.MODULE WHERE date(B.BILLDATE) BETWEEN @from AND @to " +
                "AND (@custCode = '' OR B.CUSTCODE = @custCode) AND (@finalized = '' OR B.FINALIZED = @finalized) " +
                "AND (@moduleNo = '' OR R.MSLNO = @moduleNo) AND (@procType = '' OR R.PROCTYPE = @procType)",
                "@from", dateFrom.ToString("yyyy-MM-dd"), "@to", dateTo.ToString("yyyy-MM-dd"), "@custCode", custCode,
                "@finalized", finalized, "@moduleNo", moduleNo, "@procType", procType)
        End Function

        ' The remarks (Dmc_slno, ProcType, DrgProc, encounter) entered on IP bills of the range.
        Public Function GetIPRemarksEntry(ByVal dmcSlno As String, ByVal dateFrom As Date, ByVal dateTo As Date, ByVal procType As String) As DataTable
            ' IP remarks join their bill on module number alone and are narrowed only by range,
            ' dmcSlno and procType.
            Return DataAccess.GetTable("SELECT R.DMC_SLNO AS Dmc_slno, R.PROCTYPE AS ProcType, R.DRGPROC AS DrgProc, R.ENCOUNTER AS encounter " +
                "FROM IPREMARKS R JOIN IPBILL B ON B.MODULENO = R.DMC_SLNO WHERE date(B.BILLDATE) BETWEEN @from AND @to " +
                "AND (@dmcSlno = '' OR R.DMC_SLNO = @dmcSlno) AND (@procType = '' OR R.PROCTYPE = @procType)",
                "@from", dateFrom.ToString("yyyy-MM-dd"), "@to", dateTo.ToString("yyyy-MM-dd"), "@dmcSlno", dmcSlno, "@procType", procType)
        End Function

        ' The ICD codes, joined by commas: of the OP visit, or without a visit of the bill, or (IP) of the admission.
        Public Function GetDiagnosisIPOP(ByVal opip As String, ByVal ipNo As String, ByVal visitNo As String, ByVal patientNo As String, ByVal doctorCode As String, ByVal moduleNo As String, ByVal moduleName As String, ByVal billNo As String) As String
            Dim dt As DataTable
            ' The case is chosen in this order. IP reads by admission number only. OP with a visit
            ' reads by visit and patient. Otherwise it reads by the bill's module number and name,
            ' so a PKG row with the same number 7 is not counted for OPB 7.
            If opip = "IP" Then
                dt = DataAccess.GetTable("SELECT group_concat(ICD_CODE, ',') FROM IPDIAGNOSIS WHERE IP_NO = @ipNo", "@ipNo", ipNo)
            ElseIf visitNo <> "" Then
                dt = DataAccess.GetTable("SELECT group_concat(ICD_CODE, ',') FROM OPDIAGNOSIS WHERE VSC_SLNO = @visitNo AND PT_NO = @ptNo", "@visitNo", visitNo, "@ptNo", patientNo)
            Else
                dt = DataAccess.GetTable("SELECT group_concat(ICD_CODE, ',') FROM OPDIAGNOSIS WHERE MODULENO = @moduleNo AND MODULENAME = @moduleName", "@moduleNo", moduleNo, "@moduleName", moduleName)
            End If
            ' An aggregate without GROUP BY always yields one row, so Rows(0) exists. With no
            ' match its value is null, which Convert.ToString turns into "", as for visit V3 in
            ' the tests.
            Return Convert.ToString(dt.Rows(0)(0)).Replace(" ", "")
        End Function

        ' The ICD rows that a doctor marked for a bill without a visit.
        Public Function GetICDMarking(ByVal doctorCode As String, ByVal moduleNo As String) As DataTable
            ' Matches doctor and module number but not module name, so rows of the same number
            ' under another module name come back too.
            Return DataAccess.GetTable("SELECT PT_NO, MODULENO, MODULENAME, DO_CODE, ICD_CODE FROM OPDIAGNOSIS WHERE DO_CODE = @doCode AND MODULENO = @moduleNo",
                "@doCode", doctorCode, "@moduleNo", moduleNo)
        End Function

        ' Records the second review (page SecReview) of a bill: the top-up pair when topup is "Y". True when it saved.
        Public Function SaveConfirmReview(ByVal moduleName As String, ByVal moduleNo As String, ByVal page As String, ByVal opip As String, ByVal topup As String, ByVal userCode As String) As Boolean
            ' Any page other than SecReview returns False without touching the database.
            If page <> "SecReview" Then Return False
            ' Only a topup of exactly "Y" writes the top-up pair; any other value writes the
            ' regular pair. The time is SQLite's local time.
            Return MarkBill(opip, moduleNo, moduleName, If(topup = "Y", "TPUPSECREVIEWDT = datetime('now', 'localtime'), TPUPSECREVIEWUSCODE = @user",
                "SECREVIEWDT = datetime('now', 'localtime'), SECREVIEWUSER = @user"), userCode)
        End Function

        ' Marks a bill audited (AUDITS, or TPUPAUDITS for a top-up bill) with the user and time. True when it saved.
        Public Function SaveAudit(ByVal moduleNo As String, ByVal opip As String, ByVal moduleName As String, ByVal topup As String, ByVal userCode As String) As Boolean
            Return MarkBill(opip, moduleNo, moduleName, If(topup = "Y", "TPUPAUDITS = 'Y', TPUPAUDITUSER = @user, TPUPAUDITDT = datetime('now', 'localtime')",
                "AUDITS = 'Y', AUDITUSER = @user, AUDITDT = datetime('now', 'localtime')"), userCode)
        End Function

        Private Function MarkBill(ByVal opip As String, ByVal moduleNo As String, ByVal moduleName As String, ByVal setColumns As String, ByVal userCode As String) As Boolean
            ' IP bills are matched by module number alone, and OP or package bills by number and
            ' name. @moduleName is still passed for IP but appears in no IP statement. The set
            ' fragments from the callers must name the user as @user.
            Dim sql As String = If(opip = "IP", "UPDATE IPBILL SET " + setColumns + " WHERE MODULENO = @moduleNo",
                "UPDATE OPBILL SET " + setColumns + " WHERE MODULENO = @moduleNo AND MODULENAME = @moduleName")
            ' No matching bill gives False. For example, ("PKG", 1) against the OP row (1, 'OPB')
            ' updates nothing.
            Return DataAccess.Execute(sql, "@moduleNo", moduleNo, "@moduleName", moduleName, "@user", userCode) > 0
        End Function
    End Class
End Namespace
