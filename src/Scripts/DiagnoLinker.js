// Client script of the bill review page (Insurance/DiagnoLinker.aspx). Handlers are delegated from the document,
// so that they still work after each UpdatePanel refresh.
(function () {
    var prefix = '#DoctorContentPlaceHolder_';

    function billKind() {
        if ($(prefix + 'rdoIPBills').is(':checked')) return 'IP';
        if ($(prefix + 'rdoPBills').is(':checked')) return 'PBL';
        return 'OP';
    }

    // Confirm 2nd review / Confirm Audit: sends the ticked bills to the page's WebMethod, then searches again.
    function confirmBills(button, method) {
        var paramData = { OPIP: billKind(), slno: '', module: '', topup: '', icd: '' };
        $("input[id='chkAudit']:checked").each(function () {
            paramData.slno += $(this).attr('data-slno') + '~';
            paramData.module += ($(this).attr('data-name') || '') + '~';
            paramData.topup += $(this).attr('data-topup') + '~';
            paramData.icd += ($(this).attr('data-icd') || '') + '~';
        });
        if (paramData.slno === '') return;
        $.ajax({
            type: 'POST',
            url: 'DiagnoLinker.aspx/' + method,
            contentType: 'application/json; charset=utf-8',
            dataType: 'json',
            data: JSON.stringify({ paramData: paramData }),
            success: function (answer) {
                ShowError(button.title, answer.d);
                $(prefix + 'btnSearch').click();
            },
            error: function () {
                ShowError('Error', 'Could not save');
            }
        });
    }

    $(document).on('click', prefix + 'btnconfirm', function () { confirmBills(this, 'SaveReview'); });
    $(document).on('click', prefix + 'btnAudit', function () { confirmBills(this, 'SaveAudit'); });

    $(document).on('change', '#chkAuditAll, #chkIpAuditAll', function () {
        $("input[id='chkAudit']").prop('checked', this.checked);
    });

    // Find one bill by its bill no or the patient id.
    function findBill() {
        $(prefix + 'hdn_billno').val($.trim($('#txtsearch').val()));
        $(prefix + 'hdn_pt_no').val($.trim($('#txtpatnosearch').val()));
        $(prefix + 'hdn_btn_search').click();
    }

    $(document).on('click', '#imgsearch', findBill);
    $(document).on('keydown', '#txtsearch, #txtpatnosearch', function (e) {
        if (e.which === 13) {
            e.preventDefault();
            findBill();
        }
    });

    // What the user types in a filter box is the code that the search reads from its hidden field.
    var filters = { txtspe: 'hdnspe', txtdctr: 'hdndctr', txtTPAScheme: 'hdnTPAScheme', txtInsurance: 'hdnInsurance' };
    $.each(filters, function (box, hidden) {
        $(document).on('input change', prefix + box, function () {
            $(prefix + hidden).val($.trim($(this).val()));
        });
    });

    $(document).on('click', prefix + 'btnClear', function () {
        $.each(filters, function (box, hidden) {
            $(prefix + box).val('');
            $(prefix + hidden).val('');
        });
    });

    // Previous / next under a list of more than one page.
    function showPager() {
        var count = parseInt($(prefix + 'hdnPageCount').val(), 10);
        var page = parseInt($(prefix + 'hdnSelectedPage').val(), 10);
        $('#divPager').remove();
        if (!(count > 1) || $(prefix + 'hdnNoResult').val() === '1' || $(prefix + 'divItemSelection table').length === 0) return;
        $(prefix + 'divItemSelection').after('<div id="divPager" style="text-align: center; margin: 6px;">' +
            '<input type="button" id="btnPrevPage" value="&lt; Previous"' + (page <= 1 ? ' disabled="disabled"' : '') + ' />' +
            ' Page ' + page + ' of ' + count + ' ' +
            '<input type="button" id="btnNextPage" value="Next &gt;"' + (page >= count ? ' disabled="disabled"' : '') + ' /></div>');
    }

    function goToPage(step) {
        $(prefix + 'hdnSelectedPage').val(parseInt($(prefix + 'hdnSelectedPage').val(), 10) + step);
        $(prefix + 'hdnLoadFromViewState').val('Y');
        $(prefix + 'btnRefresh').click();
    }

    $(document).on('click', '#btnPrevPage', function () { goToPage(-1); });
    $(document).on('click', '#btnNextPage', function () { goToPage(1); });

    // A calendar on Date From and Date To, in the page's dd/MM/yyyy. Each refresh of UpdatePanel1 replaces both boxes.
    function attachDatePickers() {
        $(prefix + 'txtDateFrom, ' + prefix + 'txtDateTo').datepicker({ dateFormat: 'dd/mm/yy' });
    }

    function afterRefresh() {
        showPager();
        attachDatePickers();
    }

    $(function () {
        Sys.WebForms.PageRequestManager.getInstance().add_endRequest(afterRefresh);
        afterRefresh();
    });
})();
