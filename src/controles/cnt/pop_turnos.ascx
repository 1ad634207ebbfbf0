<%@ Control Language="C#" Inherits="samm_componentes.controles_cnt_pop_turnos" %>
<%@ Register TagPrefix="ajax" Namespace="AjaxControlToolkit" Assembly="sammweb" %>
<asp:Panel ID="pnl_turnos" runat="server" GroupingText="Horómetro por turno">
  <asp:GridView ID="grd_turnos" runat="server" AutoGenerateColumns="false" CellPadding="2">
    <Columns>
      <asp:BoundField DataField="turno" HeaderText="Turno" />
      <asp:TemplateField HeaderText="Hora"><ItemTemplate><asp:Label ID="lbl_horaInicio" runat="server" Text='<%# Eval("horaInicio") %>' /></ItemTemplate></asp:TemplateField>
      <asp:BoundField DataField="registrado" HeaderText="Registrado" />
      <asp:TemplateField HeaderText="Horómetro"><ItemTemplate><asp:TextBox ID="txt_horometro" runat="server" Columns="8" /><ajax:FilteredTextBoxExtender ID="ftb_horometro" runat="server" TargetControlID="txt_horometro" ValidChars=",." /></ItemTemplate></asp:TemplateField>
    </Columns>
  </asp:GridView>
  <asp:Label ID="lbl_mensaje" runat="server" ForeColor="Red" EnableViewState="false" />
</asp:Panel>
