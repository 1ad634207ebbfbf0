<%@ Control Language="C#" Inherits="samm_controles.controles_general_busquedaAvanzadaMultiple" %>
<asp:ListBox ID="lst_resultado" runat="server" SelectionMode="Multiple" Rows="6" />
