<%@ Page Language="C#" MasterPageFile="~/Site.master" Inherits="CSSD_CSSDSchedule" Title="CSSD Machine Schedule" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <link rel="stylesheet" href="CSSDSchedule.css" />
    <input type="hidden" id="txtSelectedDate" runat="server" ClientIDMode="Static" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server">
        <ContentTemplate>
            <asp:DataGrid ID="grdMachines" runat="server" AutoGenerateColumns="false" ShowHeader="false">
                <Columns>
                    <asp:TemplateColumn>
                        <ItemTemplate><label><input type="checkbox" class="chkMachine" value='<%# Eval("MachineCode") %>' /> <%# Eval("MachineName") %></label></ItemTemplate>
                    </asp:TemplateColumn>
                </Columns>
            </asp:DataGrid>
        </ContentTemplate>
    </asp:UpdatePanel>
    <input type="date" onchange="SetDate(this.value)" />
    <button type="button" onclick="ShowSchedule(0)">Show</button>
    <button type="button" onclick="MovePage(-1)">Previous</button>
    <button type="button" onclick="MovePage(1)">Next</button>
    <div id="divSchedule"></div>
    <script type="text/javascript">
        function SetDate(sValue) {
            var parts = sValue.split('-');
            document.getElementById('txtSelectedDate').value = sValue ? parts[2] + '/' + parts[1] + '/' + parts[0] : '';
        }
        function ShowSchedule(nPage) {
            var codes = [], boxes = document.querySelectorAll('.chkMachine:checked');
            for (var i = 0; i < boxes.length; i++) codes.push(boxes[i].value);
            PageMethods.FillMachineSchedule({ Date: document.getElementById('txtSelectedDate').value, Machines: codes.join(','), Page: String(nPage), DisplayCount: '7' },
                function (sHtml) { document.getElementById('divSchedule').innerHTML = sHtml; });
        }
        function MovePage(nStep) {
            var txtCurPage = document.getElementById('txtCurPage'), nPage;
            if (!txtCurPage) return;
            nPage = Number(txtCurPage.value) + nStep;
            if (nPage >= 0 && nPage <= Number(document.getElementById('txtPageCount').value)) ShowSchedule(nPage);
        }
    </script>
</asp:Content>
