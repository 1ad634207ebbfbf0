<%@ Control Language="C#" Inherits="samm_controles.controles_dis_pop_historicoEstatus" %>
<asp:GridView ID="grd_historico" runat="server" AutoGenerateColumns="false" EmptyDataText="Sin registros" CellPadding="3">
  <Columns>
    <asp:BoundField DataField="dis_estadoEvento_estadoEvento" HeaderText="Estatus" />
    <asp:BoundField DataField="fechaHoraRegistro_fh" HeaderText="Fecha" DataFormatString="{0:dd/MM/yyyy HH:mm}" />
    <asp:BoundField DataField="evento_estadoEvento" HeaderText="Observaciones" />
    <asp:BoundField DataField="afectaCliente" HeaderText="Afecta a" />
    <asp:BoundField DataField="cat_sistema_sistema" HeaderText="Sistema" />
  </Columns>
</asp:GridView>
