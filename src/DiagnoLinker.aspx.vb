Imports System.IO
Imports System.Web
Imports System.Web.Services
Imports System.Web.Configuration
Imports System.Text
Imports System.Data.Common
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Script.Services

Partial Public Class Insurance_DiagnoLinker
Inherits System.Web.UI.Page

    ''' <summary>
    ''' Page-instance helper used for the session check, date parsing and logging by Page_Load, the
    ''' two bill loaders and SaveConfirmReview. The Shared web methods cannot reach an instance
    ''' field, so they create their own GenFunction when they need to log.
    ''' </summary>
    Dim _genFun As New GenFunction

    ''' <summary>
    ''' Runs on every request, postbacks included. The four RunScript calls register client-side
    ''' hides each time, so those elements stay hidden after any postback. Only the block guarded by
    ''' IsPostBack seeds defaults, and it does so on the first load alone.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        RunScript("$('.OptOuterButton').hide();", False)
        ' The search, refresh and status controls are hidden here. The loaders later show the
        ' refresh button through its Style when rows are rendered.
        RunScript("$('#btnShow,#btnIFShow,#btnRefresh,#Span1,#Span2,#Span3').hide();", False)
        RunScript("$('#cmbStatus,#cmbStatusSub,#txtFDate,#txtTDate').hide();", False)
        RunScript("$('#hdn_button').hide();", False)

        If (IsPostBack = False) Then
            ' OP bills is the default mode. GetOPBillDetails maps this radio to customer code
            ' "OPC", and the refresh handler uses it to pick the OP loader.
            rdoOPBills.Checked = True
            _genFun.CheckSession()
            ' Copies the session user code into a hidden field so SaveConfirmReview, which runs on
            ' a later postback, can read it from hdnuscode and redirect to login when it comes
            ' back empty.
            hdnuscode.Value = Session("UserCode")
            ' Both dates default to today in dd/MM/yyyy with the invariant culture. That is the
            ' same pattern the loaders pass to ConvertToDate, so the first search covers only
            ' today's bills.
            txtDateFrom.Value = Date.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            txtDateTo.Value = Date.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
        End If
    End Sub
    ''' <summary>
    ''' Convert.ToString turns a missing session entry (Nothing) into an empty string. Trim
    ''' therefore never meets a null, and callers only need to test for "" to detect a lost session.
    ''' </summary>
    Private Shared Function CurrentUserCode() As String
        Return Convert.ToString(System.Web.HttpContext.Current.Session("UserCode")).Trim()
    End Function
    ''' <summary>
    ''' Shared page method called from client script. EnableSession lets CurrentUserCode read the
    ''' session through HttpContext.Current. paramData must hold "OPIP", "slno" and "topup", plus
    ''' "module" for OP and PBL. A missing key throws KeyNotFoundException, which the catch logs
    ''' before returning "".
    ''' </summary>
    <System.Web.Services.WebMethod(EnableSession:=True)>
    Public Shared Function SaveAudit(ByVal paramData As Dictionary(Of String, String)) As String
        ' Assigning Nothing to a Boolean gives False. If the loop never runs because the list has
        ' no items, the final check fails and the method returns "" rather than "Data saved".
        Dim status As Boolean = Nothing
        ' allSaved is the running AND of every SaveAudit result, while status only holds the last
        ' one. Both must be True for the success message.
        Dim allSaved As Boolean = True
        Dim _DiagnoLinkBLL As New Cylaza.Mediware.CAS.Domain.DiagnoLinkBLL
        Try
            Dim Slno As String = ""
            ' The "OPIP" value chooses the branch. "OP" and "PBL" send per-item module names. Any
            ' other value, not just "IP", falls to the last branch, which saves with source "IP"
            ' and an empty module.
            If (paramData("OPIP").Trim() = "OP") Then 'op
                Slno = paramData("slno").Trim()
                ' Splitting on "~" gives parallel arrays: element i of slno, module and topup
                ' describe the same bill. The module and topup lists must be in the same order as
                ' slno and at least as long as the items processed, or indexing throws and the
                ' catch returns "".
                Dim slnoarr() As String = Slno.Split("~")
                Dim Module_ As String = paramData("module").Trim()
                Dim ModuleArr() As String = Module_.Split("~")
                Dim topup As String = paramData("topup").Trim()
                Dim topuparr() As String = topup.Split("~")
                Dim strUsCode As String = CurrentUserCode()
                ' An empty user code means the session is gone. The login URL is built from the
                ' request's scheme and host (the absolute URI minus its path and query), then the
                ' application path, then "/Login.aspx?Logout=1".
                If (strUsCode = "") Then
                    Dim urlLogout = System.Web.HttpContext.Current.Request.Url.AbsoluteUri.Replace(System.Web.HttpContext.Current.Request.Url.PathAndQuery, "") + System.Web.HttpContext.Current.Request.ApplicationPath + "/Login.aspx?Logout=1"
                    System.Web.HttpContext.Current.Response.Redirect(urlLogout)
                End If
                ' The loop stops one element short because the list is expected to end with "~".
                ' For example, "12~15~" splits into "12", "15" and "", so only 12 and 15 are
                ' saved. A list without the trailing "~" drops its last item.
                For i = 0 To slnoarr.Length - 2
                    ' Each bill is a separate call. A False result for one bill does not stop the
                    ' loop, so later bills are still attempted.
                    status = _DiagnoLinkBLL.SaveAudit(slnoarr(i), "OP", ModuleArr(i), topuparr(i), strUsCode)
                    allSaved = allSaved And status
                Next

                ' Example: results True, False, True leave status True but allSaved False, so ""
                ' is returned. Only all-True results with at least one item give "Data saved".
                If (status = True And allSaved = True) Then
                    Return "Data saved"
                End If

            ElseIf (paramData("OPIP").Trim() = "PBL") Then
                ' Same steps as the OP branch; only the source passed to SaveAudit differs.
                ' GetOPBillDetails lists these bills under customer code "PBL".
                Slno = paramData("slno").Trim()
                Dim slnoarr() As String = Slno.Split("~")
                Dim Module_ As String = paramData("module").Trim()
                Dim ModuleArr() As String = Module_.Split("~")
                Dim topup As String = paramData("topup").Trim()
                Dim topuparr() As String = topup.Split("~")
                Dim strUsCode As String = CurrentUserCode()
                If (strUsCode = "") Then
                    Dim urlLogout = System.Web.HttpContext.Current.Request.Url.AbsoluteUri.Replace(System.Web.HttpContext.Current.Request.Url.PathAndQuery, "") + System.Web.HttpContext.Current.Request.ApplicationPath + "/Login.aspx?Logout=1"
                    System.Web.HttpContext.Current.Response.Redirect(urlLogout)
                End If
                For i = 0 To slnoarr.Length - 2
                    status = _DiagnoLinkBLL.SaveAudit(slnoarr(i), "PBL", ModuleArr(i), topuparr(i), strUsCode)
                    allSaved = allSaved And status
                Next

                If (status = True And allSaved = True) Then
                    Return "Data saved"
                End If
            Else 'ip
                ' This branch reads no "module" key and passes "" as module to SaveAudit. Only the
                ' slno and topup lists need to line up here.
                Slno = paramData("slno").Trim()
                Dim slnoarr() As String = Slno.Split("~")
                Dim strUsCode As String = CurrentUserCode()
                Dim topup As String = paramData("topup").Trim()
                Dim topuparr() As String = topup.Split("~")

                If (strUsCode = "") Then
                    Dim urlLogout = System.Web.HttpContext.Current.Request.Url.AbsoluteUri.Replace(System.Web.HttpContext.Current.Request.Url.PathAndQuery, "") + System.Web.HttpContext.Current.Request.ApplicationPath + "/Login.aspx?Logout=1"
                    System.Web.HttpContext.Current.Response.Redirect(urlLogout)
                End If
                ' Same trailing-"~" rule as the OP loop: "8~" saves one bill and "" saves none.
                For i = 0 To slnoarr.Length - 2
                    status = _DiagnoLinkBLL.SaveAudit(slnoarr(i), "IP", "", topuparr(i), strUsCode)
                    allSaved = allSaved And status
                Next

                If (status = True And allSaved = True) Then
                    Return "Data saved"
                End If
            End If
            ' Reached when an item failed or the list was empty. Callers get "" both for these
            ' cases and for an exception, so the empty string is the single failure signal.
            Return ""
        Catch ex As Exception
            ' A new GenFunction is created because this Shared method cannot use the page's
            ' _genFun field. The log line holds the method name from reflection, the exception
            ' message and the raw request URL.
            Dim _logFun As New GenFunction
            _logFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Confirms the second review of each bill in a "~"-joined list. paramData needs "slno",
    ''' "topup", "icd", "OPIP" and, for OP and PBL, "module". The icd, topup and module arrays align
    ''' index by index with slno, and each list follows the same trailing-"~" convention as
    ''' SaveAudit.
    ''' </summary>
    <System.Web.Services.WebMethod(EnableSession:=True)>
    Public Shared Function SaveReview(ByVal paramData As Dictionary(Of String, String)) As String
        Dim status As Boolean = Nothing
        Dim allSaved As Boolean = True
        Dim _DiagnoLinkBLL As New Cylaza.Mediware.CAS.Domain.DiagnoLinkBLL
        Try

            Dim strPage As String
            Dim strAllMarked As String = ""
            Dim Slno As String = ""
            ' slno, topup and icd are split before branching because every branch uses them. For
            ' example, slno "3~4~" with icd "X~~" describes two bills, the second with no ICD.
            Slno = paramData("slno").Trim()
            Dim slnoarr() As String = Slno.Split("~")
            ' strPage is passed to SaveConfirmReview as the review stage. It is always "SecReview"
            ' in this method, whatever page made the call.
            strPage = "SecReview"
            Dim topup As String = paramData("topup").Trim()
            Dim topuparr() As String = topup.Split("~")
            Dim icd As String = paramData("icd").Trim()
            Dim icdarr() As String = icd.Split("~")
            If (paramData("OPIP").Trim() = "OP") Then 'op
                Dim Module_ As String = paramData("module").Trim()
                Dim ModuleArr() As String = Module_.Split("~")
                Dim strUsCode As String = CurrentUserCode()
                If (strUsCode = "") Then
                    Dim urlLogout = System.Web.HttpContext.Current.Request.Url.AbsoluteUri.Replace(System.Web.HttpContext.Current.Request.Url.PathAndQuery, "") + System.Web.HttpContext.Current.Request.ApplicationPath + "/Login.aspx?Logout=1"
                    System.Web.HttpContext.Current.Response.Redirect(urlLogout)
                End If
                For i = 0 To slnoarr.Length - 2
                    ' status is reset for each item, so a bill skipped for missing ICD counts as
                    ' False in the final test. In SaveAudit, by contrast, status keeps the last
                    ' call's value.
                    status = False
                    ' A bill whose ICD entry is empty is never sent to SaveConfirmReview. The
                    ' warning text is remembered, and the remaining bills are still saved.
                    If (icdarr(i) <> "") Then
                        status = _DiagnoLinkBLL.SaveConfirmReview(ModuleArr(i), slnoarr(i), strPage, "OP", topuparr(i), strUsCode)
                        allSaved = allSaved And status
                    Else
                        strAllMarked = "Some bills cannot confirmed, Icd missing..."
                    End If
                Next
                ' Any skipped bill makes the warning the return value, even if every other bill
                ' saved. Otherwise "Data saved" needs every call True. Example: slno "1~2~" with
                ' icd "X~~" saves bill 1, skips bill 2 and returns the warning.
                If (strAllMarked = "") Then
                    If (status = True And allSaved = True) Then
                        Return "Data saved"
                    End If
                Else
                    Return strAllMarked
                End If

            ElseIf (paramData("OPIP").Trim() = "PBL") Then
                ' Same rules as the OP branch; only the source code passed to SaveConfirmReview
                ' differs.
                Dim Module_ As String = paramData("module").Trim()
                Dim ModuleArr() As String = Module_.Split("~")
                Dim strUsCode As String = CurrentUserCode()
                If (strUsCode = "") Then
                    Dim urlLogout = System.Web.HttpContext.Current.Request.Url.AbsoluteUri.Replace(System.Web.HttpContext.Current.Request.Url.PathAndQuery, "") + System.Web.HttpContext.Current.Request.ApplicationPath + "/Login.aspx?Logout=1"
                    System.Web.HttpContext.Current.Response.Redirect(urlLogout)
                End If
                For i = 0 To slnoarr.Length - 2
                    status = False
                    If (icdarr(i) <> "") Then
                        status = _DiagnoLinkBLL.SaveConfirmReview(ModuleArr(i), slnoarr(i), strPage, "PBL", topuparr(i), strUsCode)
                        allSaved = allSaved And status
                    Else
                        strAllMarked = "Some bills cannot confirmed, Icd missing..."
                    End If
                Next
                If (strAllMarked = "") Then
                    If (status = True And allSaved = True) Then
                        Return "Data saved"
                    End If
                Else
                    Return strAllMarked
                End If
            Else 'ip
                ' IP branch: no module list is read and "" is sent as module, but the per-bill ICD
                ' check still applies.
                Dim strUsCode As String = CurrentUserCode()

                If (strUsCode = "") Then
                    Dim urlLogout = System.Web.HttpContext.Current.Request.Url.AbsoluteUri.Replace(System.Web.HttpContext.Current.Request.Url.PathAndQuery, "") + System.Web.HttpContext.Current.Request.ApplicationPath + "/Login.aspx?Logout=1"
                    System.Web.HttpContext.Current.Response.Redirect(urlLogout)
                End If
                For i = 0 To slnoarr.Length - 2
                    status = False
                    If (icdarr(i) <> "") Then
                        status = _DiagnoLinkBLL.SaveConfirmReview("", slnoarr(i), strPage, "IP", topuparr(i), strUsCode)
                        allSaved = allSaved And status
                    Else
                        strAllMarked = "Some bills cannot confirmed, Icd missing..."
                    End If
                Next
                If (strAllMarked = "") Then
                    If (status = True And allSaved = True) Then
                        Return "Data saved"
                    End If
                Else
                    Return strAllMarked
                End If
            End If
            ' Reached when no ICD was missing but a call failed or there were no bills, and also
            ' after any branch that fell through.
            Return ""
        Catch ex As Exception
            Dim _logFun As New GenFunction
            _logFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Runs the search for the hidden search button. It sets hdnMarked from the search type, loads
    ''' IP or OP/PBL bills into divItemSelection, then re-hides controls and focuses the bill-number
    ''' box.
    ''' </summary>
    Protected Sub hdn_btn_search_ServerClick(sender As Object, e As EventArgs) Handles hdn_btn_search.ServerClick
        ' "Marked" sets hdnMarked to 1, while "Pending" and "All" clear it. The loader may set it
        ' to 1 again when a listed bill has ICD_MARKED "Y".
        If (rdoSearchType.SelectedValue = "Pending") Then
            hdnMarked.Value = ""
        ElseIf (rdoSearchType.SelectedValue = "Marked") Then
            hdnMarked.Value = 1
        ElseIf (rdoSearchType.SelectedValue = "All") Then
            hdnMarked.Value = ""
        End If

        ' Anything other than IP, including PBL, goes to GetOPBillDetails, which tells OP and PBL
        ' apart by their radio buttons.
        If (rdoIPBills.Checked = True) Then
            GetIPBillDetails()
        Else
            GetOPBillDetails()
        End If

        RunScript("$('.OptOuterButton').hide();", False)
        RunScript("$('#btnShow,#Span1,#Span2,#Span3').hide();", False)
        RunScript("$('#cmbStatus,#cmbStatusSub,#txtFDate,#txtTDate').hide();", False)
        ' txtsearch is an element written into divItemSelection by the loader just called, not a
        ' server control on the page.
        RunScript("$('#txtsearch').focus();", False)
    End Sub
    ''' <summary>
    ''' Builds the OP or PBL bill grid as one HTML string and puts it into divItemSelection. It
    ''' validates dates, fetches with GetOPBills, narrows by TPA, insurance and the review stage
    ''' named by the "Page" request value, drops status 'S', cuts one page, then renders a row per
    ''' bill with ICD lookup and badges. Returns True when rendered, False on bad dates or an
    ''' exception.
    ''' </summary>
    Private Function GetOPBillDetails() As Boolean

        Dim _DiagnoLinkBLL As New Cylaza.Mediware.CAS.Domain.DiagnoLinkBLL
        Dim _dtOpBillDetails As New DataTable
        Dim _dtRemarks As New DataTable
        Dim dt_remarksHead As New DataTable
        Dim _hospitalSettingsDto As New Cylaza.Mediware.CAS.Core.HospitalSettingsDto
        Dim _message As New StringBuilder
        Dim _SettingsBLL As New Cylaza.Mediware.CAS.Domain.SettingsBLL
        Dim _dr As DataRow
        Dim CustCode As String
        Dim BillNo As String
        Dim PatientNo As String
        Dim TopUpBill As String
        Dim Status As Boolean
        Dim srl As Integer = 0
        hdnNoResult.Value = ""
        ' Finalized is always "N" here. It is passed both to GetOPBills and to GetRemarksEntry so
        ' the bills and their remarks come from the same set.
        Dim Finalized As String = "N"
        BillNo = ""
        TopUpBill = ""
        CustCode = ""
        PatientNo = ""
        Try
            _hospitalSettingsDto = _SettingsBLL.GetHospitalSettings()
            Dim d_datefrom As DateTime
            Dim d_datetill As DateTime
            ' An empty date box leaves its variable at DateTime.MinValue. A blank from-date
            ' therefore never trips the range check below, while a blank to-date with a filled
            ' from-date always does.
            If txtDateFrom.Value <> "" Then
                ' ConvertToDate's Boolean result is the only parse check. A failure shows a
                ' warning and returns before anything is fetched, leaving the previous grid in
                ' place.
                Dim blnfrom As Boolean = _genFun.ConvertToDate(txtDateFrom.Value.Trim(), d_datefrom, "dd/MM/yyyy")
                If blnfrom = False Then
                    RunScript("ShowError('Warning','Invalid from date');")
                    Status = False
                    Return Status
                End If
            End If
            If txtDateTo.Value <> "" Then
                Dim blnto As Boolean = _genFun.ConvertToDate(txtDateTo.Value.Trim(), d_datetill, "dd/MM/yyyy")
                If blnto = False Then
                    RunScript("ShowError('Warning','Invalid to date');")
                    Status = False
                    Return Status
                End If
            End If
            ' Only this error clears divItemSelection; the two parse errors above keep the old
            ' grid on screen.
            If (d_datefrom > d_datetill) Then
                RunScript("ShowError('Warning','To date is less than from date');")
                divItemSelection.InnerHtml = ""
                Status = False
                Return Status
            End If
            ' "OPC" is used for OP and "PBL" for the PBL radio. If neither is checked, CustCode
            ' stays "" and is passed that way to GetOPBills and GetRemarksEntry.
            If (rdoOPBills.Checked = True) Then
                CustCode = "OPC"
            ElseIf (rdoPBills.Checked = True) Then
                CustCode = "PBL"
            End If


            ' The patient number entered on the client goes through PatientNumberConvert before it
            ' is used as a filter. An empty hidden field means no patient filter.
            If (hdn_pt_no.Value <> "") Then
                Dim _PatientBLL As New Cylaza.Mediware.CAS.Domain.PatientBLL
                PatientNo = _PatientBLL.PatientNumberConvert(hdn_pt_no.Value.Trim())
            End If
            If (hdn_billno.Value <> "") Then
                BillNo = hdn_billno.Value

            End If
            ' Only a ticked box sends "Y"; otherwise TopUpBill is passed as "".
            If chkzerobills.Checked = True Then
                TopUpBill = "Y"
            End If

            ' hdnLoadFromViewState "Y" keeps the current page number; any other value starts at
            ' page 1. It is set back to "N" right after the fetch, so the page number is kept for
            ' this one request only.
            If (hdnLoadFromViewState.Value <> "Y") Then
                hdnSelectedPage.Value = "1"
            End If
            ' The TPA and insurance codes are passed to GetOPBills and are also applied again as
            ' local row filters below.
            _dtOpBillDetails = _DiagnoLinkBLL.GetOPBills(d_datefrom, d_datetill, hdnTPAScheme.Value, hdnInsurance.Value, rdoSearchType.SelectedValue, Finalized, CustCode, BillNo, PatientNo, TopUpBill, hdnspe.Value, hdndctr.Value)
            hdnLoadFromViewState.Value = "N"
            ' The bill and patient filters are one-shot. They are cleared right after the fetch,
            ' so the next search or refresh lists without them unless the client sets them again.
            hdn_billno.Value = ""
            hdn_pt_no.Value = ""
            ' VB compares a Nothing string as "", so this test means "not empty". Quotes are
            ' doubled so the value stays a string literal inside the RowFilter expression. ToTable
            ' replaces the table with the filtered copy before the next filter is set.
            If (hdnTPAScheme.Value <> Nothing) Then
                _dtOpBillDetails.DefaultView.RowFilter = "TP_CODE='" + hdnTPAScheme.Value.Replace("'", "''") + "' "
                _dtOpBillDetails = _dtOpBillDetails.DefaultView.ToTable
            End If
            If (hdnInsurance.Value <> Nothing) Then
                _dtOpBillDetails.DefaultView.RowFilter = "IN_CODE='" + hdnInsurance.Value.Replace("'", "''") + "' "
                _dtOpBillDetails = _dtOpBillDetails.DefaultView.ToTable
            End If
            ' Remarks for the same customer code, finalized flag and date range are fetched once
            ' here and filtered per row later, rather than being queried per bill.
            dt_remarksHead = _DiagnoLinkBLL.GetRemarksEntry("", CustCode, Finalized, d_datefrom, d_datetill, "")
            ' In DataView expressions AND binds tighter than OR, so the filter forms two groups.
            ' Normal bills (TOPUPBILL 'N') are judged on the main review columns, and top-up bills
            ' on the TPUP columns. FirstReview keeps bills with no review and no audit yet.
            If (Request("Page") = "FirstReview") Then
                _dtOpBillDetails.DefaultView.RowFilter = "TOPUPBILL='N' AND FIRSTREVIEWDT IS NULL AND SECREVIEWDT IS NULL AND AUDITS = 'N' AND FIRSTREVIEWUSER IS NULL AND SECREVIEWUSER IS NULL     or TOPUPBILL='Y' AND TPUPFIRSTREVIEWDT IS NULL AND TPUPSECREVIEWDT IS NULL AND TPUPAUDITS = 'N' AND TPUPFIRSTREVIEWUSCODE IS NULL AND TPUPSECREVIEWUSCODE IS NULL   "
                _dtOpBillDetails = _dtOpBillDetails.DefaultView.ToTable
            End If
            If ((Request("Page")) = "SecReview") Then
                ' Second-review stage: first review done, second not done, not audited. When rows
                ' remain, the confirm button is shown and relabelled for the second review.
                _dtOpBillDetails.DefaultView.RowFilter = "TOPUPBILL='N' AND FIRSTREVIEWDT IS NOT NULL AND SECREVIEWDT IS NULL AND AUDITS = 'N' AND FIRSTREVIEWUSER IS NOT NULL AND SECREVIEWUSER IS NULL  or TOPUPBILL='Y' AND TPUPFIRSTREVIEWDT IS NOT NULL AND TPUPSECREVIEWDT IS NULL AND TPUPAUDITS = 'N' AND TPUPFIRSTREVIEWUSCODE IS NOT NULL AND TPUPSECREVIEWUSCODE IS NULL "
                _dtOpBillDetails = _dtOpBillDetails.DefaultView.ToTable
                If (_dtOpBillDetails.Rows.Count > 0) Then
                    ' The same display change is registered twice: once to run where the block is
                    ' emitted, and once wrapped in a document-ready handler by RunScript.
                    RunScript("$('#DoctorContentPlaceHolder_btnconfirm').css('display','block');", False)
                    RunScript("$('#DoctorContentPlaceHolder_btnconfirm').css('display','block');", True)
                    RunScript("$('#DoctorContentPlaceHolder_btnconfirm').val('Confirm 2nd review');", True)
                    RunScript("$('#DoctorContentPlaceHolder_btnconfirm').attr('title','Confirm 2nd review');", True)
                End If
            End If
            If ((Request("Page")) = "Auditing") Then
                ' Audit stage: both reviews done and audit still 'N'. A Page value matching none
                ' of the three stages applies no stage filter and lists every fetched bill.
                _dtOpBillDetails.DefaultView.RowFilter = "TOPUPBILL='N' AND FIRSTREVIEWDT IS NOT NULL AND SECREVIEWDT IS NOT NULL AND AUDITS = 'N' AND FIRSTREVIEWUSER IS NOT NULL AND SECREVIEWUSER IS NOT NULL or TOPUPBILL='Y' AND TPUPFIRSTREVIEWDT IS NOT NULL AND TPUPSECREVIEWDT IS NOT NULL AND TPUPAUDITS = 'N' AND TPUPFIRSTREVIEWUSCODE IS NOT NULL AND TPUPSECREVIEWUSCODE IS NOT NULL"
                _dtOpBillDetails = _dtOpBillDetails.DefaultView.ToTable
                If (_dtOpBillDetails.Rows.Count > 0) Then
                    RunScript("$('#DoctorContentPlaceHolder_btnAudit').css('display','block');", False)
                    RunScript("$('#DoctorContentPlaceHolder_btnAudit').css('display','block');", True)
                End If
            End If
            ' Added after all filtering because each ToTable call builds a new table. No type is
            ' given, so the column holds strings, filled per row with the serial number.
            _dtOpBillDetails.Columns.Add("SerialNo")
            ' -----------------------Bill Search Text-------------------'
            _message.AppendLine("<div style='background-color: rgb(228, 228, 228);box-sizing: border-box;  border-bottom: 2px solid white;width:100%;margin-top: 0px; height: 25px'><label id='lblbill' style='margin-left: 876px;color: black;font-weight: bold;'>Bill # : </label><input id='txtsearch' type='text' style='margin-right:5px;' pasteable /><label style='color: black;font-weight: bold;'>Patient ID : </label><input id='txtpatnosearch' type='text' pasteable /><img src='../img/SearchSmall.png' style='width:20px;position: absolute;cursor: pointer;' id='imgsearch'/></div>")

            ' -----------------------Table Heading-------------------'
            _message.AppendLine("<table id='tblOPBills' width='100%' border='0' cellspacing='0' cellpadding='4' class='CommonTable dataTable'>")
            ' -----------------------Table Head-------------------'
            _message.AppendLine("<thead>")
            ' Header order must match the td order written per row below, hidden cells included.
            ' Adding or removing a th or td shifts every later column. The review-date columns and
            ' the Select column appear only for SecReview and Auditing.
            _message.AppendLine("<tr>")
            _message.AppendLine("<th style='width:3%'>Sl#</th> ")
            _message.AppendLine("<th style='width:3%;display:none'></th>")
            _message.AppendLine("<th  style='width:8%'>Bill Date</th>")
            _message.AppendLine("<th style='width:5%;padding-left:5px;'> Bill #</th>")
            _message.AppendLine("<th style='width:9%;'>Doctor</th>")
            _message.AppendLine("<th style='display:none'></th>")
            _message.AppendLine("<th style='display:none'></th>")
            _message.AppendLine("<th style='display:none'></th>")
            _message.AppendLine("<th style='width:6%;padding-left:1px'>Patient ID</th>")
            _message.AppendLine("<th style='width:0%;padding-left:2px;display:none'>Sal.</th>")
            _message.AppendLine("<th style='width:12%;'>Patient Name</th>")
            _message.AppendLine("<th style='width:0%;padding-left:1px;display:none'>Gender</th>")
            _message.AppendLine("<th style='width:6%;padding-left:1px'>Age/Gender</th>")
            _message.AppendLine("<th style='width:8%;padding-left:3px'>ICD</th>")
            _message.AppendLine("<th style='width:5%'>Bill Type</th>")
            _message.AppendLine("<th style='width:3%;display:none'></th>")
            _message.AppendLine("<th style='display:none'></th>")
            _message.AppendLine("<th style='display:none'></th>")
            _message.AppendLine("<th style='display:none'></th>")
            If ((Request("Page")) = "SecReview") Then
                _message.AppendLine("<th style='width:5%'>1st Date</th>")
                _message.AppendLine("<th style='width:4%'>1st User</th>")
            End If
            If ((Request("Page")) = "Auditing") Then
                _message.AppendLine("<th style='width:5%'>1st Date</th>")
                _message.AppendLine("<th style='width:4%'>1st User</th>")
                _message.AppendLine("<th style='width:5%;padding-left:5px;'>2nd Date</th>")
                _message.AppendLine("<th style='width:4%'>2nd User</th>")
            End If
            If ((Request("Page")) = "Auditing" Or (Request("Page")) = "SecReview") Then
                _message.AppendLine("<th style='width:5%'><input type='checkbox' id='chkAuditAll' ></input>&nbsp;Select</th>")
            End If
            _message.AppendLine("<th style='width:5%;min-width:100px;'>Info</th>")

            _message.AppendLine("</tr>")
            _message.AppendLine("</thead>")
            _message.AppendLine("<tbody>")

            If (_dtOpBillDetails.Rows.Count > 0) Then
                ' Bills with status 'S' are dropped. CopyToDataTable throws on an empty set, hence
                ' the Count check first. When every row is 'S', an empty table with no columns
                ' takes its place and the no-results row is shown.
                If (_dtOpBillDetails.Select("status<>'S'").Count > 0) Then
                    _dtOpBillDetails = _dtOpBillDetails.Select("status<>'S'").CopyToDataTable
                Else
                    _dtOpBillDetails = New DataTable
                End If
            End If

            If (_dtOpBillDetails.Rows.Count > 0) Then
                ' Val turns an empty or non-numeric page size into 0. A size below 1 or above the
                ' row count becomes the row count, so everything fits on one page.
                Dim size As Integer = Val(hdnPaginateSize.Value)
                If (size > _dtOpBillDetails.Rows.Count Or size < 1) Then
                    size = _dtOpBillDetails.Rows.Count
                End If

                ' Example: 45 bills with size 20 give ceiling(2.25) = 3 pages, and a stored page
                ' number above 3 is pulled back to 3.
                hdnPageCount.Value = Math.Ceiling(_dtOpBillDetails.Rows.Count / size).ToString()
                If (Val(hdnSelectedPage.Value) > Val(hdnPageCount.Value)) Then hdnSelectedPage.Value = hdnPageCount.Value

                ' Page 3 of that example skips 40 rows and takes the last 5. The page rows are
                ' copied into a new table first, so clearing the full table afterwards does not
                ' touch them.
                Dim _dtBillDetails As DataTable = (From row In _dtOpBillDetails Skip (Val(hdnSelectedPage.Value) - 1) * size Take size).CopyToDataTable
                _dtOpBillDetails.Clear()
                _dtOpBillDetails = _dtBillDetails

                ' First serial on the page is page*size - (size-1), the same as (page-1)*size + 1.
                ' Page 3 with size 20 starts at 41, and srl then rises by one per rendered row.
                srl = (Val(hdnSelectedPage.Value) * size - (size - 1))

                For Each _dr In _dtOpBillDetails.Rows

                    ' IIf evaluates both branches, but the DBNull test still yields "" for nulls.
                    ' These two values key the remarks filter and the module-based ICD lookup.
                    Dim modulename As String = IIf(IsDBNull(_dr("moduleName")) = True, "", _dr("moduleName"))
                    Dim MODULENO As String = IIf(IsDBNull(_dr("MODULENO")) = True, "", _dr("MODULENO"))

                    _dr("SerialNo") = srl

                    Dim sImageProfile As String = ""
                    Dim _strAge As String = ""
                    Dim icd As String = ""

                    ' With no photo, a placeholder image is used. Otherwise the source is the
                    ' hospital settings' WebImagePath plus "/PatientPhoto/" and the stored file
                    ' name.
                    If (IsDBNull(_dr("PATIENTPHOTO"))) Then
                        sImageProfile = "<img src='../img/nophoto.png' style='width:20px;' id='imgPatient'/>"
                    Else
                        sImageProfile = "<img src='" + _hospitalSettingsDto.WebImagePath + "/PatientPhoto/" & _dr("PATIENTPHOTO") & "' style='width:20px;vertical-align: bottom;' id='imgPatient'/>"
                    End If
                    ' Age parts are shown only when non-null and above zero, each followed by its
                    ' unit. AGE 2, MAGE 0, DAGE 5 gives "2Y 5D" inside coloured spans. A patient
                    ' with all three at zero shows only the slash and gender.
                    If (IsDBNull(_dr("AGE")) = False AndAlso _dr("AGE") > 0) Then
                        _strAge = "<span style='color:orangered;'>" & _dr("AGE") & "</span>" & "Y "
                    End If
                    If (IsDBNull(_dr("MAGE")) = False AndAlso _dr("MAGE") > 0) Then
                        _strAge = _strAge & "<span style='color:orangered;'>" & _dr("MAGE") & "</span>" & "M "
                    End If
                    If (IsDBNull(_dr("DAGE")) = False AndAlso _dr("DAGE") > 0) Then
                        _strAge = _strAge & "<span style='color:orangered;'>" & _dr("DAGE") & "</span>" & "D"
                    End If
                    _message.AppendLine("<tr>")
                    _message.AppendLine("<td style='width:3%' class='content'>" & _dr("SerialNo") & "</td>")

                    ' These hidden inputs sit inside the row and carry its raw values: bill date,
                    ' number, doctor, patient, payer details and top-up data. Doctor and patient
                    ' names are HTML-encoded; the other values are written as they are.
                    _message.AppendLine("<input type='hidden' id='hdnOPBillDate' value='" + _dr("BILLDATE").ToString() + "' />")
                    _message.AppendLine("<input type='hidden' id='hdnOPBillNo' value='" & _dr("BILLNO") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnOPDoctor' value='" & HttpUtility.HtmlEncode(_dr("Doc_Name")) & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnOPDoCode' value='" & _dr("DO_CODE") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnOPPatientNo' value='" & _dr("PT_NO") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnOPSal' value='" & _dr("Sal") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnOPName' value='" & HttpUtility.HtmlEncode(_dr("PTC_PTNAME")) & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnOPGender' value='" & _dr("GENDER") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnOPAge' value='" & _dr("AGE") & "' />")

                    Dim ptNo As Object = IIf(IsDBNull(_dr("PT_NO")) = True, "", _dr("PT_NO"))
                    Dim doCode As Object = IIf(IsDBNull(_dr("DO_CODE")) = True, "", _dr("DO_CODE"))
                    Dim billNoObj As Object = IIf(IsDBNull(_dr("BILLNO")) = True, "", _dr("BILLNO"))
                    Dim visitNo As Object = IIf(IsDBNull(_dr("VSC_SLNO")) = True, "", _dr("VSC_SLNO"))
                    ' With a visit serial, the diagnosis is looked up by visit, patient and
                    ' doctor. Without one, it is looked up by module number, module name and bill
                    ' number. The result fills the visible ICD cell and the checkbox's data-icd.
                    If (IsDBNull(_dr("VSC_SLNO")) = False) Then
                        icd = _DiagnoLinkBLL.GetDiagnosisIPOP("OP", "", visitNo, ptNo, doCode, "", "", "")
                    Else
                        icd = _DiagnoLinkBLL.GetDiagnosisIPOP("OP", "", "", ptNo, doCode, MODULENO, modulename, billNoObj)
                    End If
                    ' hdnOPICD carries the row's ICD_MARKED flag, not the ICD text looked up
                    ' above.
                    _message.AppendLine("<input type='hidden' id='hdnOPICD' value='" & _dr("ICD_MARKED") & "' />")

                    _message.AppendLine("<input type='hidden' id='hdnOPBills' value='" & _dr("MODULE") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnInsuranceDesc' value='" & _dr("InsuranceDesc") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnTPADesc' value='" & _dr("TPADesc") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnPolicyName' value='" & _dr("Policyname") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnPayerID' value='" & _dr("PayerID") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnReceiverID' value='" & _dr("ReceiverID") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnTopupbill' value='" & _dr("TOPUPBILL") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnTopupbillInsslno' value='" & IIf(IsDBNull(_dr("TOPUPBILLINSSLNO")) = True, "", _dr("TOPUPBILLINSSLNO")) & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnTPCode' value='" & _dr("TP_CODE") & "' />")


                    _message.AppendLine("<td style='width:3%;padding-left:5px;display:none'><img id='imgOPBillDetails' title='Invoice Details' src='../img/Billed.png' width='15px' height='15px'/></td>")

                    ' The stored bill date is read with the 12-hour "dd/MM/yyyy hh:mm:ss tt"
                    ' pattern and shown as dd/MM/yyyy; a null date leaves the cell empty.
                    If (IsDBNull(_dr("BILLDATE")) = False) Then
                        Dim _dtBillDate As Date
                        _genFun.ConvertToDate(_dr("BILLDATE"), _dtBillDate, "dd/MM/yyyy hh:mm:ss tt")
                        _message.AppendLine("<td style='width:8%' class='content'>" + _genFun.GetDateString(_dtBillDate, "dd/MM/yyyy") + "</td>")
                    Else
                        _message.AppendLine("<td style='width:8%' class='content'></td>")
                    End If

                    _message.AppendLine("<td style='width:5%;font-weight:bold;padding-left:5px;' class='content'>" & _dr("BILLNO") & "</td>")

                    _message.AppendLine("<td style='width:9%;text-overflow: ellipsis;max-width: 150px;' class='content' title='Dr." & HttpUtility.HtmlEncode(_dr("Doc_Name")) & "'>Dr. " & HttpUtility.HtmlEncode(_dr("Doc_Name")) & "</td>")

                    _message.AppendLine("<td style='display:none'>" & _dr("DO_CODE") & "</td>")
                    _message.AppendLine("<td style='display:none'>" & _dr("VSC_SLNO") & "</td>")

                    If (IsDBNull(_dr("VSD_DATE")) = False) Then
                        Dim visitDate As Date = _dr("VSD_DATE")
                        _message.AppendLine("<td style='display:none'>" + visitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "</td>")
                    Else
                        _message.AppendLine("<td style='display:none'></td>")
                    End If

                    _message.AppendLine("<td style='width:6%;font-weight:bold;' class='content'>" & _dr("PT_NO") & "</td>")
                    _message.AppendLine("<td style='width:0%;display:none' class='content'>" & _dr("Sal") & "</td>")

                    ' A salutation of "." is treated as none and left out before the name.
                    _message.AppendLine("<td style='width:12%;font-weight:bold;text-overflow: ellipsis;max-width: 150px;' class='contentval' title='" & HttpUtility.HtmlEncode(_dr("PTC_PTNAME")) & "'>" & sImageProfile + " " + IIf(_dr("Sal") = ".", "", _dr("Sal")) + " " + HttpUtility.HtmlEncode(_dr("PTC_PTNAME")))
                    Dim Ptype As Object = IIf(IsDBNull(_dr("ptype")) = True, "", _dr("ptype"))
                    _message.AppendLine("</td>")

                    _message.AppendLine("<td style='width:0%;display:none' class='content'>" & _dr("GENDER") & "</td>")
                    _message.AppendLine("<td style='width:6%' class='content'>" & _strAge + " " + "/" + " " + _dr("GENDER") & "</td>")
                    ' The ICD text appears both as the cell's tooltip and as its content.
                    _message.AppendLine("<td style='width:8%;padding-left:3px;text-overflow: ellipsis;max-width: 150px;' class='content' title='" + icd + "'>" & icd & "</td>")
                    _message.AppendLine("<td style='width:5%' class='content'>" & _dr("MODULE") & "</td>")
                    _message.AppendLine("<td style='width:3%;display:none'><img id='imgOPRemarksEntry' title='Remarks' src='../img/remarks.png' width='15px' height='15px'/></td>")

                    _message.AppendLine("<td style='display:none'>" & _dr("MODULENO") & "</td>")
                    _message.AppendLine("<td style='display:none'>" & _dr("moduleName") & "</td>")
                    _message.AppendLine("<td style='display:none'>" & _dr("INS_SLNO") & "</td>")

                    ' SecReview adds the first-review date and user. The outer test is on
                    ' FIRSTREVIEWDT for every bill. Inside it, a top-up bill shows its TPUP date
                    ' and user instead of the main ones.
                    If ((Request("Page")) = "SecReview") Then
                        ' -------------------Target----1st reviewdate--------------'
                        'TopUpbill is availble just display topup remarks time
                        If (IsDBNull(_dr("FIRSTREVIEWDT")) = False) Then
                            If (_dr("TOPUPBILL") = "Y") Then
                                Dim Date1stReviewDate As Date = IIf(IsDBNull(_dr("TPUPFIRSTREVIEWDT")) = True, "", _dr("TPUPFIRSTREVIEWDT"))
                                _message.AppendLine("<td style='width:5%' class='content'>" + Date1stReviewDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "</td>")
                            Else
                                Dim Date1stReviewDate As Date = _dr("FIRSTREVIEWDT")
                                _message.AppendLine("<td style='width:5%' class='content'>" + Date1stReviewDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "</td>")
                            End If
                        Else
                            _message.AppendLine("<td style='width:5%' class='content'></td>")
                        End If

                        If (_dr("TOPUPBILL") = "Y") Then
                            _message.AppendLine("<td style='width:4%;padding-left:5px;' class='content'>" & _dr("TPUPFIRSTREVIEWUSER") & "</td>")
                        Else
                            _message.AppendLine("<td style='width:4%;padding-left:5px;' class='content'>" & _dr("FIRSTREVIEWUSER") & "</td>")
                        End If
                    End If

                    ' Auditing adds both first and second review date and user. It picks the TPUP
                    ' columns for top-up bills in the same way as the SecReview block.
                    If ((Request("Page")) = "Auditing") Then
                        ' -------------------Target----1st reviewdate--------------'
                        'TopUpbill is availble just display topup remarks time
                        If (IsDBNull(_dr("FIRSTREVIEWDT")) = False) Then
                            If (_dr("TOPUPBILL") = "Y") Then
                                Dim Date1stReviewDate As Date = IIf(IsDBNull(_dr("TPUPFIRSTREVIEWDT")) = True, "", _dr("TPUPFIRSTREVIEWDT"))
                                _message.AppendLine("<td style='width:5%' class='content'>" + Date1stReviewDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "</td>")
                            Else
                                Dim Date1stReviewDate As Date = _dr("FIRSTREVIEWDT")
                                _message.AppendLine("<td style='width:5%' class='content'>" + Date1stReviewDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "</td>")
                            End If
                        Else
                            _message.AppendLine("<td style='width:5%' class='content'></td>")
                        End If

                        If (_dr("TOPUPBILL") = "Y") Then
                            _message.AppendLine("<td style='width:4%;padding-left:5px;' class='content'>" & _dr("TPUPFIRSTREVIEWUSER") & "</td>")
                        Else
                            _message.AppendLine("<td style='width:4%;padding-left:5px;' class='content'>" & _dr("FIRSTREVIEWUSER") & "</td>")
                        End If
                        ' -------------------Target----2st reviewdate--------------'
                        'TopUpbill is availble just display topup remarks time
                        If (IsDBNull(_dr("SECREVIEWDT")) = False) Then
                            If (_dr("TOPUPBILL") = "Y") Then
                                Dim Date2ndReviewDate As Date = IIf(IsDBNull(_dr("TPUPSECREVIEWDT")) = True, "", _dr("TPUPSECREVIEWDT"))
                                _message.AppendLine("<td style='width:5%' class='content'>" + Date2ndReviewDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "</td>")
                            Else
                                Dim Date2ndReviewDate As Date = _dr("SECREVIEWDT")
                                _message.AppendLine("<td style='width:5%' class='content'>" + Date2ndReviewDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "</td>")
                            End If
                        Else
                            _message.AppendLine("<td style='width:5%' class='content'></td>")
                        End If

                        If (_dr("TOPUPBILL") = "Y") Then
                            _message.AppendLine("<td style='width:4%;padding-left:5px;' class='content'>" & _dr("TPUPSECREVIEWUSER") & "</td>")
                        Else
                            _message.AppendLine("<td style='width:4%;padding-left:5px;' class='content'>" & _dr("SECREVIEWUSER") & "</td>")
                        End If
                    End If

                    ' -------------------Target----Audit--------------'
                    If ((Request("Page")) = "Auditing" Or (Request("Page")) = "SecReview") Then
                        ' The checkbox is pre-ticked when AUDITS is anything other than "N".
                        ' data-slno, data-name, data-topup and data-icd hold the row's module
                        ' number, module name, top-up flag and looked-up ICD.
                        If (_dr("AUDITS") = "N") Then
                            _message.AppendLine("<td style='width:5%' class='content'><input type='checkbox' id='chkAudit' data-slno=" & _dr("MODULENO") & " data-name=" & _dr("moduleName") & " data-topup=" & _dr("TOPUPBILL") & " data-icd='" & icd & "'></input></td>")
                        Else
                            _message.AppendLine("<td style='width:5%' class='content'><input type='checkbox' id='chkAudit' data-slno=" & _dr("MODULENO") & " data-name=" & _dr("moduleName") & " data-topup=" & _dr("TOPUPBILL") & " data-icd='" & icd & "' checked ></input></td>")
                        End If


                    End If


                    ' The Info cell collects badges: L, R, P and T for lab, radiology, procedure
                    ' and treatment remarks, VIP images, the insured umbrella, DM for a marked
                    ' diagnosis, and TB for top-up bills.
                    _message.AppendLine("<td style='width:5%'>")

                    Dim dt_remarksDetails_Lab As New DataTable
                    Dim dt_remarksDetails_Rad As New DataTable
                    Dim dt_remarksDetails_Pro As New DataTable
                    Dim dt_remarksDetails_Tre As New DataTable
                    If (dt_remarksHead.Rows.Count > 0) Then
                        ' The remarks head is first narrowed to this bill by Mslno and module.
                        ' Each ProcType is then filtered from that smaller table, and a badge
                        ' appears when at least one remark of that type exists.
                        dt_remarksHead.DefaultView.RowFilter = "Mslno='" + MODULENO + "' and module= '" + modulename + "'"
                        _dtRemarks = dt_remarksHead.DefaultView.ToTable
                        If (_dtRemarks.Rows.Count > 0) Then
                            _dtRemarks.DefaultView.RowFilter = "Mslno='" + MODULENO + "' and ProcType='LAB' and module= '" + modulename + "'"
                            dt_remarksDetails_Lab = _dtRemarks.DefaultView.ToTable
                            If (dt_remarksDetails_Lab.Rows.Count > 0) Then
                                _message.AppendLine("<div class='LgLab' title='Lab' style='float:left; width:6px'>L</div>")
                            End If
                            _dtRemarks.DefaultView.RowFilter = "Mslno='" + MODULENO + "' and ProcType='RADIOLOGY' and module= '" + modulename + "'"
                            dt_remarksDetails_Rad = _dtRemarks.DefaultView.ToTable
                            If (dt_remarksDetails_Rad.Rows.Count > 0) Then
                                _message.AppendLine("<div class='LgRadiology' title='Radiology' style='float:left; width:6px'>R</div>")
                            End If
                            _dtRemarks.DefaultView.RowFilter = "Mslno='" + MODULENO + "' and ProcType='PROCEDURE' and module= '" + modulename + "'"
                            dt_remarksDetails_Pro = _dtRemarks.DefaultView.ToTable
                            If (dt_remarksDetails_Pro.Rows.Count > 0) Then
                                _message.AppendLine("<div class='LgProcedure' title='Procedure' style='float:left; width:6px'>P</div>")
                            End If
                            _dtRemarks.DefaultView.RowFilter = "Mslno='" + MODULENO + "' and ProcType='TREATMENT' and module= '" + modulename + "'"
                            dt_remarksDetails_Tre = _dtRemarks.DefaultView.ToTable
                            If (dt_remarksDetails_Tre.Rows.Count > 0) Then
                                _message.AppendLine("<div class='LgTreatment' title='Treatment' style='float:left; width:6px'>T</div>")
                            End If
                        End If
                    End If
                    ' OP patient types are compared with "Vi" and "Vv", whereas the IP grid
                    ' compares "Vip" and "Vvip". Only exact matches get an image.
                    If (Ptype = "Vi") Then
                        _message.AppendLine(" <img src='../Img/vip.png' title='' style=' '>")
                    ElseIf (Ptype = "Vv") Then
                        _message.AppendLine(" <img src='../Img/vvip.png' title='' style=' '>")
                    End If
                    ' A non-null INS_SLNO marks the bill as insured.
                    If (IsDBNull(_dr("INS_SLNO")) = False) Then
                        _message.AppendLine(" <img src='../Img/umbrella.png' title='Insured' style='float:left;'>")
                    End If
                    ' A marked diagnosis sets hdnMarked to 1 even when the search type cleared it.
                    ' A single marked row on the page therefore marks the whole result.
                    If (IsDBNull(_dr("ICD_MARKED")) = False) Then
                        If (_dr("ICD_MARKED") = "Y") Then
                            _message.AppendLine("<div id='imgOPICDMarked' class='DM' style='float:left !important;margin-left:2px;' title='Diagnosis Marked'>DM</div>")
                            hdnMarked.Value = 1
                        End If
                    End If
                    If (_dr("TOPUPBILL") = "Y") Then
                        _message.AppendLine("<div id='divTopup' class='TB' style='float:left !important;' title='Top Up Bill'>TB</div>")
                    End If
                    _message.AppendLine("</td>")

                    _message.AppendLine("</tr>")
                    srl = srl + 1
                Next
                ' The refresh button is shown only when at least one row was rendered.
                btnRefresh.Style.Item("display") = "normal"
            Else
                _message.AppendLine("<tr>")
                ' The padding after the message differs by stage: 10, 13 or 15 cells in all. Other
                ' Page values get an empty row.
                If (Request("Page") = "FirstReview") Then
                    _message.AppendLine("<td style='text-align:center;'>No Results Found..</td><td></td><td></td><td></td><td></td><td></td><td></td><td></td><td></td><td></td>")
                End If
                If (Request("Page") = "SecReview") Then
                    _message.AppendLine("<td style='text-align:center;'>No Results Found..</td><td></td><td></td><td></td><td></td><td></td><td></td><td></td><td></td><td></td><td></td><td></td><td></td>")
                End If
                If (Request("Page") = "Auditing") Then
                    _message.AppendLine("<td style='text-align:center;'>No Results Found..</td><td></td><td></td><td></td><td></td><td></td><td></td><td></td><td></td><td></td><td></td><td></td><td></td><td></td><td></td>")
                End If
                _message.AppendLine("</tr>")
                ' With no results, focus moves to the txtspe box and hdnNoResult is set to 1.
                ' hdnNoResult is reset to "" at the start of every load, so it reflects only the
                ' latest search.
                RunScript("$('#DoctorContentPlaceHolder_txtspe').focus();", False)
                hdnNoResult.Value = 1
            End If


            _message.AppendLine("</tbody>")
            _message.AppendLine("</table>")
            ' The whole table replaces the panel content in one assignment, and only on the
            ' success path.
            divItemSelection.InnerHtml = _message.ToString

            Status = True
        Catch ex As Exception
            ' Any exception is logged with the method name and raw URL, an error popup is
            ' registered, and False is returned. The panel keeps its previous content.
            _genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to load results');")
            Status = False
        End Try
        Return Status
    End Function
    ''' <summary>
    ''' Inpatient counterpart of the OP loader, using GetIPBills and GetIPRemarksEntry. It uses no
    ''' customer code, takes the bill number straight from hdn_billno, shows admit and discharge
    ''' dates, adds a DRG badge, and always reads the main (non-TPUP) review fields.
    ''' </summary>
    Private Function GetIPBillDetails() As Boolean
        Dim _DiagnoLinkBLL As New Cylaza.Mediware.CAS.Domain.DiagnoLinkBLL
        Dim _dtIPBillDetails As New DataTable
        Dim _dtRemarks As New DataTable
        Dim dt_remarksHead As New DataTable
        Dim _hospitalSettingsDto As New Cylaza.Mediware.CAS.Core.HospitalSettingsDto
        Dim _message As New StringBuilder
        Dim _SettingsBLL As New Cylaza.Mediware.CAS.Domain.SettingsBLL
        Dim _dr As DataRow
        Dim BillNo As String
        Dim PatientNo As String
        Dim TopUpBill As String
        Dim Status As Boolean
        Dim srl As Integer = 0
        hdnNoResult.Value = ""
        Dim Finalized As String = "N"
        BillNo = ""
        TopUpBill = ""
        PatientNo = ""
        Try
            _hospitalSettingsDto = _SettingsBLL.GetHospitalSettings()
            Dim d_datefrom As DateTime
            Dim d_datetill As DateTime
            ' Same date rules as the OP loader: a blank from-date becomes DateTime.MinValue and
            ' passes, while a blank to-date with a filled from-date fails the range check.
            If txtDateFrom.Value <> "" Then
                Dim blnfrom As Boolean = _genFun.ConvertToDate(txtDateFrom.Value.Trim(), d_datefrom, "dd/MM/yyyy")
                If blnfrom = False Then
                    RunScript("ShowError('Warning','Invalid from date');")
                    Status = False
                    Return Status
                End If
            End If
            If txtDateTo.Value <> "" Then
                Dim blnto As Boolean = _genFun.ConvertToDate(txtDateTo.Value.Trim(), d_datetill, "dd/MM/yyyy")
                If blnto = False Then
                    RunScript("ShowError('Warning','Invalid to date');")
                    Status = False
                    Return Status
                End If
            End If
            If (d_datefrom > d_datetill) Then
                RunScript("ShowError('Warning','To date is less than from date');")
                divItemSelection.InnerHtml = ""
                Status = False
                Return Status
            End If

            If (hdn_pt_no.Value <> "") Then
                Dim _PatientBLL As New Cylaza.Mediware.CAS.Domain.PatientBLL
                PatientNo = _PatientBLL.PatientNumberConvert(hdn_pt_no.Value.Trim())
            End If

            ' Only a ticked box sends "Y"; otherwise TopUpBill stays "".
            If chkzerobills.Checked = True Then
                TopUpBill = "Y"
            End If

            If (hdnLoadFromViewState.Value <> "Y") Then
                hdnSelectedPage.Value = "1"
            End If
            ' hdn_billno is passed as it stands, empty or not, and then cleared along with the
            ' patient filter.
            _dtIPBillDetails = _DiagnoLinkBLL.GetIPBills(d_datefrom, d_datetill, hdnTPAScheme.Value, hdnInsurance.Value, rdoSearchType.SelectedValue, Finalized, hdn_billno.Value, PatientNo, TopUpBill, hdnspe.Value, hdndctr.Value)
            hdnLoadFromViewState.Value = "N"
            hdn_billno.Value = ""
            hdn_pt_no.Value = ""
            ' Same quote-doubled local filters as the OP loader, applied one after the other.
            If (hdnTPAScheme.Value <> Nothing) Then
                _dtIPBillDetails.DefaultView.RowFilter = "TP_CODE='" + hdnTPAScheme.Value.Replace("'", "''") + "' "
                _dtIPBillDetails = _dtIPBillDetails.DefaultView.ToTable
            End If
            If (hdnInsurance.Value <> Nothing) Then
                _dtIPBillDetails.DefaultView.RowFilter = "IN_CODE='" + hdnInsurance.Value.Replace("'", "''") + "' "
                _dtIPBillDetails = _dtIPBillDetails.DefaultView.ToTable
            End If
            ' IP remarks are fetched for the date range only and later matched per row on
            ' Dmc_slno.
            dt_remarksHead = _DiagnoLinkBLL.GetIPRemarksEntry("", d_datefrom, d_datetill, "")
            If (Request("Page") = "FirstReview") Then
                ' Same stage rules as the OP loader, with normal and top-up bills in separate OR
                ' groups.
                _dtIPBillDetails.DefaultView.RowFilter = "TOPUPBILL='N' AND FIRSTREVIEWDT IS NULL AND SECREVIEWDT IS NULL AND AUDITS = 'N' AND FIRSTREVIEWUSER IS NULL AND SECREVIEWUSER IS NULL  " & _
                                                     " or TOPUPBILL='Y' AND TPUPFIRSTREVIEWDT IS NULL AND TPUPSECREVIEWDT IS NULL AND TPUPAUDITS = 'N' AND TPUPFIRSTREVIEWUSCODE IS NULL AND TPUPSECREVIEWUSCODE IS NULL  "
                _dtIPBillDetails = _dtIPBillDetails.DefaultView.ToTable
            End If
            If ((Request("Page")) = "SecReview") Then
                _dtIPBillDetails.DefaultView.RowFilter = "TOPUPBILL='N' AND FIRSTREVIEWDT IS NOT NULL AND SECREVIEWDT IS NULL AND AUDITS = 'N' AND FIRSTREVIEWUSER IS NOT NULL AND SECREVIEWUSER IS NULL " & _
                                                     " or TOPUPBILL='Y' AND TPUPFIRSTREVIEWDT IS NOT NULL AND TPUPSECREVIEWDT IS NULL AND TPUPAUDITS = 'N' AND TPUPFIRSTREVIEWUSCODE IS NOT NULL AND TPUPSECREVIEWUSCODE IS NULL "

                _dtIPBillDetails = _dtIPBillDetails.DefaultView.ToTable
                If (_dtIPBillDetails.Rows.Count > 0) Then
                    RunScript("$('#DoctorContentPlaceHolder_btnconfirm').css('display','block');", False)
                    RunScript("$('#DoctorContentPlaceHolder_btnconfirm').css('display','block');", True)
                    RunScript("$('#DoctorContentPlaceHolder_btnconfirm').val('Confirm 2nd review');", True)
                    RunScript("$('#DoctorContentPlaceHolder_btnconfirm').attr('title','Confirm 2nd review');", True)
                End If
            End If
            If ((Request("Page")) = "Auditing") Then
                _dtIPBillDetails.DefaultView.RowFilter = "TOPUPBILL='N' AND FIRSTREVIEWDT IS NOT NULL AND SECREVIEWDT IS NOT NULL AND AUDITS = 'N' AND FIRSTREVIEWUSER IS NOT NULL AND SECREVIEWUSER IS NOT NULL" & _
                                                         " or TOPUPBILL='Y' AND TPUPFIRSTREVIEWDT IS NOT NULL AND TPUPSECREVIEWDT IS NOT NULL AND TPUPAUDITS = 'N' AND TPUPFIRSTREVIEWUSCODE IS NOT NULL AND TPUPSECREVIEWUSCODE IS NOT NULL"
                _dtIPBillDetails = _dtIPBillDetails.DefaultView.ToTable
                If (_dtIPBillDetails.Rows.Count > 0) Then
                    RunScript("$('#DoctorContentPlaceHolder_btnAudit').css('display','block');", False)
                    RunScript("$('#DoctorContentPlaceHolder_btnAudit').css('display','block');", True)
                End If
            End If
            ' Added last for the same reason as in the OP loader: each ToTable call produced a new
            ' table.
            _dtIPBillDetails.Columns.Add("SerialNo")

            ' -----------------------Bill Search Text-------------------'
            _message.AppendLine("<div style='background-color: rgb(188, 190, 190);border-bottom: 2px solid white;width:100%;margin-top: 0px; height: 25px'><label id='lblbill' style='margin-left: 876px;color: black;font-weight: bold;'>Bill # : </label><input id='txtsearch' type='text' pasteable runat='server'/><label style='color: black;font-weight: bold;'>Patient ID : </label><input id='txtpatnosearch' type='text' pasteable /><img src='../img/SearchSmall.png' style='width:20px;position: absolute;cursor: pointer;' id='imgsearch'/></div>")

            ' -----------------------Table Heading-------------------'
            _message.AppendLine("<table id='tblIPBills' width='100%' border='0' cellspacing='0' cellpadding='4' class='CommonTable dataTable'>")


            ' -----------------------Table Head-------------------'
            _message.AppendLine("<thead>")
            _message.AppendLine("<tr>")
            _message.AppendLine("<th style='width:2%' align='left'>Sl#</th> ")
            _message.AppendLine("<th style='width:3%;display:none' align='left'></th>")
            _message.AppendLine("<th style='width:5%' align='left'>Admit Date</th>")
            _message.AppendLine("<th style='width:5%' align='left'>Disch Date</th>")
            _message.AppendLine("<th style='width:4%' align='left'>Bill #</th>")
            _message.AppendLine("<th style='width:7%' align='left'>Doctor</th>")
            _message.AppendLine("<th style='display:none' align='left'></th>")
            _message.AppendLine("<th style='width:7%' align='left'>Patient ID</th>")
            _message.AppendLine("<th style='display:none' align='left'></th>")
            _message.AppendLine("<th style='width:5%;display:none' align='left'>Sal.</th>")

            _message.AppendLine("<th style='width:10%' align='left'>Patient Name</th>")
            _message.AppendLine("<th style='width:5%;display:none' align='left'>Gender</th>")
            _message.AppendLine("<th style='width:8%' align='left'>Age/Gender</th>")
            ' The Remarks header is used only for Page values IPDiagnoses, IPProcedure or "IP
            ' Treatment". Other pages get the ICD header plus a hidden one.
            If (Request("Page") = "IPDiagnoses" Or Request("Page") = "IPProcedure" Or Request("Page") = "IP Treatment") Then
                _message.AppendLine("<th style='width:20%' align='left'>Remarks</th>")
            Else
                _message.AppendLine("<th style='width:5%' align='left'>ICD</th>")
                _message.AppendLine("<th style='width:2%;display:none' align='left'></th>")
            End If
            _message.AppendLine("<th style='display:none'></th>")
            _message.AppendLine("<th style='display:none'></th>")
            _message.AppendLine("<th style='display:none'></th>")
            _message.AppendLine("<th style='display:none'></th>")
            _message.AppendLine("<th style='display:none'></th>")

            If ((Request("Page")) = "SecReview") Then
                _message.AppendLine("<th style='width:5%'>1st Date</th>")
                _message.AppendLine("<th style='width:4%'>1st User</th>")
            End If
            If ((Request("Page")) = "Auditing") Then
                _message.AppendLine("<th style='width:5%'>1st Date</th>")
                _message.AppendLine("<th style='width:4%'>1st User</th>")
                _message.AppendLine("<th style='width:5%'>2nd Date</th>")
                _message.AppendLine("<th style='width:4%'>2nd User</th>")
            End If
            If ((Request("Page")) = "Auditing" Or (Request("Page")) = "SecReview") Then
                _message.AppendLine("<th style='width:5%'><input type='checkbox' id='chkIpAuditAll' ></input>&nbsp;Select</th>")
            End If
            _message.AppendLine("<th style='width:5%;min-width:100px;'>Info</th>")
            _message.AppendLine("</tr>")
            _message.AppendLine("</thead>")
            _message.AppendLine("<tbody>")

            If (_dtIPBillDetails.Rows.Count > 0) Then
                ' The same status 'S' removal and empty-set guard as the OP loader, since
                ' CopyToDataTable throws when nothing is selected.
                If (_dtIPBillDetails.Select("status<>'S'").Count > 0) Then
                    _dtIPBillDetails = _dtIPBillDetails.Select("status<>'S'").CopyToDataTable
                Else
                    _dtIPBillDetails = New DataTable
                End If
            End If
            If (_dtIPBillDetails.Rows.Count > 0) Then
                ' Paging matches the OP loader: for example, 30 bills with size 25 give 2 pages,
                ' and page 2 starts its serials at 26.
                Dim size As Integer = Val(hdnPaginateSize.Value)
                If (size > _dtIPBillDetails.Rows.Count Or size < 1) Then
                    size = _dtIPBillDetails.Rows.Count
                End If

                hdnPageCount.Value = Math.Ceiling(_dtIPBillDetails.Rows.Count / size).ToString()
                If (Val(hdnSelectedPage.Value) > Val(hdnPageCount.Value)) Then hdnSelectedPage.Value = hdnPageCount.Value

                Dim _dtBillDetails As DataTable = (From row In _dtIPBillDetails Skip (Val(hdnSelectedPage.Value) - 1) * size Take size).CopyToDataTable
                _dtIPBillDetails.Clear()
                _dtIPBillDetails = _dtBillDetails
                srl = (Val(hdnSelectedPage.Value) * size - (size - 1))

                For Each _dr In _dtIPBillDetails.Rows
                    ' moduleNo, admitdate and DisDate are assigned to String without a DBNull
                    ' check. A null in any of them throws an InvalidCastException and sends the
                    ' whole load into the catch.
                    Dim MODULENO As String = _dr("moduleNo")
                    _dr("SerialNo") = srl
                    Dim admitdate As String = _dr("admitdate")
                    Dim DisDate As String = _dr("DisDate")
                    Dim sImageProfile As String = ""
                    Dim _strAge As String = ""
                    Dim icd As String = ""

                    If (IsDBNull(_dr("PATIENTPHOTO"))) Then
                        sImageProfile = "<img src='../img/nophoto.png' style='width:20px;' id='imgPatient'/>"
                    Else
                        sImageProfile = "<img src='" + _hospitalSettingsDto.WebImagePath + "/PatientPhoto/" & _dr("PATIENTPHOTO") & "' style='width:20px;vertical-align: bottom;' id='imgPatient'/>"
                    End If
                    ' Same age rule as the OP grid, using the ptn_yearage, ptn_monthage and
                    ' ptn_dayage columns.
                    If (IsDBNull(_dr("ptn_yearage")) = False AndAlso _dr("ptn_yearage") > 0) Then
                        _strAge = "<span style='color:orangered;'>" & _dr("ptn_yearage") & "</span>" & "Y "
                    End If
                    If (IsDBNull(_dr("ptn_monthage")) = False AndAlso _dr("ptn_monthage") > 0) Then
                        _strAge = _strAge & "<span style='color:orangered;'>" & _dr("ptn_monthage") & "</span>" & "M "
                    End If
                    If (IsDBNull(_dr("ptn_dayage")) = False AndAlso _dr("ptn_dayage") > 0) Then
                        _strAge = _strAge & "<span style='color:orangered;'>" & _dr("ptn_dayage") & "</span>" & "D"
                    End If
                    _message.AppendLine("<tr>")
                    _message.AppendLine("<td style='width:2%' class='content'>" & _dr("SerialNo") & "</td>")
                    _message.AppendLine("<input type='hidden' id='hdnIPAdmitDate' value='" & _dr("admitdate") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnIPDisDate' value='" & _dr("DisDate") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnIPBillNo' value='" & _dr("dm_no") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnIPDoctor' value='" & HttpUtility.HtmlEncode(_dr("Doc_Name")) & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnIPDoCode' value='" & _dr("DO_CODE") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnIPPatientNo' value='" & _dr("pt_no") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnIPSal' value='" & _dr("Sal") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnIPName' value='" & HttpUtility.HtmlEncode(_dr("ptc_ptname")) & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnIPGender' value='" & _dr("gender") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnIPAge' value='" & _dr("ptn_yearage") & "' />")

                    ' The ICD is looked up with the IP number in both of the first two arguments,
                    ' together with the patient and doctor codes.
                    icd = _DiagnoLinkBLL.GetDiagnosisIPOP("IP", _dr("ip_no"), _dr("ip_no"), _dr("pt_no"), _dr("DO_CODE"), "", "", "")

                    ' hdnIPICD is written only on the FirstReview and SecReview pages.
                    If ((Request("Page")) = "FirstReview" Or (Request("Page")) = "SecReview") Then
                        _message.AppendLine("<input type='hidden' id='hdnIPICD' value='" & _dr("ICD_MARKED") & "' />")
                    End If


                    ' Policy, card and claim numbers appear both here and again in hidden cells
                    ' later in the row.
                    _message.AppendLine("<input type='hidden' id='hdnPolicyNo' value='" & _dr("Ins_Policyno") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnCardNo' value='" & _dr("Cardno") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnClaimNo' value='" & _dr("ClaimNo") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnInsuranceDesc' value='" & _dr("InsuranceDesc") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnTPADesc' value='" & _dr("TPADesc") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnPolicyName' value='" & _dr("Policyname") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnPayerID' value='" & _dr("PayerID") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnReceiverID' value='" & _dr("ReceiverID") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnTopupbill' value='" & _dr("Topupbill") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnTopupbillInsslno' value='" & _dr("Ins_slno") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdnTPCode' value='" & _dr("TP_CODE") & "' />")
                    _message.AppendLine("<input type='hidden' id='hdndmno' value='" & _dr("dm_no") & "' />")

                    _message.AppendLine("<td style='width:3%;display:none'><img id='imgIPBillDetails' title='Invoice Details' src='../img/Billed.png' width='15px' height='15px'/></td>")

                    _message.AppendLine("<td style='width:5%' class='content'>" + admitdate + "</td>")

                    _message.AppendLine("<td style='width:5%' class='content'>" + DisDate + "</td>")

                    _message.AppendLine("<td style='width:4%;font-weight:bold;' class='contentval'>" & _dr("dm_no") & "</td>")

                    _message.AppendLine("<td style='width:7%;text-overflow: ellipsis;max-width: 150px;' class='content' title='Dr." & HttpUtility.HtmlEncode(_dr("Doc_Name")) & "'>Dr. " & HttpUtility.HtmlEncode(_dr("Doc_Name")) & "</td>")
                    _message.AppendLine("<td style='display:none'>" & _dr("DO_CODE") & "</td>")

                    _message.AppendLine("<td style='width:7%;font-weight:bold;' class='content'>" & _dr("pt_no") & "</td>")
                    _message.AppendLine("<td style='display:none'>" & _dr("ip_no") & "</td>")

                    ' A salutation of "." is blanked, both in the hidden cell and before the name.
                    _message.AppendLine("<td style='width:5%;display:none' class='content'>" & IIf(_dr("Sal") = ".", "", _dr("Sal")) & "</td>")
                    _message.AppendLine("<td style='width:10%;font-weight:bold;text-overflow: ellipsis;max-width: 150px;' class='contentval' title='" & HttpUtility.HtmlEncode(_dr("ptc_ptname")) & "'>" & sImageProfile + " " + IIf(_dr("Sal") = ".", "", _dr("Sal")) + " " + HttpUtility.HtmlEncode(_dr("ptc_ptname")))

                    _message.AppendLine("</td>")

                    _message.AppendLine("<td style='width:5%;display:none' class='content'>" & _dr("gender") & "</td>")

                    _message.AppendLine("<td style='width:8%' class='content'>" & _strAge + " " + "/" + " " + _dr("gender") & "</td>")
                    _message.AppendLine("<td style='width:5%;text-overflow: ellipsis;max-width: 150px;' class='content' title='" + icd + "'>" & icd & "</td>")
                    _message.AppendLine("<td style='width:2%;display:none'><img id='imgIPRemarksEntry' title='Remarks' src='../img/remarks.png' width='15px' height='15px'/></td>")
                    _message.AppendLine("<td style='display:none'>" & _dr("moduleNo") & "</td>")
                    _message.AppendLine("<td style='display:none'>" & _dr("ins_slno") & "</td>")
                    _message.AppendLine("<td style='display:none'>" & _dr("Ins_Policyno") & "</td>")
                    _message.AppendLine("<td style='display:none'>" & _dr("Cardno") & "</td>")
                    _message.AppendLine("<td style='display:none'>" & _dr("ClaimNo") & "</td>")


                    ' IP review dates and users always come from FIRSTREVIEWDT, SECREVIEWDT and
                    ' the main user columns, top-up bills included.
                    If ((Request("Page")) = "SecReview") Then
                        ' -------------------Target----1st reviewdate--------------'
                        'TopUpbill is availble just display topup remarks time
                        If (IsDBNull(_dr("FIRSTREVIEWDT")) = False) Then
                            Dim Date1stReviewDate As Date = _dr("FIRSTREVIEWDT")
                            _message.AppendLine("<td style='width:8%' class='content'>" + Date1stReviewDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "</td>")
                        Else
                            _message.AppendLine("<td style='width:8%' class='content'></td>")
                        End If
                        _message.AppendLine("<td style='width:4%;padding-left:5px;' class='content'>" & _dr("FIRSTREVIEWUSER") & "</td>")
                    End If

                    If ((Request("Page")) = "Auditing") Then
                        ' -------------------Target----1st reviewdate--------------'
                        'TopUpbill is availble just display topup remarks time
                        If (IsDBNull(_dr("FIRSTREVIEWDT")) = False) Then
                            Dim Date1stReviewDate As Date = _dr("FIRSTREVIEWDT")
                            _message.AppendLine("<td style='width:5%' class='content'>" + Date1stReviewDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "</td>")
                        Else
                            _message.AppendLine("<td style='width:5%' class='content'></td>")
                        End If
                        _message.AppendLine("<td style='width:4%' class='content'>" & _dr("FIRSTREVIEWUSER") & "</td>")
                        ' -------------------Target----2st reviewdate--------------'
                        'TopUpbill is availble just display topup remarks time
                        If (IsDBNull(_dr("SECREVIEWDT")) = False) Then
                            Dim Date2ndReviewDate As Date = _dr("SECREVIEWDT")
                            _message.AppendLine("<td style='width:5%' class='content'>" + Date2ndReviewDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "</td>")
                        Else
                            _message.AppendLine("<td style='width:5%' class='content'></td>")
                        End If
                        _message.AppendLine("<td style='width:4%' class='content'>" & _dr("SECREVIEWUSER") & "</td>")
                    End If
                    ' -------------------Target----Audit--------------'
                    If ((Request("Page")) = "Auditing" Or (Request("Page")) = "SecReview") Then
                        ' Pre-ticked when AUDITS is not "N". The checkbox carries module number,
                        ' ICD and top-up flag but no module name, which fits SaveReview's IP
                        ' branch sending "" as module.
                        If (_dr("AUDITS") = "N") Then
                            _message.AppendLine("<td style='width:5%' class='content'><input type='checkbox' id='chkAudit' data-slno=" & _dr("moduleNo") & " data-icd='" & icd & "' data-topup=" & _dr("Topupbill") & " ></input></td>")
                        Else
                            _message.AppendLine("<td style='width:5%' class='content'><input type='checkbox' id='chkAudit' data-slno=" & _dr("moduleNo") & " data-icd='" & icd & "' data-topup=" & _dr("Topupbill") & "  checked ></input></td>")
                        End If
                    End If


                    _message.AppendLine("<td style='width:7%'>")

                    Dim dt_remarksDetails_Lab As New DataTable
                    Dim dt_remarksDetails_Rad As New DataTable
                    Dim dt_remarksDetails_Pro As New DataTable
                    Dim dt_remarksDetails_Tre As New DataTable
                    Dim dt_remarksDetails_Drg As New DataTable
                    If (dt_remarksHead.Rows.Count > 0) Then
                        ' Remarks are matched on Dmc_slno alone. The extra D badge requires both
                        ' DrgProc 'Y' and encounter 'Y'.
                        dt_remarksHead.DefaultView.RowFilter = "Dmc_slno='" + MODULENO + "'"
                        _dtRemarks = dt_remarksHead.DefaultView.ToTable

                        If (_dtRemarks.Rows.Count > 0) Then
                            _dtRemarks.DefaultView.RowFilter = "Dmc_slno='" + MODULENO + "' and ProcType='LAB' "
                            dt_remarksDetails_Lab = _dtRemarks.DefaultView.ToTable
                            If (dt_remarksDetails_Lab.Rows.Count > 0) Then
                                _message.AppendLine("<div class='LgLab' title='Lab' style='float:left; width:6px'>L</div>")
                            End If
                            _dtRemarks.DefaultView.RowFilter = "Dmc_slno='" + MODULENO + "' and ProcType='RADIOLOGY' "
                            dt_remarksDetails_Rad = _dtRemarks.DefaultView.ToTable
                            If (dt_remarksDetails_Rad.Rows.Count > 0) Then
                                _message.AppendLine("<div class='LgRadiology' title='Radiology' style='float:left; width:6px'>R</div>")
                            End If
                            _dtRemarks.DefaultView.RowFilter = "Dmc_slno='" + MODULENO + "' and ProcType='PROCEDURE' "
                            dt_remarksDetails_Pro = _dtRemarks.DefaultView.ToTable
                            If (dt_remarksDetails_Pro.Rows.Count > 0) Then
                                _message.AppendLine("<div class='LgProcedure' title='Procedure' style='float:left; width:6px'>P</div>")
                            End If
                            _dtRemarks.DefaultView.RowFilter = "Dmc_slno='" + MODULENO + "' and ProcType='TREATMENT' "
                            dt_remarksDetails_Tre = _dtRemarks.DefaultView.ToTable
                            If (dt_remarksDetails_Tre.Rows.Count > 0) Then
                                _message.AppendLine("<div class='LgTreatment' title='Treatment' style='float:left; width:6px'>T</div>")
                            End If
                            _dtRemarks.DefaultView.RowFilter = "Dmc_slno='" + MODULENO + "' and DrgProc='Y' and encounter='Y' "
                            dt_remarksDetails_Drg = _dtRemarks.DefaultView.ToTable
                            If (dt_remarksDetails_Drg.Rows.Count > 0) Then
                                _message.AppendLine("<div class='LgDrg'  title='Diagnosis Related Group' style='float:left; width:6px'>D</div>")
                            End If
                        End If
                    End If
                    ' IP patient types are compared with "Vip" and "Vvip", unlike the OP grid's
                    ' two-letter codes.
                    Dim Ptype As Object = IIf(IsDBNull(_dr("ptype")) = True, "", _dr("ptype"))
                    If (Ptype = "Vip") Then
                        _message.AppendLine("<img id='imgPattype' style='display:normal' width='20px' src='../Img/vip.png'/>")
                    ElseIf (Ptype = "Vvip") Then
                        _message.AppendLine("<img id='imgPattype' style='display:normal' width='20px' src='../Img/vvip.png'/>")
                    End If
                    If (IsDBNull(_dr("INS_SLNO")) = False) Then
                        _message.AppendLine(" <img src='../Img/umbrella.png' title='Insured' style='float:left;'>")
                    End If
                    ' As in the OP grid, one marked row sets hdnMarked to 1 regardless of the
                    ' search type.
                    If (IsDBNull(_dr("ICD_MARKED")) = False) Then
                        If (_dr("ICD_MARKED") = "Y") Then
                            _message.AppendLine("<div id='imgOPICDMarked' class='DM' style='float:left !important;margin-left: 2px;' title='Diagnosis Marked'>DM</div>")
                            hdnMarked.Value = 1
                        End If
                    End If
                    If (_dr("TOPUPBILL") = "Y") Then
                        _message.AppendLine("<div id='divTopup' class='TB' style='float:left !important;' title='Top Up Bill'>TB</div>")
                    End If
                    _message.AppendLine("</td>")

                    _message.AppendLine("</tr>")
                    srl = srl + 1
                Next
                btnRefresh.Style.Item("display") = "normal"
            Else
                _message.AppendLine("<tr>")
                ' A single cell spanning 13 columns, whatever the stage.
                _message.AppendLine("<td colspan='13' style='text-align:center;'>No Results Found..</td>")
                _message.AppendLine("</tr>")
                hdnNoResult.Value = 1
            End If


            _message.AppendLine("</tbody>")
            _message.AppendLine("</table>")
            divItemSelection.InnerHtml = _message.ToString

            Status = True
        Catch ex As Exception

            ' Unlike the OP loader, Status is not set here; it keeps its default False, so the
            ' return value is the same.
            _genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            RunScript("ShowError('Error','Failed to load results');")
        End Try
        Return Status
    End Function
    ''' <summary>
    ''' Registers a client script block for this response. With addScriptTag True the script is
    ''' wrapped in a jQuery document-ready handler. The final True passed to the registration always
    ''' adds the script tags.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        If addScriptTag = True Then
            Script = "$(document).ready(function() {   " + Script + "});"
        End If

        ' ScriptManager ignores a second block with the same type and key. The key therefore joins
        ' a seconds-resolution timestamp with a number from Rnd, so calls within the same second
        ' get different keys.
        System.Web.UI.ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), System.DateTime.Now.ToString("yyyyMMddHHmmss") + CStr(Rnd(1500)), Script, True)
    End Sub
    ''' <summary>
    ''' The radio change handlers only re-hide controls and reset hdnMarked. They load no data, so
    ''' the grid changes only on the next search or refresh.
    ''' </summary>
    Protected Sub rdoOPBills_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoOPBills.CheckedChanged
        RunScript("$('.OptOuterButton').hide();", False)
        RunScript("$('#btnShow,#Span1,#Span2,#Span3').hide();", False)
        RunScript("$('#cmbStatus,#cmbStatusSub,#txtFDate,#txtTDate').hide();", False)
        If (rdoSearchType.SelectedValue = "Pending") Then
            hdnMarked.Value = ""
        ElseIf (rdoSearchType.SelectedValue = "Marked") Then
            hdnMarked.Value = 1
        ElseIf (rdoSearchType.SelectedValue = "All") Then
            hdnMarked.Value = ""
        End If
    End Sub
    Protected Sub rdoIPBills_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoIPBills.CheckedChanged
        RunScript("$('.OptOuterButton').hide();", False)
        RunScript("$('#btnShow,#Span1,#Span2,#Span3').hide();", False)
        RunScript("$('#cmbStatus,#cmbStatusSub,#txtFDate,#txtTDate').hide();", False)
        If (rdoSearchType.SelectedValue = "Pending") Then
            hdnMarked.Value = ""
        ElseIf (rdoSearchType.SelectedValue = "Marked") Then
            hdnMarked.Value = 1
        ElseIf (rdoSearchType.SelectedValue = "All") Then
            hdnMarked.Value = ""
        End If
    End Sub

    ''' <summary>
    ''' Same steps as the hidden search button, but it ends by calling the client Blink() instead of
    ''' focusing the search box.
    ''' </summary>
    Protected Sub btnSearch_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSearch.ServerClick

        If (rdoSearchType.SelectedValue = "Pending") Then
            hdnMarked.Value = ""
        ElseIf (rdoSearchType.SelectedValue = "Marked") Then
            hdnMarked.Value = 1
        ElseIf (rdoSearchType.SelectedValue = "All") Then
            hdnMarked.Value = ""
        End If

        If (rdoIPBills.Checked = True) Then
            GetIPBillDetails()
        Else
            GetOPBillDetails()
        End If

        RunScript("$('.OptOuterButton').hide();", False)
        RunScript("$('#btnShow,#Span1,#Span2,#Span3').hide();", False)

        RunScript("$('#cmbStatus,#cmbStatusSub,#txtFDate,#txtTDate').hide();", False)
        RunScript("Blink();", False)
    End Sub
    Protected Sub rdoPBills_CheckedChanged(sender As Object, e As EventArgs) Handles rdoPBills.CheckedChanged
        RunScript("$('.OptOuterButton').hide();", False)
        RunScript("$('#btnShow,#Span1,#Span2,#Span3').hide();", False)
        RunScript("$('#cmbStatus,#cmbStatusSub,#txtFDate,#txtTDate').hide();", False)
        If (rdoSearchType.SelectedValue = "Pending") Then
            hdnMarked.Value = ""
        ElseIf (rdoSearchType.SelectedValue = "Marked") Then
            hdnMarked.Value = 1
        ElseIf (rdoSearchType.SelectedValue = "All") Then
            hdnMarked.Value = ""
        End If
    End Sub
    ''' <summary>
    ''' Refresh leaves hdnMarked as it is and reloads with the current filters. If no mode radio is
    ''' checked, nothing is loaded.
    ''' </summary>
    Protected Sub btnRefresh_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        If (rdoIPBills.Checked = True) Then
            GetIPBillDetails()
        ElseIf (rdoOPBills.Checked = True Or rdoPBills.Checked = True) Then
            GetOPBillDetails()
        End If
    End Sub

    ''' <summary>
    ''' Confirms one bill's review from the request values Module, Slno, Page and OPIP, plus
    ''' TopUpBill from the query string. For SecReview it first requires a diagnosis, checked
    ''' differently for OP and IP bills. Any miss shows a warning and exits before saving.
    ''' </summary>
    Private Sub SaveConfirmReview()
        Dim _DiagnoLinkBLL As New Cylaza.Mediware.CAS.Domain.DiagnoLinkBLL
        Dim _DiagnosisBLL As New Cylaza.Mediware.CAS.Domain.DiagnosisBLL
        Dim _DischargeDiagnosisBLL As New Cylaza.Mediware.CAS.Domain.DischargeDiagnosisBLL
        Dim dt_diagnosis As New DataTable
        Dim _OpConsultDto As New Cylaza.Mediware.CAS.Core.OpConsultDto
        Dim dt_Icdmarking As New DataTable
        Dim status As Integer = 0
        Try
            ' Request(...) searches the query string, form, cookies and server variables. A
            ' missing key gives Nothing and ToString throws, which the catch only logs.
            Dim ModuleName As String = Request("Module").ToString()
            Dim ModuleNo As String = Request("Slno").ToString()
            Dim Page As String = Request("Page").ToString()
            Dim OpIpStatus As String = Request("OPIP").ToString()
            status = 0
            If (Page = "SecReview") Then
                If OpIpStatus = "OP" Then
                    ' An OP bill without a visit number needs an ICD marking for its doctor code
                    ' and module number.
                    If (Request("VisitNo") = "") Then
                        dt_Icdmarking = _DiagnoLinkBLL.GetICDMarking(Request("DoCode"), Request("ModuleNo"))
                        If (dt_Icdmarking.Rows.Count <= 0) Then
                            RunScript("ShowError('Warning','Cannot confirm without an ICD marking');", True)
                            Exit Sub
                        End If
                    Else
                        ' Diagnoses are loaded for the patient with the OpnKey of a freshly
                        ' created OpConsultDto. They are then narrowed to the requested visit
                        ' serial, with quotes doubled for the filter.
                        dt_diagnosis = _DiagnosisBLL.LoadDiagnosis(Request("pt_no"), _OpConsultDto.OpnKey, "", "")
                        If (dt_diagnosis.Rows.Count > 0) Then
                            If (Request("VisitNo") <> "") Then
                                Dim val As String = Request("VisitNo")
                                dt_diagnosis.DefaultView.RowFilter = "VSC_SLNO='" + val.Replace("'", "''") + "'"
                                dt_diagnosis = dt_diagnosis.DefaultView.ToTable
                                If (dt_diagnosis.Rows.Count = 0) Then
                                    RunScript("ShowError('Warning','Cannot confirm without an ICD marking');", True)
                                    Exit Sub
                                End If
                            Else
                                RunScript("ShowError('Warning','Cannot confirm without an ICD marking');", True)
                                Exit Sub
                            End If
                        Else
                            RunScript("ShowError('Warning','Cannot confirm without an ICD marking');", True)
                            Exit Sub
                        End If
                    End If
                ElseIf OpIpStatus = "IP" Then
                    ' The IP check loads discharge diagnoses by IP number, CallFrom value and
                    ' patient number; an empty result blocks confirmation.
                    dt_diagnosis = _DischargeDiagnosisBLL.LoadDiagnosis(Request("IpNo"), Request("CallFrom"), Request("pt_no"), 0L)
                    If (dt_diagnosis.Rows.Count = 0) Then
                        RunScript("ShowError('Warning','Cannot confirm without an ICD marking');", True)
                        Exit Sub
                    End If
                End If

            End If
            ' The top-up flag comes only from the query string. A missing or empty value means
            ' "N".
            Dim topup As String = Request.QueryString("TopUpBill")
            If IsNothing(topup) Or topup = "" Then
                topup = "N"
            End If
            ' hdnuscode is seeded in Page_Load on the first load. An empty value redirects to
            ' login before any save.
            If (hdnuscode.Value = "") Then
                Dim urlLogout = System.Web.HttpContext.Current.Request.Url.AbsoluteUri.Replace(System.Web.HttpContext.Current.Request.Url.PathAndQuery, "") + System.Web.HttpContext.Current.Request.ApplicationPath + "/Login.aspx?Logout=1"
                System.Web.HttpContext.Current.Response.Redirect(urlLogout)
            End If
            ' status becomes 1 only when the save returns True. Failed saves, early exits and
            ' exceptions all leave it at 0.
            Dim blnSaved As Boolean = _DiagnoLinkBLL.SaveConfirmReview(ModuleName, ModuleNo, Page, OpIpStatus, topup, hdnuscode.Value)
            If blnSaved = True Then
                status = 1
            End If

        Catch ex As Exception
            _genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
End Class
