<%@ Page Title="" Language="VB" MasterPageFile="~/Insurance/InsHome.master" AutoEventWireup="false" CodeBehind="DiagnoLinker.aspx.vb" Inherits="Insurance_DiagnoLinker" EnableEventValidation="false" %>

<asp:Content ID="Content1" ContentPlaceHolderID="Masterhead" runat="Server">

    <script>

        $(function () {
            if (location.href.toLowerCase().indexOf('secreview') > 0) {
                $(".HidAudit").hide();
            }

            if ('<%= HttpUtility.JavaScriptStringEncode(Request("Page")) %>' != "") {
                $("a", "#DivTopMenu").removeClass("SelectedMenu");

                if ('<%= HttpUtility.JavaScriptStringEncode(Request("Page")) %>' == "SecReview") {
                    $("#SecondReview").addClass("SelectedMenu");
                }
                else if ('<%= HttpUtility.JavaScriptStringEncode(Request("Page")) %>' == "Auditing") {
                    $("#Auditing").addClass("SelectedMenu");
                }
            }


        });
    </script>
</asp:Content>
<asp:Content ID="Content2" ContentPlaceHolderID="DoctorContentPlaceHolder" runat="Server">

    <div id="divconfirmation" runat="server" title="Confirmation" style="width: 20%; text-align: center; padding-top: 3%; padding-bottom: 2%; font-size: 12px; font-weight: bold; display: none; z-index: 1005">
    </div>

    <asp:UpdateProgress ID="updateProgress1" runat="server">
        <ProgressTemplate>
            <div class="divLoadStatus" style="top: 40px">
                Working...Please Wait...
            </div>
        </ProgressTemplate>
    </asp:UpdateProgress>

    <div id="SummaryDiv" style="padding: 0px; height: 98%; border: none; width: auto; display: flex; box-sizing: border-box; margin-top: 4px;">

        <asp:UpdatePanel ID="UpdatePanel1" runat="server" style="width: 100%; box-sizing: border-box;">
            <ContentTemplate>
                <div id="MedTable" class="InnTable">
                    <span>
                        <input type="hidden" id="hdn_billno" runat="server" />
                        <input type="hidden" id="hdn_pt_no" runat="server" />
                        <input type="button" id="hdn_btn_search" runat="server" style="display: none" />
                    </span>
                    <table width="100%" border="0" cellspacing="0" cellpadding="2">
                        <tr>
                            <td style="width: 100%;">
                                <div id="AppSearch" runat="server" style="margin-top: 5px; width: 100%">
                                    <div style="padding: 2px 10px 2px 10px; text-align: right; vertical-align: middle; margin-top: 15px; margin-bottom: 15px;">
                                        <table style="float: left;">
                                            <tr>
                                                <td style="text-align: left; width: 350px">
                                                    <label for="" style="text-align: left; color: black">
                                                        Date From :
                                                    <input type="text" name="txtDateFrom" class="Mandatory" id="txtDateFrom" runat="server" placeholder="DD/MM/YYYY" style="width: 90%;" readonly="readonly" />
                                                    </label>
                                                </td>

                                                <td style="text-align: left; width: 315px">
                                                    <label for="" style="text-align: left; color: black">
                                                        Speciality:
                                                <input name="txtspe" type="text" id="txtspe" runat="server" style="width: 90%" />
                                                    <input type="hidden" id="hdnspe" runat="server" />
                                                    </label>
                                                </td>

                                                <td style="text-align: left; width: 350px">
                                                    <label for="" style="text-align: left; color: black">
                                                        TPA Scheme :
                                                               <input name="txtTPAScheme" type="text" id="txtTPAScheme" runat="server" style="width: 90%;" />
                                                    <input type="hidden" id="hdnTPAScheme" runat="server" />
                                                    <input type="hidden" id="hidTPASchemeVal" runat="server" />
                                                    </label>

                                                </td>

                                                <td style="text-align: left; width: 175px">
                                                    <asp:RadioButton ID="rdoOPBills" runat="server" GroupName="Filter" AutoPostBack="True" />
                                                    &nbsp;&nbsp;OP Bills
                                                </td>

                                                <td style="text-align: left; width: 125px">
                                                    <asp:RadioButton ID="rdoIPBills" runat="server" GroupName="Filter" AutoPostBack="True" />
                                                    &nbsp;&nbsp;IP Bills
                                                </td>

                                                <td style="text-align: left; width: 150px">
                                                    <asp:RadioButton ID="rdoPBills" runat="server" GroupName="Filter" AutoPostBack="True" />
                                                    &nbsp;&nbsp;Package
                                                </td>

                                                <td style="text-align: right;">
                                                    <button type="button" id="btnXML" runat="server" visible="false" class="NewButton" style="width: 65px; margin-left: 10px; font-size: 14px; border-radius: 12px;">
                                                        XML</button>
                                                    <asp:ImageButton ID="btnRefresh" runat="server" ImageUrl="../img/Refresh.png" Style="cursor: pointer; top: 2px;" CssClass="NewButton" ToolTip="Refresh" />
                                                    <input type="button" id="btnSearch" runat="server" accesskey="R" value="Search[Alt+R]" class="NewButton" style="width: 100px; height: 30px;" />
                                                </td>

                                            </tr>

                                        </table>


                                    </div>
                                    <div style="padding: 2px 10px 2px 10px; text-align: right; vertical-align: middle; margin-top: 15px; margin-bottom: 15px;">


                                        <table style="float: left;">
                                            <tr>
                                                <td style="text-align: left; width: 350px">
                                                    <label for="" style="text-align: left; color: black">
                                                        Date To :
                                                    <input type="text" class="Mandatory" name="txtDateTo" id="txtDateTo" runat="server" placeholder="DD/MM/YYYY" style="width: 90%;" readonly="readonly" />
                                                    </label>
                                                </td>

                                                <td style="text-align: left; width: 320px">
                                                    <label for="" style="text-align: left; color: black">
                                                        Doctor :
                                                    <input name="txtdctr" type="text" id="txtdctr" runat="server" style="width: 90%" />
                                                    <input type="hidden" id="hdndctr" runat="server" />
                                                    </label>
                                                </td>

                                                <td style="text-align: left; width: 350px">
                                                    <label for="" style="text-align: left; color: black">
                                                        Insurance :
                                                    <input name="txtInsurance" type="text" id="txtInsurance" runat="server" style="width: 90%;" />
                                                    <input type="hidden" id="hdnInsurance" runat="server" />
                                                    <input type="hidden" id="hidInsuranceVal" runat="server" />
                                                    </label>
                                                </td>

                                            </tr>

                                        </table>

                                        <asp:RadioButtonList ID="rdoSearchType" runat="server" RepeatDirection="Horizontal" Style="background-color: rgba(0,0,0,0.3); font-weight: bold;">
                                            <asp:ListItem Text="Pending" Value="Pending" Style="color: white;"></asp:ListItem>
                                            <asp:ListItem Text="Marked" Value="Marked" Style="color: white; margin-left: 8px"></asp:ListItem>
                                            <asp:ListItem Text="All" Value="All" Selected="True" Style="color: white; margin-left: 8px"></asp:ListItem>
                                        </asp:RadioButtonList>
                                                    </div>
                                                    <div>
                                                        <asp:CheckBox ID="chkzerobills" runat="server" Text="" Style="float: left" Checked="True" />
                                        <label for="chkzerobills" title="Zero Bill Exclude">
                                            Zero Bill Exclude</label>
                                        <input type="button" id="btnClear" runat="server" accesskey="C" value="Clear[Alt+C]" class="NewButton" style="width: 100px; height: 30px;" />
                                    </div>
                                </div>
                            </td>
                        </tr>
                    </table>
                </div>
                <asp:UpdatePanel ID="UpdatePanelDiagno" runat="server" style="margin-left: 1px; box-sizing: border-box; position: absolute; width: 99.5%;">
                    <ContentTemplate>
                        <div id="divItemSelection" runat="server" class="LGBorder" style="margin-top: 0px; width: 100%; box-sizing: border-box;">
                        </div>
                        <input type="hidden" id="hdnMarked" runat="server" />
                        <input type="hidden" id="hdnNoResult" runat="server" />
                        <input type="hidden" id="hdnuscode" runat="server" />
                        <div id="DivPolicyDet" class="LGShadow" style="display: none;">
                        </div>

                    </ContentTemplate>
                    <Triggers>
                        <asp:AsyncPostBackTrigger ControlID="btnAudit" EventName="ServerClick" />
                        <asp:AsyncPostBackTrigger ControlID="btnSearch" EventName="ServerClick" />
                        <asp:AsyncPostBackTrigger ControlID="rdoOPBills" />
                        <asp:AsyncPostBackTrigger ControlID="rdoIPBills" />
                        <asp:AsyncPostBackTrigger ControlID="rdoPBills" />
                    </Triggers>
                </asp:UpdatePanel>
                <div>
                    <div style="height: 5%; margin-bottom: 0.8%">
                        <input type="button" id="btnAudit" runat="server" class="NewButton" style="width: 100px; margin-left: 10px; bottom: -2px; cursor: pointer; display: none;" title="Confirm Audit" value="Confirm Audit" />
                        <input type="button" id="btnconfirm" runat="server" class="NewButton" style="width: 140px; margin-left: 10px; font-size: 13px; cursor: pointer; display: none;" title="Confirm 2nd review" value="Confirm 2nd review" />
                        
                    </div>
                </div>


                <input type="hidden" id="hdnPaginateSize" runat="server" value="12" />
                <input type="hidden" id="hdnSelectedPage" runat="server" value="1" />
                <input type="hidden" id="hdnPageCount" runat="server" value="1" />
                <input type="hidden" id="hdnLoadFromViewState" runat="server" value="N" />
            </ContentTemplate>
        </asp:UpdatePanel>

    </div>
</asp:Content>
