<%@ Control Language="C#" Inherits="samm_controles.controles_general_popup" %>
<%@ Register TagPrefix="cc" Namespace="controles" Assembly="sammweb" %>
<asp:Panel ID="pnl_popup" runat="server" Visible="false" style="position:fixed;top:60px;left:15%;width:70%;max-height:80%;overflow:auto;z-index:100;background:#FFF;border:1px solid #888;padding:6px;box-shadow:0 0 12px #888">
  <div style="overflow:hidden;margin-bottom:6px"><b><asp:Label ID="lbl_titulo" runat="server" /></b><cc:BotonImagen ID="bti_cerrar" runat="server" a_str_imagen="cerrar" CausesValidation="false" style="float:right" /></div>
  <asp:PlaceHolder ID="plh_control" runat="server" />
</asp:Panel>
