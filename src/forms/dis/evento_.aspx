<%@ Page Language="C#" AutoEventWireup="false" Inherits="samm_web.forms_dis_evento" EnableEventValidation="false" %>
<%@ Register TagPrefix="samm" TagName="busquedaAvanzada" Src="~/controles/busquedaAvanzada.ascx" %>
<%@ Register TagPrefix="samm" TagName="busquedaAvanzadaMultiple" Src="~/controles/general/busquedaAvanzadaMultiple.ascx" %>
<%@ Register TagPrefix="samm" TagName="fechaAvanzada" Src="~/controles/general/fechaAvanzada.ascx" %>
<%@ Register TagPrefix="samm" TagName="calendario" Src="~/controles/general/calendario.ascx" %>
<%@ Register TagPrefix="samm" TagName="bocadillo" Src="~/controles/general/bocadillo.ascx" %>
<%@ Register TagPrefix="samm" TagName="popup" Src="~/controles/general/popup.ascx" %>
<%@ Register TagPrefix="samm" TagName="pop_turnos" Src="~/controles/cnt/pop_turnos.ascx" %>
<%@ Register TagPrefix="cc" Namespace="controles" Assembly="sammweb" %>
<%@ Register TagPrefix="ajax" Namespace="AjaxControlToolkit" Assembly="sammweb" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" />
<title>Eventos del equipo</title>
<style>.lbl{font-weight:normal}.lblobligatorio{font-weight:bold}.err{color:#c00}td{vertical-align:top;padding:2px 4px}</style>
</head>
<body>
<form id="aspnetForm" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:UpdatePanel ID="upd_pagina" runat="server"><ContentTemplate>
<samm:popup ID="pop" runat="server" />
<samm:popup ID="popInterno" runat="server" />
<samm:bocadillo ID="bocadillo1" runat="server" />
<asp:HiddenField ID="hdd_numCol" runat="server" />
<asp:HiddenField ID="hdd_horometro" runat="server" />
<h2><asp:Label ID="lbl_tituloPagina" runat="server" Text="Registro de eventos del equipo" /></h2>
<cc:BotonImagen ID="bti_nuevo_" runat="server" ImageUrl="~/imagenes/nuevo.png" AlternateText="Nuevo" ToolTip="Nuevo" CausesValidation="false" />
<cc:BotonImagen ID="bti_imprimir" runat="server" ImageUrl="~/imagenes/imprimir.png" AlternateText="Imprimir equipo" ToolTip="Imprimir equipo" CausesValidation="false" />
<table>
<tr><td><asp:Label ID="lbl_id_equipo" runat="server" CssClass="lblobligatorio" /></td>
<td><samm:busquedaAvanzada ID="bus_equipo" runat="server" a_str_tabla="equ_equipo" a_str_campo="equipo" a_bol_postBack="true" />
<asp:HyperLink ID="hyp_verEquipo" runat="server" Text="Ver equipo" Target="_blank" /></td>
<td rowspan="5"><asp:Panel ID="panel2" runat="server"><samm:calendario ID="cal_calendario" runat="server" /></asp:Panel></td></tr>
<tr><td><asp:Label ID="lbl_fecha" runat="server" CssClass="lbl" Text="Fecha" /></td>
<td><samm:fechaAvanzada ID="fec_fecha" runat="server" />
<cc:BotonImagen ID="bti_fecha" runat="server" ImageUrl="~/imagenes/buscar.png" AlternateText="Buscar" ToolTip="Buscar" CausesValidation="false" /></td></tr>
<tr><td><asp:Label ID="lbl_estadoAct" runat="server" CssClass="lbl" /></td><td><asp:Label ID="lbl_estadoActual" runat="server" /></td></tr>
<tr><td><asp:Label ID="lbl_horometroAnt" runat="server" CssClass="lbl" /></td><td><asp:Label ID="lbl_horometroAnterior" runat="server" /></td></tr>
<tr><td><asp:Label ID="lbl_horometroSig" runat="server" CssClass="lbl" /></td><td><asp:Label ID="lbl_horometroSiguiente" runat="server" /></td></tr>
</table>

<asp:Panel ID="pnl_eventosAbiertos" runat="server" Visible="false">
<asp:GridView ID="grd_eventosAbiertos" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:TemplateField><HeaderTemplate><asp:Label ID="lbl_cabeceraEventoAbierto" runat="server" /></HeaderTemplate>
<ItemTemplate><asp:Label ID="lbl_idEventoAbierto" runat="server" Text='<%# Eval("id") %>' /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="evento" HeaderText="Descripción" />
<asp:TemplateField><HeaderTemplate><asp:Label ID="lbl_horaInicioEventoAbierto" runat="server" /></HeaderTemplate>
<ItemTemplate><asp:Label ID="lbl_fechaInicioEventoAbierto" runat="server" Text='<%# Eval("fecha", "{0:dd/MM/yyyy HH:mm}") %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField><HeaderTemplate><asp:Label ID="lbl_horaEventoAbierto" runat="server" /></HeaderTemplate>
<ItemTemplate><samm:fechaAvanzada ID="fec_fechaHoraFinEventoAbierto" runat="server" a_str_prefijo="hh" ErrorMessage="Hora fin" ValidationGroup="abiertos" /></ItemTemplate></asp:TemplateField>
</Columns>
</asp:GridView>
<asp:Label ID="lbl_estadoEquipoEventosAbiertos" runat="server" CssClass="lblobligatorio" />
<samm:busquedaAvanzada ID="bus_estadoEquipoEventosAbiertos" runat="server" a_str_tabla="equ_estadoEquipo" a_str_campo="estadoEquipo" ValidationGroup="abiertos" />
<cc:BotonImagen ID="bti_guardarEventosAbiertos" runat="server" ImageUrl="~/imagenes/guardar.png" AlternateText="Cerrar eventos abiertos" ToolTip="Cerrar eventos abiertos" ValidationGroup="abiertos" />
<asp:ValidationSummary ID="vls_eventosAbiertos" runat="server" ValidationGroup="abiertos" HeaderText="Complete los campos obligatorios:" />
<asp:Label ID="lbl_mensajeEventoAbierto" runat="server" CssClass="err" />
</asp:Panel>

<samm:pop_turnos ID="pop_turnos1" runat="server" />

<asp:Panel ID="pnl_eventos" runat="server" Visible="false">
<asp:GridView ID="grd_evento" runat="server" AutoGenerateColumns="false" DataKeyNames="id" SelectedRowStyle-BackColor="#ffe9a8">
<Columns>
<asp:TemplateField HeaderText="N°"><ItemTemplate><asp:Label ID="lbl_id" runat="server" Text='<%# Eval("id") %>' /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="evento" HeaderText="Descripción" />
<asp:BoundField DataField="dis_motivoEvento_motivoEvento" HeaderText="Motivo" />
<asp:BoundField DataField="seg_usuario_nombre" HeaderText="Responsable" />
<asp:TemplateField HeaderText="Notas"><ItemTemplate><asp:Label ID="lbl_notas" runat="server" Text='<%# Eval("notas") %>' /></ItemTemplate></asp:TemplateField>
<asp:BoundField DataField="fechaHoraInicio_hh" DataFormatString="{0:dd/MM/yyyy HH:mm}" />
<asp:BoundField DataField="fechaHoraFin_hh" DataFormatString="{0:dd/MM/yyyy HH:mm}" />
<asp:BoundField DataField="equ_trazabilidad_horometro" HeaderText="Horómetro" />
<asp:TemplateField><ItemTemplate>&nbsp;<cc:BotonImagen ID="bti_eliminar" runat="server" ImageUrl="~/imagenes/eliminar.png" AlternateText="Eliminar" ToolTip="Eliminar" CommandName="Delete" CausesValidation="false" /></ItemTemplate></asp:TemplateField>
</Columns>
</asp:GridView>
<asp:LinkButton ID="bti_nuevo" runat="server" CausesValidation="false" />
</asp:Panel>

<asp:Panel ID="Pabnel1" runat="server" Visible="false">
<asp:CheckBox ID="chb_guardarEvento" runat="server" Checked="true" AutoPostBack="true" />
<cc:BotonImagen ID="bti_impresionFalla" runat="server" ImageUrl="~/imagenes/imprimir.png" AlternateText="Imprimir evento" ToolTip="Imprimir evento" CausesValidation="false" />
<table>
<tr><td><asp:Label ID="lbl_id_motivoEvento" runat="server" CssClass="lblobligatorio" /></td>
<td><samm:busquedaAvanzada ID="bus_motivoEvento" runat="server" a_str_tabla="dis_motivoEvento" a_str_campo="motivoEvento" ValidationGroup="evento" /></td></tr>
<tr><td>Descripción</td><td><asp:TextBox ID="txt_motivoEvento" runat="server" Width="300" /></td></tr>
<tr><td><asp:Label ID="lbl_falla" runat="server" CssClass="lbl" Visible="false" /></td>
<td><samm:busquedaAvanzada ID="bus_falla" runat="server" Visible="false" a_str_tabla="equ_falla" a_str_campo="falla" ValidationGroup="evento" /></td></tr>
<tr><td><asp:Label ID="lbl_causa" runat="server" CssClass="lbl" Visible="false" /></td>
<td><samm:busquedaAvanzada ID="bus_causaFalla" runat="server" Visible="false" a_str_tabla="equ_falla" a_str_campo="falla" ErrorMessage="Causa" ValidationGroup="evento" /></td></tr>
<tr><td><asp:Label ID="lbl_metodoDeteccion" runat="server" CssClass="lbl" Visible="false" /></td>
<td><samm:busquedaAvanzada ID="bus_metodoDeteccion" runat="server" Visible="false" a_str_tabla="dis_metodoDeteccion" a_str_campo="metodoDeteccion" ValidationGroup="evento" /></td></tr>
<tr><td><asp:Label ID="lbl_codigo" runat="server" CssClass="lbl" /></td><td><asp:TextBox ID="txt_codigo" runat="server" /></td></tr>
<tr><td><asp:Label ID="lbl_notas" runat="server" CssClass="lbl" /></td><td><asp:TextBox ID="txt_notas" runat="server" TextMode="MultiLine" Rows="2" Width="300" /></td></tr>
<tr><td><asp:Label ID="lbl_fechaHoraInicio_ff" runat="server" CssClass="lblobligatorio" /></td>
<td><samm:fechaAvanzada ID="fec_fechaHoraInicio_ff" runat="server" a_str_prefijo="hh" ErrorMessage="Hora de inicio" ValidationGroup="evento" /></td></tr>
<tr><td><asp:Label ID="lbl_duracion" runat="server" CssClass="lbl" /></td>
<td><asp:TextBox ID="txt_duracion_dia" runat="server" Width="30" /> <asp:Label ID="lbl_diaHora" runat="server" />
<samm:fechaAvanzada ID="fec_duracion" runat="server" a_str_prefijo="hh" ValidationGroup="evento" /> <asp:Label ID="lbl_totalHoras" runat="server" /></td></tr>
<tr><td><asp:Label ID="lbl_fechaHoraFin_ff" runat="server" CssClass="lbl" /></td>
<td><samm:fechaAvanzada ID="fec_fechaHoraFin_ff" runat="server" a_str_prefijo="fh" ValidationGroup="evento" /></td></tr>
<tr><td><asp:Label ID="lbl_fechaHoraEstimada_fh" runat="server" CssClass="lbl" /></td>
<td><samm:fechaAvanzada ID="fec_horaEstimada_fh" runat="server" a_str_prefijo="fh" ValidationGroup="evento" /></td></tr>
<tr><td><asp:Label ID="lbl_horometro" runat="server" CssClass="lblobligatorio" /></td>
<td><asp:TextBox ID="txt_horometro" runat="server" Width="100" />
<asp:RequiredFieldValidator ID="rfv_horometro" runat="server" ControlToValidate="txt_horometro" ValidationGroup="evento" ErrorMessage="Horómetro" Text="*" />
<ajax:FilteredTextBoxExtender ID="ftb_horometro" runat="server" TargetControlID="txt_horometro" /></td></tr>
<tr><td><asp:Label ID="lbl_id_usuario" runat="server" CssClass="lblobligatorio" /></td>
<td><samm:busquedaAvanzada ID="bus_usuario" runat="server" a_str_tabla="seg_usuario" a_str_campo="nombre" ValidationGroup="evento" /></td></tr>
<tr><td><asp:Label ID="lbl_estadoEquipo" runat="server" CssClass="lblobligatorio" /></td>
<td><samm:busquedaAvanzada ID="bus_estadoEquipo" runat="server" a_str_tabla="equ_estadoEquipo" a_str_campo="estadoEquipo" ValidationGroup="evento" /></td></tr>
<tr><td><asp:Label ID="lbl_ot" runat="server" CssClass="lbl" /></td>
<td><samm:busquedaAvanzada ID="bus_ot" runat="server" a_str_tabla="doc_documento_ot" a_str_campo="documento_ot" ValidationGroup="evento" />
<samm:busquedaAvanzadaMultiple ID="bus_actividades" runat="server" a_str_tabla="cat_catalogo" a_str_campo="catalogo" /></td></tr>
<tr><td><asp:Label ID="lbl_estadoEvento" runat="server" CssClass="lblobligatorio" /></td>
<td><samm:busquedaAvanzada ID="bus_estadoEvento" runat="server" a_str_tabla="dis_estadoEvento" a_str_campo="estadoEvento" ValidationGroup="evento" />
<samm:fechaAvanzada ID="fec_estadoEvento" runat="server" a_str_prefijo="fh" ErrorMessage="Fecha del estatus" ValidationGroup="evento" />
<cc:BotonImagen ID="bti_historicoEstatus" runat="server" ImageUrl="~/imagenes/historico.png" AlternateText="Histórico" OnClick="bti_historicoEstatus_Click" CausesValidation="false" /><br />
<asp:TextBox ID="txt_observacionesEstadoEvento" runat="server" TextMode="MultiLine" Rows="2" Width="300" ToolTip="Observaciones del estatus" /></td></tr>
<tr><td><asp:Label ID="lbl_tipoEvento" runat="server" CssClass="lblobligatorio" /></td>
<td><asp:RadioButtonList ID="rbl_tipoEvento" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow" />
<asp:RequiredFieldValidator ID="rfv_tipoEvento" runat="server" ControlToValidate="rbl_tipoEvento" ValidationGroup="evento" ErrorMessage="Tipo de evento" Text="*" /></td></tr>
<tr><td><asp:Label ID="lbl_afecta" runat="server" CssClass="lblobligatorio" /></td>
<td><asp:RadioButtonList ID="rbl_afectaCliente" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow" />
<asp:RequiredFieldValidator ID="rfv_afectaCliente" runat="server" ControlToValidate="rbl_afectaCliente" ValidationGroup="evento" ErrorMessage="Afecta a" Text="*" /></td></tr>
<tr><td><asp:Label ID="lbl_sistema" runat="server" CssClass="lblobligatorio" /></td>
<td><samm:busquedaAvanzada ID="bus_sistema" runat="server" a_str_tabla="cat_sistema" a_str_campo="sistema" ValidationGroup="evento" /></td></tr>
</table>

<asp:GridView ID="grd_catalogo" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:TemplateField><ItemTemplate><asp:Label ID="lbl_id" runat="server" Text='<%# Eval("id") %>' Visible="false" /><asp:Label ID="lbl_idObra" runat="server" Text='<%# Eval("idObra") %>' Visible="false" /><asp:Label ID="lbl_idcatalogo" runat="server" Text='<%# Eval("id_catalogo") %>' Visible="false" /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Ítem"><ItemTemplate><asp:Label ID="lbl_catalogo" runat="server" Text='<%# Eval("catalogo") %>' Font-Bold='<%# Convert.ToInt32(Eval("id")) < 0 %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Cantidad"><ItemTemplate><asp:PlaceHolder ID="plh_cantidad" runat="server" Visible='<%# Convert.ToInt32(Eval("id")) >= 0 %>'><asp:TextBox ID="txt_cantidad" runat="server" Text='<%# Eval("cantidad") %>' Width="60" />
<asp:RangeValidator ID="rnv_cantidad" runat="server" ControlToValidate="txt_cantidad" ValidationGroup="evento" Type="Double" MinimumValue="0" MaximumValue="999999999" ErrorMessage="Cantidad fuera de rango" Text="*" /></asp:PlaceHolder></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Total"><ItemTemplate><asp:Label ID="lbl_total" runat="server" Text='<%# Eval("total") %>' Visible='<%# Convert.ToInt32(Eval("id")) >= 0 %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Valor unitario"><ItemTemplate><asp:PlaceHolder ID="plh_valorUnitario" runat="server" Visible='<%# Convert.ToInt32(Eval("id")) >= 0 %>'><asp:TextBox ID="txt_valorUnitario" runat="server" Text='<%# Eval("valorUnitario") %>' Width="80" />
<ajax:FilteredTextBoxExtender ID="ftb_valorUnitario" runat="server" TargetControlID="txt_valorUnitario" /></asp:PlaceHolder></ItemTemplate></asp:TemplateField>
<asp:TemplateField HeaderText="Equipo auxiliar"><ItemTemplate><asp:CheckBox ID="chb" runat="server" Checked='<%# Convert.ToBoolean(Eval("equipoauxiliar")) %>' Visible='<%# Convert.ToInt32(Eval("id")) >= 0 %>' /></ItemTemplate></asp:TemplateField>
<asp:TemplateField><ItemTemplate><asp:TextBox ID="txt_observaciones" runat="server" Text='<%# Eval("observaciones") %>' Visible='<%# Convert.ToInt32(Eval("id")) >= 0 %>' Width="200" /></ItemTemplate></asp:TemplateField>
</Columns>
</asp:GridView>

<asp:ValidationSummary ID="vlsFormulario" runat="server" ValidationGroup="evento" />
<asp:Label ID="lbl_mensajeHorometro" runat="server" CssClass="err" />
<asp:Label ID="lbl_mensaje" runat="server" CssClass="err" /><br />
<cc:BotonImagen ID="imbGuardar" runat="server" ImageUrl="~/imagenes/guardar.png" AlternateText="Guardar" ToolTip="Guardar" ValidationGroup="evento" />
</asp:Panel>
</ContentTemplate></asp:UpdatePanel>
</form>
</body>
</html>
