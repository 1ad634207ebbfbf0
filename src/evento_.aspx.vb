' Code-behind for a page that records availability events for one piece of equipment on one day.
' Choosing equipment in bus_equipo and a day in the calendar or date picker runs s_enlazarFecha,
' which fills the day's event grid, the open events, the horometer readings and a blank form.
' Selecting a grid row loads that event through s_enlazar. Saving runs pop_turnos1 first, then the
' checks and writes of s_guardarFormulario, then s_actualizarCatalogo. The id of the edited event
' lives in ViewState, where 0 means a new event, and the configured horaInicioTurnoXHorometro time
' (default 00:00) moves every day boundary.
Imports samm_logica
Imports samm_controles
Imports capadatos.samm_datos
Imports controles
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.SessionState

''' <summary>
''' FormularioASPX supplies the shared form behaviour, including the popup slot that Page_Init1
''' fills. IRequiresSessionState gives the page read and write access to session state during its
''' handlers.
''' </summary>
Public Class forms_dis_evento
    Inherits FormularioASPX
    Implements IRequiresSessionState

    Protected WithEvents lbl_tituloPagina As Global.System.Web.UI.WebControls.Label
    Protected WithEvents bocadillo1 As Global.controles_general_bocadillo
    Protected WithEvents cal_calendario As Global.controles_general_calendario
    ''' <summary>
    ''' Header button that reloads the whole page through a redirect. It differs from bti_nuevo,
    ''' which only clears the form for a new event.
    ''' </summary>
    Protected WithEvents bti_nuevo_ As Global.controles.BotonImagen
    Protected WithEvents bti_imprimir As Global.controles.BotonImagen
    Protected WithEvents lbl_id_equipo As Global.System.Web.UI.WebControls.Label
    Protected WithEvents bus_equipo As Global.samm_controles.controles_busquedaAvanzada
    Protected WithEvents hyp_verEquipo As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents lbl_fecha As Global.System.Web.UI.WebControls.Label
    Protected WithEvents fec_fecha As Global.samm_controles.controles_general_fechaAvanzada
    Protected WithEvents bti_fecha As Global.controles.BotonImagen
    Protected WithEvents lbl_estadoAct As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbl_estadoActual As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbl_horometroAnt As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbl_horometroAnterior As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbl_horometroSig As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbl_horometroSiguiente As Global.System.Web.UI.WebControls.Label
    Protected WithEvents panel2 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents grd_eventosAbiertos As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents lbl_estadoEquipoEventosAbiertos As Global.System.Web.UI.WebControls.Label
    Protected WithEvents bus_estadoEquipoEventosAbiertos As Global.samm_controles.controles_busquedaAvanzada
    Protected WithEvents vls_eventosAbiertos As Global.System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents lbl_mensajeEventoAbierto As Global.System.Web.UI.WebControls.Label
    Protected WithEvents bti_guardarEventosAbiertos As Global.controles.BotonImagen
    Protected WithEvents pnl_eventosAbiertos As Global.System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' Shift-reading popup control. imbGuardar_Click calls its f_str_guardar first and stops on any
    ''' non-empty result. s_enlazarFecha shows it only for equipment whose catalogue entry handles a
    ''' horometer.
    ''' </summary>
    Protected WithEvents pop_turnos1 As Global.samm_componentes.controles_cnt_pop_turnos
    Protected WithEvents bti_nuevo As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents grd_evento As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents pnl_eventos As Global.System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' When unchecked, imbGuardar_Click saves nothing from the event form, and
    ''' s_habilitarValidadores drops the required flags that follow this box.
    ''' </summary>
    Protected WithEvents chb_guardarEvento As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents bti_impresionFalla As Global.controles.BotonImagen
    Protected WithEvents lbl_id_motivoEvento As Global.System.Web.UI.WebControls.Label
    Protected WithEvents bus_motivoEvento As Global.samm_controles.controles_busquedaAvanzada
    Protected WithEvents txt_motivoEvento As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lbl_falla As Global.System.Web.UI.WebControls.Label
    Protected WithEvents bus_falla As Global.samm_controles.controles_busquedaAvanzada
    Protected WithEvents lbl_causa As Global.System.Web.UI.WebControls.Label
    Protected WithEvents bus_causaFalla As Global.samm_controles.controles_busquedaAvanzada
    Protected WithEvents lbl_metodoDeteccion As Global.System.Web.UI.WebControls.Label
    Protected WithEvents bus_metodoDeteccion As Global.samm_controles.controles_busquedaAvanzada
    Protected WithEvents lbl_codigo As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txt_codigo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lbl_notas As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txt_notas As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lbl_fechaHoraInicio_ff As Global.System.Web.UI.WebControls.Label
    Protected WithEvents fec_fechaHoraInicio_ff As Global.samm_controles.controles_general_fechaAvanzada
    Protected WithEvents lbl_duracion As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txt_duracion_dia As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lbl_diaHora As Global.System.Web.UI.WebControls.Label
    Protected WithEvents fec_duracion As Global.samm_controles.controles_general_fechaAvanzada
    Protected WithEvents lbl_totalHoras As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbl_fechaHoraFin_ff As Global.System.Web.UI.WebControls.Label
    Protected WithEvents fec_fechaHoraFin_ff As Global.samm_controles.controles_general_fechaAvanzada
    Protected WithEvents lbl_fechaHoraEstimada_fh As Global.System.Web.UI.WebControls.Label
    Protected WithEvents fec_horaEstimada_fh As Global.samm_controles.controles_general_fechaAvanzada
    Protected WithEvents lbl_horometro As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txt_horometro As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents rfv_horometro As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents ftb_horometro As Global.AjaxControlToolkit.FilteredTextBoxExtender
    ''' <summary>
    ''' Receives the dash-separated reading list that s_establecerHorometrosSugeridos builds for
    ''' client-side use.
    ''' </summary>
    Protected WithEvents hdd_horometro As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents lbl_id_usuario As Global.System.Web.UI.WebControls.Label
    Protected WithEvents bus_usuario As Global.samm_controles.controles_busquedaAvanzada
    Protected WithEvents lbl_estadoEquipo As Global.System.Web.UI.WebControls.Label
    Protected WithEvents bus_estadoEquipo As Global.samm_controles.controles_busquedaAvanzada
    Protected WithEvents lbl_ot As Global.System.Web.UI.WebControls.Label
    Protected WithEvents bus_ot As Global.samm_controles.controles_busquedaAvanzada
    Protected WithEvents bus_actividades As Global.samm_controles.controles_general_busquedaAvanzadaMultiple
    Protected WithEvents lbl_estadoEvento As Global.System.Web.UI.WebControls.Label
    Protected WithEvents bus_estadoEvento As Global.samm_controles.controles_busquedaAvanzada
    Protected WithEvents txt_observacionesEstadoEvento As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents fec_estadoEvento As Global.samm_controles.controles_general_fechaAvanzada
    Protected WithEvents lbl_tipoEvento As Global.System.Web.UI.WebControls.Label
    Protected WithEvents rbl_tipoEvento As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents rfv_tipoEvento As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lbl_afecta As Global.System.Web.UI.WebControls.Label
    Protected WithEvents rbl_afectaCliente As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents rfv_afectaCliente As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lbl_sistema As Global.System.Web.UI.WebControls.Label
    Protected WithEvents bus_sistema As Global.samm_controles.controles_busquedaAvanzada
    Protected WithEvents lbl_mensajeHorometro As Global.System.Web.UI.WebControls.Label
    Protected WithEvents popInterno As Global.samm_controles.controles_general_popup
    Protected WithEvents bti_historicoEstatus As Global.controles.BotonImagen
    Protected WithEvents grd_catalogo As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents vlsFormulario As Global.System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents lbl_mensaje As Global.System.Web.UI.WebControls.Label
    Protected WithEvents imbGuardar As Global.controles.BotonImagen
    ''' <summary>
    ''' Event edit form panel. Its GroupingText switches between the new-event and edit-event
    ''' captions, and s_enlazarFecha hides it when no equipment is selected.
    ''' </summary>
    Protected WithEvents Pabnel1 As Global.System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' Each cell's client onclick in grd_evento_RowDataBound writes that cell's column index here.
    ''' The row onclick then reads it to ignore clicks in the button column.
    ''' </summary>
    Protected WithEvents hdd_numCol As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents pop As Global.samm_controles.controles_general_popup

    ''' <summary>
    ''' Id of the event loaded in the form, kept in ViewState so it survives postbacks. 0 means a
    ''' new event, and an unset entry reads back as 0 through VB's implicit conversion of Nothing.
    ''' s_enlazarFecha and bti_nuevo_Click reset it to 0; s_enlazar and a successful save set it.
    ''' </summary>
    Property a_int_idRegistroSeleccionado() As Integer
        Get
            Return ViewState("a_int_idRegistroSeleccionado")
        End Get
        Set(ByVal Value As Integer)
            ViewState("a_int_idRegistroSeleccionado") = Value
        End Set
    End Property

    ''' <summary>
    ''' Hands the pop control to the base form during Init, before any Load handler runs.
    ''' </summary>
    Protected Sub Page_Init1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        MyBase.popup = pop
    End Sub

    ''' <summary>
    ''' Runs on every request. The first request registers the scripts, sets up labels and lists
    ''' once, and binds the day from the fec query value or from today. Every request then rewires
    ''' the client handlers and button states that depend on the current selection.
    ''' </summary>
    Protected Sub Page_Load1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' Appending Aplicacion.f_str_version makes the script URL change with each version, so
            ' browsers fetch a fresh copy instead of a cached one.
            ScriptManager.RegisterClientScriptInclude(Page, GetType(Page), "evento", "../../js/Disponible/evento.js?" & Aplicacion.f_str_version)
            ScriptManager.RegisterClientScriptInclude(Page, GetType(Page), "shortcut", "../../js/Interfaz/shortcut.js?" & Aplicacion.f_str_version)

            s_inicializarControles()
            ' The fec value is converted with CDate, which parses it using the current culture.
            If Not Request.QueryString("fec") = "" Then
                s_enlazarFecha(CDate(Request.QueryString("fec")))
            Else
                s_enlazarFecha(Now)
            End If
        End If

        ' For a new event, changing the start hour calls client asignarHora with the status date
        ' and hour fields, and the status date stays disabled. An edited event gets no handler and
        ' an editable status date.
        If a_int_idRegistroSeleccionado = 0 Then
            fec_fechaHoraInicio_ff.onTxtHoraChange = "asignarHora('" & fec_estadoEvento.ClientIDFecha & "','" & fec_estadoEvento.ClientIDHora & "','" & fec_fecha.ClientIDFecha & "','" & fec_fechaHoraInicio_ff.ClientIDHora & "');"
            fec_estadoEvento.a_bol_deshabilitar = True
        Else
            fec_fechaHoraInicio_ff.onTxtHoraChange = ""
            fec_estadoEvento.a_bol_deshabilitar = False
        End If

        ' Saving and starting a new event both need equipment; ValorSeleccionado is 0 or negative
        ' when none is chosen.
        imbGuardar.Enabled = Not (bus_equipo.ValorSeleccionado <= 0)

        bti_nuevo.Enabled = Not (bus_equipo.ValorSeleccionado <= 0)
        ' Client buscarFoco receives the inner txt_busqueda box of bus_equipo for the initial
        ' focus.
        ScriptManager.RegisterStartupScript(Page, GetType(Page), "", "javascript:buscarFoco(document.forms['aspnetForm'], '" + bus_equipo.FindControl("txt_busqueda").ClientID + "');", True)

        ' Applied on every request so the required flags follow chb_guardarEvento, including
        ' postbacks the checkbox did not raise.
        s_habilitarValidadores(chb_guardarEvento.Checked)


    End Sub

    ''' <summary>
    ''' Month navigation rebuilds the tooltips and the highlighted open-event days for the four
    ''' months starting at the newly shown month.
    ''' </summary>
    Protected Sub cal_calendario_cambiarMesVisible(ByVal sender As Object, ByVal e As System.EventArgs) Handles cal_calendario.cambiarMesVisible
        s_establecerToolTipEnCalendario()
        cal_calendario.a_dtt_fechas = f_dtt_estiloGrilla(Produccion.f_dtt_eventosAbiertosEquipo(bus_equipo.ValorSeleccionado, cal_calendario.a_dat_fechaMostrada, cal_calendario.a_dat_fechaMostrada.AddMonths(4), web.f_str_empresaActual))
    End Sub

    ''' <summary>
    ''' A calendar pick rebinds the whole day, which also drops any event being edited.
    ''' </summary>
    Protected Sub cal_calendario_seleccionarFecha(ByVal sender As Object, ByVal e As System.EventArgs) Handles cal_calendario.seleccionarFecha
        s_enlazarFecha(cal_calendario.a_dat_fechaSeleccionada)
        s_establecerToolTipEnCalendario()
    End Sub
    ''' <summary>
    ''' Save handler. l_bol_registroNuevo is captured first because s_guardarFormulario replaces
    ''' a_int_idRegistroSeleccionado with the saved id. An empty lbl_mensajeHorometro afterwards
    ''' signals success, since s_guardarFormulario writes every error there. Only then are the
    ''' catalogue rows written (they need that id), the grids rebound and the form reset. A newly
    ''' created event then goes through bti_nuevo_Click, leaving the form ready for the next new
    ''' event.
    ''' </summary>
    Protected Sub imbGuardar_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles imbGuardar.Click
        Dim l_bol_registroNuevo As Boolean = a_int_idRegistroSeleccionado = 0
        If pop_turnos1.f_str_guardar = "" Then
            If chb_guardarEvento.Checked Then
                s_guardarFormulario()
                If lbl_mensajeHorometro.Text = "" Then
                    s_actualizarCatalogo()
                    s_enlazarGrilla(fec_fecha.FechaSeleccionada)
                    s_enlazarGrillaEventosAbiertos()
                    s_limpiarControles()
                    s_enlazarSegunMotivo()
                    If l_bol_registroNuevo Then
                        bti_nuevo_Click(Nothing, Nothing)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs when equipment is chosen or cleared. Buttons are enabled only when an id above 0 is
    ''' present. With one, the print button opens the equipment print popup for that id and the
    ''' tooltips and open-event grid refresh; without one, pop_turnos1 is hidden. The current date
    ''' is rebound for the new equipment, the motive-dependent fields are reapplied, and the
    ''' requirements are relaxed when f_int_obtenerAlquilerActualEquipo returns a non-zero value.
    ''' </summary>
    Protected Sub bus_equipo_seleccionar(ByVal sender As Object, ByVal e As System.EventArgs) Handles bus_equipo.seleccionar
        Dim l_int_idEquipo As Integer = bus_equipo.ValorSeleccionado
        imbGuardar.Enabled = Not (l_int_idEquipo <= 0)

        pop_turnos1.s_limpiarControles()
        bti_nuevo.Enabled = Not (l_int_idEquipo <= 0)
        bti_imprimir.Enabled = Not (l_int_idEquipo <= 0)
        If l_int_idEquipo > 0 Then
            bti_imprimir.OnClientClick = "javascript: popup_ventanaNuevo('equ_equipo','imp',null,null,'&id=" & l_int_idEquipo & "');return false;"
            s_establecerToolTipEnCalendario()
            s_enlazarGrillaEventosAbiertos()
        Else
            bti_imprimir.OnClientClick = "return false;"
            pop_turnos1.Visible = False
        End If

        s_enlazarFecha(fec_fecha.FechaSeleccionada)
        s_enlazarSegunMotivo()
        s_inicializarControlesEventoparaAlquiler(New doc_Alquiler().f_int_obtenerAlquilerActualEquipo(bus_equipo.ValorSeleccionado) <> 0)

    End Sub
    ''' <summary>
    ''' The date picker's go button does the same refresh as a calendar pick, plus the open-event
    ''' grid.
    ''' </summary>
    Protected Sub bti_fecha_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles bti_fecha.Click
        s_enlazarFecha(fec_fecha.FechaSeleccionada)
        s_establecerToolTipEnCalendario()
        s_enlazarGrillaEventosAbiertos()
    End Sub
    ''' <summary>
    ''' Switches the form to a new event. The id goes to 0 before s_enlazarGrillaCatalogo(0), so the
    ''' grid lists the equipment's obra catalogue instead of event rows. The button then hides
    ''' itself; s_enlazar shows it again when an event is loaded. imbGuardar_Click calls it with
    ''' Nothing arguments, which it never reads.
    ''' </summary>
    Protected Sub bti_nuevo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bti_nuevo.Click
        a_int_idRegistroSeleccionado = 0
        grd_evento.SelectedIndex = -1
        s_limpiarControles()
        s_enlazarGrillaCatalogo(0)
        Pabnel1.GroupingText = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "nuevoEvento")
        bti_nuevo.Visible = False
    End Sub

    ''' <summary>
    ''' Sets up the quantity input for each catalogue row. Heading rows added by
    ''' f_dtt_agruparXsubtipoCatalogo leave idObra unset, so their label is empty and they skip this
    ''' part. For a new event, lbl_idObra already holds a dis_obra_catalogo id. For an edited event
    ''' that column holds the dis_evento_catalogo id, so the matching obra catalogue row is looked
    ''' up by catalogue id among the equipment's active obras.
    ''' </summary>
    Protected Sub grd_catalogo_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grd_catalogo.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim l_lbl_idObra As Label = e.Row.FindControl("lbl_idObra")
            If l_lbl_idObra.Text <> String.Empty Then
                If a_int_idRegistroSeleccionado <> 0 Then
                    Dim l_lbl_idCatalogo As Label = e.Row.FindControl("lbl_idcatalogo")

                    ' Finds this event's active row for the catalogue id shown in the row's
                    ' lbl_idcatalogo.
                    Dim l_dtt_obraCatalogo As DataTable = dis_evento_catalogo.f_dttdis_evento_catalogos("active=1 and id_evento=" & a_int_idRegistroSeleccionado & "  and id_catalogo=" & l_lbl_idCatalogo.Text, "cat_catalogo_id_subtipoCatalogo", "id,id as idObra,cantidad,cat_catalogo_catalogo as catalogo,cat_catalogo_id_subtipoCatalogo as subtipo,valorUnitario,total,equipoauxiliar,id_catalogo", web.f_str_empresaActual(dis_evento.constantes.nombreTabla))
                    If Not l_dtt_obraCatalogo Is Nothing Then
                        If l_dtt_obraCatalogo.Rows.Count <> 0 Then
                            Dim l_int_idCatalogo As Integer = l_dtt_obraCatalogo.Rows(0).Item("id_catalogo")


                            ' Active obra catalogue rows for that catalogue id whose obra is
                            ' linked to the selected equipment; the first one supplies the limits.
                            Dim l_dtt_obra As DataTable = dis_obra_catalogo.f_dttdis_obra_catalogos("active=1 and id_obra in (select id_obra from dis_obra_equipo where active=1 and id_equipo=" & bus_equipo.ValorSeleccionado & ") and id_catalogo=" & l_int_idCatalogo.ToString, "cat_catalogo_id_subtipoCatalogo", "0 as id,id as idObra,'' as cantidad,'' as valorUnitario,'' as total,0 as equipoauxiliar,cat_catalogo_catalogo as catalogo,cat_catalogo_id_subtipoCatalogo as subtipo,id_catalogo", web.f_str_empresaActual("dis_obra"))
                            If Not l_dtt_obra Is Nothing Then
                                If l_dtt_obra.Rows.Count <> 0 Then
                                    Dim l_int_idObra As Integer = l_dtt_obra.Rows(0).Item("idObra")
                                    Dim l_obj_obraCatalogo As New dis_obra_catalogo(l_int_idObra, web.f_int_usuarioActual)

                                    'Validaciones para la cantidad
                                    Dim l_txt_cantidad As TextBox = e.Row.FindControl("txt_cantidad")
                                    ' Client pulsaNumero receives the culture's currency decimal
                                    ' separator, so the quantity box accepts the right decimal
                                    ' mark.
                                    l_txt_cantidad.Attributes("onkeypress") = "javascript:return pulsaNumero(event,this.id,true,false,'" & Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator & "');"
                                    ' A range applies when either bound is non-zero. Example:
                                    ' minimum 0 and maximum 10 give a Double range from 0 to 10.
                                    ' When both are 0 the validator is disabled and any quantity
                                    ' passes.
                                    If Not l_obj_obraCatalogo.a_dbl_valorMinimo = 0 Or Not l_obj_obraCatalogo.a_dbl_valorMaximo = 0 Then
                                        Dim l_rnv_cantidad As RangeValidator = e.Row.FindControl("rnv_cantidad")
                                        l_rnv_cantidad.MinimumValue = l_obj_obraCatalogo.a_dbl_valorMinimo
                                        l_rnv_cantidad.MaximumValue = l_obj_obraCatalogo.a_dbl_valorMaximo
                                        l_rnv_cantidad.Type = ValidationDataType.Double
                                        l_rnv_cantidad = Nothing
                                    Else
                                        Dim l_rnv_cantidad As RangeValidator = e.Row.FindControl("rnv_cantidad")
                                        l_rnv_cantidad.Enabled = False
                                        l_rnv_cantidad = Nothing
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    ' New event: the label already holds the obra catalogue id from the fallback
                    ' query in s_enlazarGrillaCatalogo, so the limits are read directly. The
                    ' checks below match the edit branch.
                    Dim l_obj_obraCatalogo As New dis_obra_catalogo(CInt(l_lbl_idObra.Text), web.f_int_usuarioActual)

                    'Validaciones para la cantidad
                    Dim l_txt_cantidad As TextBox = e.Row.FindControl("txt_cantidad")
                    l_txt_cantidad.Attributes("onkeypress") = "javascript:return pulsaNumero(event,this.id,true,false,'" & Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator & "');"
                    If Not l_obj_obraCatalogo.a_dbl_valorMinimo = 0 Or Not l_obj_obraCatalogo.a_dbl_valorMaximo = 0 Then
                        Dim l_rnv_cantidad As RangeValidator = e.Row.FindControl("rnv_cantidad")
                        l_rnv_cantidad.MinimumValue = l_obj_obraCatalogo.a_dbl_valorMinimo
                        l_rnv_cantidad.MaximumValue = l_obj_obraCatalogo.a_dbl_valorMaximo
                        l_rnv_cantidad.Type = ValidationDataType.Double
                        l_rnv_cantidad = Nothing
                    Else
                        Dim l_rnv_cantidad As RangeValidator = e.Row.FindControl("rnv_cantidad")
                        l_rnv_cantidad.Enabled = False
                        l_rnv_cantidad = Nothing
                    End If
                End If

            End If
            ' Runs for every data row, headings included. The unit value's filter extender gets
            ' the culture's currency decimal separator, and the extra keypress handler is added
            ' only where that separator is a comma.
            Dim l_txt_valorUnitario As TextBox = e.Row.FindControl("txt_valorUnitario")
            Dim l_ftb_valorUnitario As AjaxControlToolkit.FilteredTextBoxExtender = e.Row.FindControl("ftb_valorUnitario")
            l_ftb_valorUnitario.ValidChars = Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator

            If l_ftb_valorUnitario.ValidChars = "," Then
                l_txt_valorUnitario.Attributes("onkeypress") = "javascript:return pulsaNumero(event,this.id,false,true,'" & Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator & "');"
            End If

        End If

        ' Header cell 6 is the observations column, the same column that the letter o in the ex
        ' query value hides in s_inicializarControles.
        If e.Row.RowType = DataControlRowType.Header Then
            e.Row.Cells(6).Text = web.f_str_textoDesdeArchivoRecurso("res_campoGrilla", dis_evento_catalogo.constantes.nombreTabla & "_" & dis_evento_catalogo.constantes.observaciones)
        End If
    End Sub

    ''' <summary>
    ''' Binds the page to one day for the selected equipment. It first clears the selected event and
    ''' the grid selections, so any unsaved edit is dropped. With equipment chosen, it refreshes the
    ''' highlighted calendar days, the readings before and after the date, the equipment state, the
    ''' day's events, a blank new-event form, the suggested readings and pop_turnos1. Without
    ''' equipment, the form and the reading labels are hidden.
    ''' </summary>
    Private Sub s_enlazarFecha(ByVal p_dat_fecha As Date)

        a_int_idRegistroSeleccionado = 0
        grd_evento.SelectedIndex = -1
        grd_catalogo.SelectedIndex = -1
        fec_fecha.FechaSeleccionada = p_dat_fecha
        cal_calendario.a_dat_fechaSeleccionada = p_dat_fecha

        If bus_equipo.ValorSeleccionado > 0 Then
            Pabnel1.Visible = True
            cal_calendario.a_dtt_fechas = f_dtt_estiloGrilla(Produccion.f_dtt_eventosAbiertosEquipo(bus_equipo.ValorSeleccionado, cal_calendario.a_dat_fechaMostrada, cal_calendario.a_dat_fechaMostrada.AddMonths(4), web.f_str_empresaActual))
            lbl_horometroAnterior.Text = f_str_horometroXfechaAnterior(p_dat_fecha, bus_equipo.ValorSeleccionado)
            ' The previous reading is searched up to the selected date itself, while the next one
            ' is searched from the following day onward.
            lbl_horometroSiguiente.Text = f_str_horometroXfechaSiguiente(p_dat_fecha.AddDays(1), bus_equipo.ValorSeleccionado)

            ' The equipment's current state supplies both the state label and the form's default
            ' equipment state.
            Dim l_obj_equipo As New equ_equipo(bus_equipo.ValorSeleccionado, -1)
            Dim l_obj_estadoEquipo As New equ_estadoEquipo(l_obj_equipo.a_int_id_estadoEquipo, -1)
            lbl_estadoActual.Text = l_obj_estadoEquipo.a_str_estadoEquipo

            s_enlazarGrilla(p_dat_fecha)
            s_limpiarControles()

            Pabnel1.GroupingText = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "nuevoEvento")
            bti_nuevo.Visible = False
            bus_estadoEquipo.ValorSeleccionado = l_obj_estadoEquipo.a_int_id

            ' pop_turnos1 is cleared and then given the date and equipment id, so it starts empty
            ' for each day.
            s_establecerHorometrosSugeridos(fec_fecha.FechaSeleccionada, l_obj_equipo.a_int_id)
            pop_turnos1.Visible = Equipo.f_bol_manejaHorometro(l_obj_equipo.a_int_id_catalogo_equipo)
            pop_turnos1.s_limpiarControles()

            pop_turnos1.s_establecerFecha(fec_fecha.FechaSeleccionada)
            pop_turnos1.s_establecerParametro(bus_equipo.ValorSeleccionado)
            Dim l_obj_equipoVerificar As New equ_equipo(bus_equipo.ValorSeleccionado, web.f_int_usuarioActual)
            ' The horometer field and its validator follow whether the equipment's catalogue entry
            ' handles a horometer. When it does, the validator is on only while chb_guardarEvento
            ' is checked; when it does not, the field is hidden and the validator is off.
            If Equipo.f_bol_manejaHorometro(l_obj_equipoVerificar.a_int_id_catalogo_equipo) Then
                lbl_horometro.Visible = True
                txt_horometro.Visible = True
                rfv_horometro.Enabled = chb_guardarEvento.Checked
            Else
                lbl_horometro.Visible = False
                txt_horometro.Visible = False
                rfv_horometro.Enabled = False And chb_guardarEvento.Checked
            End If
        Else
            Pabnel1.Visible = False
            lbl_horometroAnterior.Text = ""
            lbl_horometroSiguiente.Text = ""
        End If


        ' The view-equipment link is built for any selected value other than -1.
        If bus_equipo.ValorSeleccionado <> -1 Then
            hyp_verEquipo.NavigateUrl = web.f_str_sitioWeb() & "/forms/equ/equ_equipo.aspx?id=" & bus_equipo.ValorSeleccionado
        End If
    End Sub

    ''' <summary>
    ''' Lists the equipment's events whose start falls within one configured day: from the date plus
    ''' the horaInicioTurnoXHorometro time, up to but excluding that time on the next day. Example:
    ''' with 06:30 and 10 March, starts from 10 March 06:30 to just before 11 March 06:30 are shown.
    ''' The config value is split on ':' into hour and minute. Fault printing stays off until a row
    ''' is selected.
    ''' </summary>
    Private Sub s_enlazarGrilla(ByVal p_dat_fecha As Date)
        bti_impresionFalla.Enabled = False
        If bus_equipo.ValorSeleccionado > 0 Then
            Dim l_dtt_config As DataTable = gen_config.f_dttgen_configes("config='" & enu_config.horaInicioTurnoXHorometro.ToString & "'", "", "valor", web.f_str_empresaActual("gen_config"))
            Dim l_str_valorConfig As String = "00:00"

            If l_dtt_config.Rows.Count > 0 Then
                l_str_valorConfig = l_dtt_config.Rows(0).Item("valor")
            End If

            ' The last selected column takes the first horometer reading traced for each event,
            ' through a subquery. Start and end are aliased with _hh names.
            Dim l_dtt_evento As DataTable = dis_evento.f_dttdis_eventos(dis_evento.constantes.id_equipo & "=" & bus_equipo.ValorSeleccionado & " and " & dis_evento.constantes.fechaHoraInicio_ff & ">=" & Quavavan.f_str_fechaBD_hora(p_dat_fecha.AddHours(CInt(l_str_valorConfig.Split(":")(0))).AddMinutes(CInt(l_str_valorConfig.Split(":")(1)))) & " and " & dis_evento.constantes.fechaHoraInicio_ff & "<" & Quavavan.f_str_fechaBD_hora(p_dat_fecha.AddDays(1).AddHours(CInt(l_str_valorConfig.Split(":")(0))).AddMinutes(CInt(l_str_valorConfig.Split(":")(1)))), dis_evento.constantes.fechaHoraInicio_ff, "id,evento,notas,seg_usuario_nombre,dis_motivoEvento_motivoEvento,fechaHoraInicio_ff as fechaHoraInicio_hh,duracion_hh as fechaHoraFin_hh,(select top 1 horometro from equ_trazabilidad where id_evento=view_dis_evento.id) as equ_trazabilidad_horometro", web.f_str_empresaActual(dis_evento.constantes.nombreTabla))
            If l_dtt_evento.Rows.Count > 0 Then
                pnl_eventos.GroupingText = web.f_str_textoDesdeArchivoRecurso("res_metadata", dis_evento.constantes.nombreTabla & "_" & dis_evento.constantes.evento)
                pnl_eventos.Visible = True
            Else
                pnl_eventos.Visible = False
            End If
            grd_evento.DataSource = l_dtt_evento
            grd_evento.DataBind()


        Else
            pnl_eventos.Visible = False
            grd_evento.DataSource = New DataTable
            grd_evento.DataBind()
        End If

    End Sub

    ''' <summary>
    ''' One-time setup on the first request. It loads captions from resource files, applies
    ''' visibility switches from the ex query value and the role's print permission, chooses between
    ''' OT and activities, and wires the client scripts that link duration and end time. It also
    ''' sets the search filters and fills the two radio lists.
    ''' </summary>
    Private Sub s_inicializarControles()

        bti_historicoEstatus.ToolTip = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "toolHistorico")
        ' Each letter in ex hides one element: h hides the history button, and v, a and o hide
        ' catalogue grid columns 4, 5 and 6. Example: ex=vo hides columns 4 and 6.
        If Not Request.QueryString("ex") = "" Then
            If Request.QueryString("ex").Contains("h") Then
                bti_historicoEstatus.Visible = False
            End If
            If Request.QueryString("ex").Contains("v") Then
                grd_catalogo.Columns(4).Visible = False
            End If
            If Request.QueryString("ex").Contains("a") Then
                grd_catalogo.Columns(5).Visible = False
            End If
            If Request.QueryString("ex").Contains("o") Then
                grd_catalogo.Columns(6).Visible = False
            End If

        End If

        bti_imprimir.Enabled = False

        ' The print button appears only when the current role has the imprimir permission on
        ' equ_equipo, and it stays disabled until equipment is selected.
        Dim l_obj_seguridad As New Seguridad
        l_obj_seguridad.s_setPermisos(web.f_str_rolActual)
        bti_imprimir.Visible = l_obj_seguridad.f_bln_tienePermiso("equ_equipo", "imprimir")

        bti_impresionFalla.Enabled = False
        lbl_horometroAnt.Text = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "horometroAnterior")
        lbl_horometroSig.Text = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "horometroSiguiente")
        Pabnel1.GroupingText = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "nuevoEvento")

        bti_nuevo.Visible = False

        lbl_codigo.Text = web.f_str_textoDesdeArchivoRecurso("res_metadata", dis_evento.constantes.nombreTabla & "_" & dis_evento.constantes.codigo)
        bti_nuevo.Text = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "nuevoEvento")
        lbl_fechaHoraInicio_ff.Text = Resources.res_metadata.dis_evento_fechahorainicio_ff
        lbl_fechaHoraFin_ff.Text = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "fechaHoraFin")

        rbl_tipoEvento.SelectedIndex = -1
        lbl_estadoEvento.Text = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "estatusEvento")
        lbl_fechaHoraEstimada_fh.Text = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "fechaHoraEstimada")
        lbl_afecta.Text = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "afecta")
        lbl_tipoEvento.Text = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "eventoTipo")
        lbl_diaHora.Text = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "diaHora")
        txt_duracion_dia.Text = ""
        lbl_horometro.Text = Resources.res_metadata.equ_equipo_horometroactual


        ' The horometer input accepts the culture's currency decimal separator; in comma cultures
        ' pulsaNumero also handles its keypresses.
        ftb_horometro.ValidChars = Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator

        If ftb_horometro.ValidChars = "," Then
            txt_horometro.Attributes("onkeypress") = "javascript:pulsaNumero(event,this.id);"
        End If

        lbl_notas.Text = Resources.res_metadata.dis_evento_notas
        lbl_id_equipo.Text = Resources.res_metadata.dis_evento_id_equipo
        lbl_id_motivoEvento.Text = Resources.res_metadata.dis_evento_id_motivoevento
        lbl_id_usuario.Text = Resources.res_metadata.dis_evento_id_usuario
        lbl_duracion.Text = Resources.res_metadata.dis_evento_duracion_hh
        lbl_estadoEquipo.Text = web.f_str_textoDesdeArchivoRecurso("res_metadata", "equ_estadoequipo_estadoequipo")
        lbl_estadoAct.Text = web.f_str_textoDesdeArchivoRecurso("res_metadata", "equ_estadoequipo_estadoequipo")

        ' The conOt setting decides which one of bus_ot and bus_actividades is visible. On save,
        ' the OT id is sent when above 0, and the activities list is linked when non-empty.
        Dim l_bol_ot As Boolean = f_bol_tieneOT()
        If l_bol_ot Then
            lbl_ot.Text = web.f_str_textoDesdeArchivoRecurso("res_metadata", "doc_documento_ot_documento_ot")
            bus_ot.Visible = True
            bus_actividades.Visible = False
        Else
            lbl_ot.Text = web.f_str_textoDesdeArchivoRecurso("res_metadata", cat_catalogo_actividad.constantes.nombreTabla & "_" & cat_catalogo_actividad.constantes.catalogo_actividad)
            bus_ot.Visible = False
            bus_actividades.Visible = True
        End If
        vlsFormulario.HeaderText = Resources.res_mensajes.camposObligatorios

        ' These three handlers keep start, duration and end consistent on the client. Changing the
        ' duration hour or the day count recomputes the end date and time, and changing the end
        ' time recomputes the duration; each works from the day in fec_fecha and the start hour.
        fec_duracion.onTxtHoraChange = "javascript:calcularFechaFinDesdeDuracion('" & fec_fecha.ClientIDFecha & "','" & fec_fechaHoraInicio_ff.ClientIDHora & "','" & txt_duracion_dia.ClientID & "',this.id, '" & fec_fechaHoraFin_ff.ClientIDFecha & "', '" & fec_fechaHoraFin_ff.ClientIDHora & "');"
        txt_duracion_dia.Attributes.Item("onChange") = "javascript:calcularFechaFinDesdeDuracion('" & fec_fecha.ClientIDFecha & "','" & fec_fechaHoraInicio_ff.ClientIDHora & "',this.id , '" & fec_duracion.ClientIDHora & "', '" & fec_fechaHoraFin_ff.ClientIDFecha & "', '" & fec_fechaHoraFin_ff.ClientIDHora & "');"
        fec_fechaHoraFin_ff.onTxtHoraChange = "javascript:calcularDuracionDesdeFechaFin('" & fec_fecha.ClientIDFecha & "','" & fec_fechaHoraInicio_ff.ClientIDHora & "','" & txt_duracion_dia.ClientID & "', '" & fec_duracion.ClientIDHora & "', '" & fec_fechaHoraFin_ff.ClientIDFecha & "', this.id);"
        fec_fechaHoraFin_ff.a_str_prefijo = "fh"


        ' An e query value preselects the equipment.
        If Not Request.QueryString("e") = "" Then
            bus_equipo.ValorSeleccionado = Request.QueryString("e")
            bus_estadoEvento.ValorSeleccionado = Request.QueryString("e")
        End If
        fec_fechaHoraInicio_ff.onTxtHoraChange = "sugerirHorometro(this.value,'" & txt_horometro.ClientID & "','" & hdd_horometro.ClientID & "')"


        chb_guardarEvento.Text = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "registrarEvento")

        ' Columns 5 and 6 of grd_evento are the start and end columns.
        grd_evento.Columns(5).HeaderText = Resources.res_nombreColumna.fechaHoraInicio_hh
        grd_evento.Columns(6).HeaderText = Resources.res_nombreColumna.fechaHoraFin_hh

        lbl_falla.Text = web.f_str_textoDesdeArchivoRecurso("res_metadata", equ_falla.constantes.nombreTabla & "_" & equ_falla.constantes.falla)
        lbl_causa.Text = web.f_str_textoDesdeArchivoRecurso("res_metadata", dis_evento.constantes.nombreTabla & "_" & dis_evento.constantes.id_falla_causa)
        lbl_metodoDeteccion.Text = web.f_str_textoDesdeArchivoRecurso("res_metadata", dis_evento.constantes.nombreTabla & "_" & dis_evento.constantes.id_metododeteccion)

        ' The failure and cause searches draw from the same list and differ only in their
        ' id_tipofalla filter.
        bus_falla.a_str_filtros = "id_tipofalla=1"
        bus_causaFalla.a_str_filtros = "id_tipofalla=2"

        ' The controls for saving open events start hidden; s_enlazarGrillaEventosAbiertos shows
        ' them when the equipment has open events.
        bti_guardarEventosAbiertos.Visible = False
        bus_estadoEquipoEventosAbiertos.Visible = False


        ' These two searches are set to post back, and each has a seleccionar handler further
        ' down.
        bus_motivoEvento.a_bol_postBack = True
        bus_falla.a_bol_postBack = True

        ' Adds one radio item per enu_eventoTipo member. The value is the member's number and the
        ' caption comes from a resource key equal to the member name. The selected number is saved
        ' as a_int_eventoTipo, or 0 when nothing is picked.
        For Each l_int_tipoEvento As enu_eventoTipo In [Enum].GetValues(GetType(enu_eventoTipo))
            Dim l_itm_tipoEvento As New ListItem
            l_itm_tipoEvento.Value = l_int_tipoEvento
            l_itm_tipoEvento.Text = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", l_int_tipoEvento.ToString)
            rbl_tipoEvento.Items.Add(l_itm_tipoEvento)
        Next

        ' Values 0 and 1 become a_bol_afectaCliente when saving; s_enlazar selects them again from
        ' the last status row.
        Dim l_itm_representante As New ListItem
        l_itm_representante.Value = 0
        l_itm_representante.Text = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "representante")
        rbl_afectaCliente.Items.Add(l_itm_representante)

        Dim l_itm_cliente As New ListItem
        l_itm_cliente.Value = 1
        l_itm_cliente.Text = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "cliente")
        rbl_afectaCliente.Items.Add(l_itm_cliente)

        lbl_sistema.Text = web.f_str_textoDesdeArchivoRecurso("res_metadata", cat_sistema.constantes.nombreTabla & "_" & cat_sistema.constantes.sistema)
        lbl_mensaje.Text = ""


    End Sub

    ''' <summary>
    ''' Returns True when the selected equipment has an open event other than p_int_idEvento, which
    ''' blocks saving. Passing the loaded event's id keeps the event being edited from blocking
    ''' itself.
    ''' </summary>
    Private Function validarEventosAbiertos(ByVal p_int_idEvento As Integer) As Boolean
        Dim l_dtt_mensaje As DataTable = Produccion.f_dtt_eventosAbiertosEquipoDistintoAActual(bus_equipo.ValorSeleccionado, web.f_str_empresaActual, p_int_idEvento)
        If l_dtt_mensaje.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Validates the form and writes the event. Checks run in order, and each later stage runs only
    ''' while no error is recorded: another open event, a duplicate code, an end not after the
    ''' start, a missing or rejected horometer reading, then an overlap. On success it creates the
    ''' trace, links activities, sets the equipment state and saves the status change. Every outcome
    ''' ends up in lbl_mensajeHorometro, where empty means success.
    ''' </summary>
    Public Sub s_guardarFormulario()


        ' Hides the horometer validator whenever its field is hidden.
        If Not txt_horometro.Visible Then
            rfv_horometro.Visible = False
        End If

        lbl_mensaje.Text = ""
        lbl_mensajeHorometro.Text = ""

        Dim l_dat_fecha As Date
        ' Loads the current record (id 0 for a new event) and keeps its status id before the form
        ' overwrites it, for the status history call at the end.
        Dim l_obj_evento As New dis_evento(a_int_idRegistroSeleccionado, web.f_int_usuarioActual)
        Dim l_int_estadoEventoAct As Integer = l_obj_evento.a_int_id_estadoEvento

        If validarEventosAbiertos(l_obj_evento.a_int_id) Then
            ' The open-event and duplicate-code checks come first; if either fails, nothing else
            ' is read or saved.
            lbl_mensajeHorometro.Text = web.f_str_textoDesdeArchivoRecurso("res_mensajes", "eventosAbiertos")
        ElseIf Produccion.f_bol_tieneEventoResgitradoCodigo(txt_codigo.Text, a_int_idRegistroSeleccionado) Then
            lbl_mensajeHorometro.Text = web.f_str_textoDesdeArchivoRecurso("res_mensajes", "codigoExiste")

        Else
            l_obj_evento.a_str_evento = txt_motivoEvento.Text
            l_dat_fecha = fec_fecha.FechaSeleccionada

            Dim l_dtt_config As DataTable = gen_config.f_dttgen_configes("config='" & enu_config.horaInicioTurnoXHorometro.ToString & "'", "", "valor", web.f_str_empresaActual("gen_config"))
            Dim l_str_valorConfig As String = "00:00"

            If l_dtt_config.Rows.Count > 0 Then
                l_str_valorConfig = l_dtt_config.Rows(0).Item("valor")
            End If

            ' A start hour earlier than the configured hour belongs to the next calendar day.
            ' Example: with 06:00 and 10 March, a start at 02:15 is stored as 11 March 02:15,
            ' while 07:00 stays on 10 March. Only hours are compared, so with 06:30 a start at
            ' 06:10 stays on the selected date. The string hour is converted implicitly for the
            ' comparison.
            If fec_fechaHoraInicio_ff.FechaSeleccionada.Hour < l_str_valorConfig.Split(":")(0) Then
                l_dat_fecha = l_dat_fecha.AddDays(1)
            End If

            ' The start is built from the selected day plus the picker's hour and minute; the
            ' picker's own date part is not used.
            l_dat_fecha = l_dat_fecha.AddHours(fec_fechaHoraInicio_ff.FechaSeleccionada.Hour)
            l_dat_fecha = l_dat_fecha.AddMinutes(fec_fechaHoraInicio_ff.FechaSeleccionada.Minute)
            l_obj_evento.a_dat_fechaHoraInicio_ff = l_dat_fecha

            ' Rebuilds the end from the picker's parts and raises any year below 1900 to 1900. An
            ' empty picker, such as one holding Date.MinValue, therefore becomes 1900-01-01, the
            ' no-end value used across this page.
            l_dat_fecha = New Date(IIf(fec_fechaHoraFin_ff.FechaSeleccionada.Year > 1900, fec_fechaHoraFin_ff.FechaSeleccionada.Year, 1900), fec_fechaHoraFin_ff.FechaSeleccionada.Month, fec_fechaHoraFin_ff.FechaSeleccionada.Day)
            l_dat_fecha = l_dat_fecha.AddHours(fec_fechaHoraFin_ff.FechaSeleccionada.Hour)
            l_dat_fecha = l_dat_fecha.AddMinutes(fec_fechaHoraFin_ff.FechaSeleccionada.Minute)


            Dim l_str_erroresValidacion As String = ""

            ' An end is accepted if it is after the start, if it is exactly 1900-01-01 00:00 (an
            ' open event), or if the end box is empty. a_dat_duracion_hh stores the end date and
            ' time itself. Anything else records fechaIncorrecta, and no save follows.
            If l_dat_fecha > l_obj_evento.a_dat_fechaHoraInicio_ff Or l_dat_fecha = #1900-01-01# Or fec_fechaHoraFin_ff.Texto = "" Then
                l_obj_evento.a_dat_duracion_hh = l_dat_fecha
            Else
                l_str_erroresValidacion = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "fechaIncorrecta")
            End If

            ' The estimated time uses the same year rule, so an empty picker is stored in
            ' 1900-01-01.
            l_dat_fecha = New Date(IIf(fec_horaEstimada_fh.FechaSeleccionada.Year > 1900, fec_horaEstimada_fh.FechaSeleccionada.Year, 1900), fec_horaEstimada_fh.FechaSeleccionada.Month, fec_horaEstimada_fh.FechaSeleccionada.Day)
            l_dat_fecha = l_dat_fecha.AddHours(fec_horaEstimada_fh.FechaSeleccionada.Hour)
            l_dat_fecha = l_dat_fecha.AddMinutes(fec_horaEstimada_fh.FechaSeleccionada.Minute)
            l_obj_evento.a_dat_fechaHoraEstimada_fh = l_dat_fecha

            l_obj_evento.a_int_eventoTipo = IIf(Not rbl_tipoEvento.SelectedValue = "", rbl_tipoEvento.SelectedValue, 0)

            l_obj_evento.a_bol_afectaCliente = IIf(Not rbl_afectaCliente.SelectedValue = "", rbl_afectaCliente.SelectedValue, Nothing)
            ' Status id 0 is stored when no status is chosen.
            l_obj_evento.a_int_id_estadoEvento = IIf(Not bus_estadoEvento.ValorSeleccionado <= 0, bus_estadoEvento.ValorSeleccionado, 0)

            ' afectaProduccion copies afectaCliente as 1 or 0; a blank client choice converts to
            ' False and gives 0.
            l_obj_evento.a_bol_afectaProduccion = IIf(l_obj_evento.a_bol_afectaCliente, 1, 0)


            l_obj_evento.a_str_codigo = txt_codigo.Text
            l_obj_evento.a_str_notas = txt_notas.Text
            l_obj_evento.a_int_id_equipo = bus_equipo.ValorSeleccionado
            l_obj_evento.a_int_id_motivoEvento = bus_motivoEvento.ValorSeleccionado
            l_obj_evento.a_int_id_usuario = IIf(bus_usuario.ValorSeleccionado > 0, bus_usuario.ValorSeleccionado, 0)
            l_obj_evento.a_int_id_estadoEquipo = IIf(bus_estadoEquipo.ValorSeleccionado > 0, bus_estadoEquipo.ValorSeleccionado, 0)

            l_obj_evento.a_int_id_falla = IIf(bus_falla.ValorSeleccionado > 0, bus_falla.ValorSeleccionado, 0)
            l_obj_evento.a_int_id_falla_causa = IIf(bus_causaFalla.ValorSeleccionado > 0, bus_causaFalla.ValorSeleccionado, 0)
            l_obj_evento.a_int_id_metodoDeteccion = IIf(bus_metodoDeteccion.ValorSeleccionado > 0, bus_metodoDeteccion.ValorSeleccionado, 0)


            ' -1 means no reading. For equipment that handles a horometer, a missing or
            ' non-numeric entry fails with horometroInvalido; otherwise f_bol_validarHorometro
            ' decides. Equipment without a horometer passes, and -1 is handed to the trace call.
            Dim l_dbl_horometro As Double = -1
            Dim l_bol_validarHorometro As Boolean = True
            Dim l_obj_equipoValidar As New equ_equipo(l_obj_evento.a_int_id_equipo, web.f_int_usuarioActual)

            If Equipo.f_bol_manejaHorometro(l_obj_equipoValidar.a_int_id_catalogo_equipo) Then
                If txt_horometro.Visible Then
                    If IsNumeric(txt_horometro.Text) AndAlso txt_horometro.Text <> "" Then
                        l_dbl_horometro = CDbl(txt_horometro.Text)
                    End If
                End If

                If l_dbl_horometro = -1 Then
                    l_bol_validarHorometro = False
                Else
                    l_bol_validarHorometro = f_bol_validarHorometro(l_obj_evento)
                End If
            End If

            l_dat_fecha = l_obj_evento.a_dat_fechaHoraInicio_ff

            If l_str_erroresValidacion = "" Then
                If l_bol_validarHorometro Then
                    ' The overlap check runs only for motives that are not failures, so failure
                    ' events may overlap others. A returned text gets the cruceEvento caption in
                    ' front of it.
                    If Not Produccion.f_bln_motivoEsFalla(bus_motivoEvento.ValorSeleccionado) Then
                        l_str_erroresValidacion = Produccion.f_str_CruceEvento(l_obj_evento, web.f_str_empresaActual(dis_evento.constantes.nombreTabla))
                    End If

                    If l_str_erroresValidacion = "" Then
                        ' Passes the event, the reading and the OT id (0 when none) to
                        ' f_str_crearTrazaEvento. A non-empty return is a res_mensajes key and
                        ' becomes an errorGuardar message. On success, the id read back from
                        ' l_obj_evento becomes the selected record, which the activity link below
                        ' and s_actualizarCatalogo use.
                        l_str_erroresValidacion = Produccion.f_str_crearTrazaEvento(l_obj_evento, l_dbl_horometro, web.f_int_usuarioActual, IIf(bus_ot.ValorSeleccionado > 0, bus_ot.ValorSeleccionado, 0), web.f_str_licencia(True), web.f_str_empresaActual(equ_trazabilidad.constantes.nombreTabla), 0, 0)
                        If l_str_erroresValidacion = "" Then
                            Me.a_int_idRegistroSeleccionado = l_obj_evento.a_int_id

                            ' bus_actividades holds a comma list of catalogue ids, as s_enlazar
                            ' fills it; the list is saved with quantity 1.0.
                            If Not bus_actividades.ValorSeleccionado = "" And Not bus_actividades.ValorSeleccionado = Nothing Then
                                l_str_erroresValidacion = Produccion.f_str_guardarEventoCatalogo(bus_actividades.ValorSeleccionado, a_int_idRegistroSeleccionado, 1.0, web.f_str_licencia(True), web.f_str_empresaActual(dis_evento_catalogo.constantes.nombreTabla), web.f_int_usuarioActual)
                            End If
                        Else
                            l_str_erroresValidacion = Resources.res_mensajes.errorGuardar & ": " & web.f_str_textoDesdeArchivoRecurso("res_mensajes", l_str_erroresValidacion)
                        End If

                    Else
                        l_str_erroresValidacion = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "cruceEvento") & l_str_erroresValidacion
                    End If
                Else
                    ' Reached when the equipment handles a horometer and the reading was missing,
                    ' non-numeric or rejected.
                    l_str_erroresValidacion = Resources.res_mensajes.horometroInvalido
                End If
            End If

            ' The equipment takes the state chosen for the event, and the label shows the state
            ' read back after the update.
            If l_str_erroresValidacion = "" Then
                Dim l_obj_equipoAct As New equ_equipo(l_obj_evento.a_int_id_equipo, web.f_int_usuarioActual)
                l_obj_equipoAct.a_int_id_estadoEquipo = l_obj_evento.a_int_id_estadoEquipo
                l_str_erroresValidacion += l_obj_equipoAct.f_strActualizar(Nothing)

                Dim l_obj_estadoEquipo As New equ_estadoEquipo(l_obj_equipoAct.a_int_id_estadoEquipo, -1)
                lbl_estadoActual.Text = l_obj_estadoEquipo.a_str_estadoEquipo
            End If


            ' Records the status change from the id held before editing to the new one, together
            ' with the status date, notes, client flag and system. A system of -1 (none) is sent
            ' as 0.
            If l_str_erroresValidacion = "" Then
                l_str_erroresValidacion = Produccion.f_str_guardarEstatusEvento(l_obj_evento.a_int_id, l_int_estadoEventoAct, l_obj_evento.a_int_id_estadoEvento, fec_estadoEvento.FechaSeleccionada, txt_observacionesEstadoEvento.Text, IIf(Not rbl_afectaCliente.SelectedValue = "", rbl_afectaCliente.SelectedValue, Nothing), IIf(bus_sistema.ValorSeleccionado = -1, 0, bus_sistema.ValorSeleccionado), web.f_int_usuarioActual, web.f_str_empresaActual, web.f_str_licencia(True))
            End If


            lbl_mensaje.Text = ""
            ' Both message labels are reset, and the outcome goes to lbl_mensajeHorometro.
            lbl_mensajeHorometro.Text = l_str_erroresValidacion

        End If
    End Sub

    ''' <summary>
    ''' An empty string from Equipo.f_str_horometroValido means the reading is accepted for that
    ''' equipment and start time. A hidden field is checked as Nothing.
    ''' </summary>
    Private Function f_bol_validarHorometro(ByRef p_obj_evento As dis_evento) As Boolean
        Dim l_str_valido As String
        l_str_valido = Equipo.f_str_horometroValido(IIf(txt_horometro.Visible, txt_horometro.Text, Nothing), p_obj_evento.a_int_id_equipo, p_obj_evento.a_dat_fechaHoraInicio_ff)

        If l_str_valido = "" Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns the latest reading at or before the date, skipping correction traces, as the reading
    ''' followed by its date in parentheses, or - when there is none.
    ''' </summary>
    Private Function f_str_horometroXfechaAnterior(ByVal p_dat_fecha As Date, ByVal p_int_idEquipo As Integer) As String
        Dim l_dtt As DataTable = equ_trazabilidad.f_dttequ_trazabilidades("id_tipoTrazabilidad<>" & enu_tipoTrazabilidad.correccion & " and " _
                                                   & equ_trazabilidad.constantes.id_equipo & "=" & p_int_idEquipo & " and " & equ_trazabilidad.constantes.fecha_ff & "<=" & Quavavan.f_str_fechaBD(p_dat_fecha), equ_trazabilidad.constantes.fecha_ff & " desc", "top 1 id," & equ_trazabilidad.constantes.fecha_ff & "," & equ_trazabilidad.constantes.horometro, web.f_str_empresaActual("euq_trazabilidad"))
        If l_dtt.Rows.Count > 0 Then
            Return l_dtt.Rows(0).Item(equ_trazabilidad.constantes.horometro) & " (" & l_dtt.Rows(0).Item(equ_trazabilidad.constantes.fecha_ff) & ")"
        Else
            Return "-"
        End If


    End Function
    ''' <summary>
    ''' Returns the earliest non-correction reading on or after the date, with its date formatted
    ''' dd/MM/yyyy HH:mm, or - when there is none.
    ''' </summary>
    Private Function f_str_horometroXfechaSiguiente(ByVal p_dat_fecha As Date, ByVal p_int_idEquipo As Integer) As String
        Dim l_dtt As DataTable = equ_trazabilidad.f_dttequ_trazabilidades("id_tipoTrazabilidad<>" & enu_tipoTrazabilidad.correccion & " and " _
                                                   & equ_trazabilidad.constantes.id_equipo & "=" & p_int_idEquipo & " and " & equ_trazabilidad.constantes.fecha_ff & ">=" & Quavavan.f_str_fechaBD(p_dat_fecha), equ_trazabilidad.constantes.fecha_ff & " asc", "top 1 id," & equ_trazabilidad.constantes.fecha_ff & "," & equ_trazabilidad.constantes.horometro, web.f_str_empresaActual("euq_trazabilidad"))
        If l_dtt.Rows.Count > 0 Then
            Return l_dtt.Rows(0).Item(equ_trazabilidad.constantes.horometro) & " (" & Format(l_dtt.Rows(0).Item(equ_trazabilidad.constantes.fecha_ff), "dd/MM/yyyy HH:mm") & ")"
        Else
            Return "-"
        End If

    End Function

    ''' <summary>
    ''' Loads event p_int_idRegistro into the form and switches to edit mode; a value of 0 or less
    ''' only clears the messages. Status data comes from this event's rows for its current status:
    ''' the client flag and system from the last row returned, the status date and notes from the
    ''' first. Duration fields are derived from start and end, or from start and now for an open
    ''' event.
    ''' </summary>
    Public Sub s_enlazar(ByVal p_int_idRegistro As Integer)
        If p_int_idRegistro > 0 Then
            Dim l_obj_evento As New dis_evento(p_int_idRegistro, web.f_int_usuarioActual)
            Dim l_dtt_catalogo As DataTable = dis_evento_catalogo.f_dttdis_evento_catalogos("active=1 and id_evento=" & p_int_idRegistro, "", "id_catalogo", web.f_str_empresaActual(dis_evento_catalogo.constantes.nombreTabla))

            Dim l_dtt_estados As DataTable = dis_evento_estadoEvento.f_dttdis_evento_estadoEventos(dis_evento_estadoEvento.constantes.id_evento & "=" & l_obj_evento.a_int_id & " and " & dis_evento_estadoEvento.constantes.id_estadoEvento & "=" & l_obj_evento.a_int_id_estadoEvento, "", dis_evento_estadoEvento.constantes.fechaHoraRegistro_fh & "," & dis_evento_estadoEvento.constantes.evento_estadoEvento & "," & dis_evento_estadoEvento.constantes.afectaCliente & "," & dis_evento_estadoEvento.constantes.id_sistema, web.f_str_empresaActual(dis_evento_catalogo.constantes.nombreTabla))
            Dim l_lista_IDs As String = ""

            bti_historicoEstatus.Visible = True
            Me.a_int_idRegistroSeleccionado = p_int_idRegistro
            txt_motivoEvento.Text = l_obj_evento.a_str_evento
            fec_fechaHoraInicio_ff.FechaSeleccionada = l_obj_evento.a_dat_fechaHoraInicio_ff
            ' 1900-01-01 is the stored no-date value and is shown as an empty picker.
            If l_obj_evento.a_dat_fechaHoraEstimada_fh = #1900-01-01# Then
                fec_horaEstimada_fh.FechaSeleccionada = Nothing
            Else
                fec_horaEstimada_fh.FechaSeleccionada = l_obj_evento.a_dat_fechaHoraEstimada_fh

            End If
            ' Setting Text on a RadioButtonList selects the item with that value.
            rbl_tipoEvento.Text = l_obj_evento.a_int_eventoTipo
            If l_dtt_estados.Rows.Count > 0 Then
                ' The stored client flag is shown as 1 or 0. A system id of 0 is shown as -1, the
                ' value that the save sends back as 0.
                rbl_afectaCliente.SelectedValue = IIf(l_dtt_estados.Rows(l_dtt_estados.Rows.Count - 1).Item(dis_evento_estadoEvento.constantes.afectaCliente), 1, 0)
                bus_sistema.ValorSeleccionado = IIf(l_dtt_estados.Rows(l_dtt_estados.Rows.Count - 1).Item(dis_evento_estadoEvento.constantes.id_sistema) = 0, -1, l_dtt_estados.Rows(l_dtt_estados.Rows.Count - 1).Item(dis_evento_estadoEvento.constantes.id_sistema))
            End If
            bus_estadoEvento.ValorSeleccionado = l_obj_evento.a_int_id_estadoEvento


            If l_dtt_estados.Rows.Count > 0 Then
                fec_estadoEvento.FechaSeleccionada = l_dtt_estados.Rows(0).Item(dis_evento_estadoEvento.constantes.fechaHoraRegistro_fh)

                ' The status and its date are editable only while the event has no end.
                If l_obj_evento.a_dat_duracion_hh = #1900-01-01# Then
                    bus_estadoEvento.a_bol_deshabilitar = False
                    fec_estadoEvento.a_bol_deshabilitar = False
                Else
                    bus_estadoEvento.a_bol_deshabilitar = True
                    fec_estadoEvento.a_bol_deshabilitar = True
                End If

                txt_observacionesEstadoEvento.Text = l_dtt_estados.Rows(0).Item(dis_evento_estadoEvento.constantes.evento_estadoEvento)
            End If


            ' Splits the elapsed time into whole days, hours and minutes. Example: start 10 March
            ' 08:00 and end 11 March 10:30 give 1 day, 26 total hours, an hour part of 2 and a
            ' minute part of 30. fec_duracion receives the start date plus those parts, so its
            ' time reads 02:30, and txt_duracion_dia gets 1. With a comma decimal separator, 30/60
            ' rounds to 0,5, the leading "0," is removed, and lbl_totalHoras shows (26,5 Hrs).
            If l_obj_evento.a_dat_duracion_hh > #1900-01-01# And l_obj_evento.a_dat_duracion_hh > l_obj_evento.a_dat_fechaHoraInicio_ff Then
                fec_fechaHoraFin_ff.FechaSeleccionada = l_obj_evento.a_dat_duracion_hh
                Dim l_dat_duracionFin As Date = New Date(fec_fechaHoraInicio_ff.FechaSeleccionada.Year, fec_fechaHoraInicio_ff.FechaSeleccionada.Month, fec_fechaHoraInicio_ff.FechaSeleccionada.Day)
                Dim l_int_dia As Integer = DateDiff(DateInterval.Day, l_obj_evento.a_dat_fechaHoraInicio_ff, l_obj_evento.a_dat_duracion_hh)
                Dim l_int_hora As Integer = DateDiff(DateInterval.Hour, l_obj_evento.a_dat_fechaHoraInicio_ff, l_obj_evento.a_dat_duracion_hh) - (l_int_dia * 24)
                Dim l_dbl_horasTotales As Double = DateDiff(DateInterval.Hour, l_obj_evento.a_dat_fechaHoraInicio_ff, l_obj_evento.a_dat_duracion_hh)
                Dim l_int_minuto As Integer = DateDiff(DateInterval.Minute, l_obj_evento.a_dat_fechaHoraInicio_ff, l_obj_evento.a_dat_duracion_hh) - (l_int_dia * 24 * 60) - (l_int_hora * 60)
                Dim l_int_minutosTotales As Integer = DateDiff(DateInterval.Minute, l_obj_evento.a_dat_fechaHoraInicio_ff, l_obj_evento.a_dat_duracion_hh) - (l_dbl_horasTotales * 60)

                l_dat_duracionFin = l_dat_duracionFin.AddDays(l_int_dia)
                l_dat_duracionFin = l_dat_duracionFin.AddHours(l_int_hora)
                l_dat_duracionFin = l_dat_duracionFin.AddMinutes(l_int_minuto)

                fec_duracion.FechaSeleccionada = l_dat_duracionFin
                txt_duracion_dia.Text = l_int_dia
                lbl_totalHoras.Text = "(" & l_dbl_horasTotales & IIf(l_int_minutosTotales > 0, "," & Math.Round(l_int_minutosTotales / 60, 2).ToString().Replace("0,", ""), "") & " Hrs)"
            ElseIf l_obj_evento.a_dat_duracion_hh = #1900-01-01# Then

                Dim l_dat_duracionFin As Date = New Date(fec_fechaHoraInicio_ff.FechaSeleccionada.Year, fec_fechaHoraInicio_ff.FechaSeleccionada.Month, fec_fechaHoraInicio_ff.FechaSeleccionada.Day)
                Dim l_int_dia As Integer = DateDiff(DateInterval.Day, l_obj_evento.a_dat_fechaHoraInicio_ff, Now)
                Dim l_int_hora As Integer = DateDiff(DateInterval.Hour, l_obj_evento.a_dat_fechaHoraInicio_ff, Now) - (l_int_dia * 24)
                Dim l_dbl_horasTotales As Double = DateDiff(DateInterval.Hour, l_obj_evento.a_dat_fechaHoraInicio_ff, Now)
                Dim l_int_minuto As Integer = DateDiff(DateInterval.Minute, l_obj_evento.a_dat_fechaHoraInicio_ff, Now) - (l_int_dia * 24 * 60) - (l_int_hora * 60)
                Dim l_int_minutosTotales As Integer = DateDiff(DateInterval.Minute, l_obj_evento.a_dat_fechaHoraInicio_ff, Now) - (l_dbl_horasTotales * 60)

                l_dat_duracionFin = l_dat_duracionFin.AddDays(l_int_dia)
                l_dat_duracionFin = l_dat_duracionFin.AddHours(l_int_hora)
                l_dat_duracionFin = l_dat_duracionFin.AddMinutes(l_int_minuto)

                fec_duracion.FechaSeleccionada = l_dat_duracionFin
                txt_duracion_dia.Text = l_int_dia

                fec_fechaHoraFin_ff.FechaSeleccionada = Nothing
                lbl_totalHoras.Text = "(" & l_dbl_horasTotales & IIf(l_int_minutosTotales > 0, "," & Math.Round(l_int_minutosTotales / 60, 2).ToString().Replace("0,", ""), "") & " Hrs)"

            End If

            ' Open events keep the status and status date editable and required; closed events
            ' lock them and make them optional, and the observations box follows the same rule.
            If l_obj_evento.a_dat_duracion_hh = #1900-01-01# Then
                bus_estadoEvento.a_bol_deshabilitar = False
                bus_estadoEvento.a_bln_obligatorio = True
                fec_estadoEvento.a_bol_deshabilitar = False
                fec_estadoEvento.a_bln_obligatorio = True
                txt_observacionesEstadoEvento.Enabled = True
            Else
                bus_estadoEvento.a_bol_deshabilitar = True
                bus_estadoEvento.a_bln_obligatorio = False
                fec_estadoEvento.a_bol_deshabilitar = True
                fec_estadoEvento.a_bln_obligatorio = False
                txt_observacionesEstadoEvento.Enabled = False
            End If


            If l_obj_evento.a_dat_fechaHoraEstimada_fh > #1900-01-01# Then
                fec_horaEstimada_fh.FechaSeleccionada = l_obj_evento.a_dat_fechaHoraEstimada_fh
            Else
                fec_horaEstimada_fh.FechaSeleccionada = Nothing

            End If

            ' The event's horometer reading is shown with two decimals.
            Dim l_dbl_horometroEvento As Double = Produccion.f_dbl_horometroEvento(l_obj_evento.a_int_id, web.f_str_empresaActual(equ_trazabilidad.constantes.nombreTabla))
            txt_horometro.Text = String.Format("{0:F}", l_dbl_horometroEvento)
            txt_notas.Text = l_obj_evento.a_str_notas
            bus_equipo.ValorSeleccionado = l_obj_evento.a_int_id_equipo
            bus_equipo.a_str_texto = ""
            bus_motivoEvento.ValorSeleccionado = l_obj_evento.a_int_id_motivoEvento
            bus_motivoEvento.a_str_texto = ""

            bus_usuario.ValorSeleccionado = l_obj_evento.a_int_id_usuario
            bus_usuario.a_str_texto = ""
            bus_estadoEquipo.ValorSeleccionado = l_obj_evento.a_int_id_estadoEquipo

            bus_falla.ValorSeleccionado = l_obj_evento.a_int_id_falla
            bus_causaFalla.ValorSeleccionado = l_obj_evento.a_int_id_falla_causa
            bus_metodoDeteccion.ValorSeleccionado = l_obj_evento.a_int_id_metodoDeteccion

            ' The OT id is taken from the event's trace.
            bus_ot.ValorSeleccionado = Produccion.f_int_otEvento(l_obj_evento.a_int_id, web.f_str_empresaActual(equ_trazabilidad.constantes.nombreTabla))

            ' Assigned after the event's own stored state, so the form shows the equipment's
            ' current state.
            Dim l_obj_equipo As New equ_equipo(l_obj_evento.a_int_id_equipo, -1)
            bus_estadoEquipo.ValorSeleccionado = l_obj_equipo.a_int_id_estadoEquipo


            ' The activity catalogue ids are joined with commas for bus_actividades, which is then
            ' rebound.
            If l_dtt_catalogo.Rows.Count > 0 Then
                l_lista_IDs = samm_logica.Miscelanea.f_str_campoToComas(l_dtt_catalogo, cat_catalogo.constantes.id_catalogo, ",")
                bus_actividades.ValorSeleccionado = l_lista_IDs
                bus_actividades.s_enlazar()
            End If

            s_enlazarGrillaCatalogo(p_int_idRegistro)

            s_enlazarSegunMotivo()

            ' The new-event button shows only while an existing event is loaded.
            Pabnel1.GroupingText = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "editaEvento")
            bti_nuevo.Visible = True
        End If
        lbl_mensajeHorometro.Text = ""
        lbl_mensaje.Text = ""

    End Sub
    ''' <summary>
    ''' Resets every event field to a new-event state. The equipment state defaults to the selected
    ''' equipment's current state, and the catalogue grid is rebound through
    ''' s_enlazarGrillaCatalogo(0). The status date starts disabled while the status search stays
    ''' enabled.
    ''' </summary>
    Private Sub s_limpiarControles()
        lbl_totalHoras.Text = ""
        fec_fechaHoraInicio_ff.FechaSeleccionada = Nothing
        fec_fechaHoraFin_ff.FechaSeleccionada = Nothing
        fec_fechaHoraFin_ff.a_str_prefijo = "fh"
        fec_duracion.FechaSeleccionada = Nothing
        txt_horometro.Text = ""
        txt_notas.Text = ""
        txt_motivoEvento.Text = ""
        txt_duracion_dia.Text = ""
        bus_motivoEvento.s_limpiar()
        bus_usuario.s_limpiar()
        If bus_equipo.ValorSeleccionado > 0 Then
            Dim l_obj_equipo As New equ_equipo(bus_equipo.ValorSeleccionado, web.f_int_usuarioActual)
            bus_estadoEquipo.ValorSeleccionado = l_obj_equipo.a_int_id_estadoEquipo
        Else
            bus_estadoEquipo.s_limpiar()

        End If
        bus_ot.s_limpiar()
        lbl_mensajeHorometro.Text = ""
        lbl_mensaje.Text = ""
        bus_falla.s_limpiar()
        bus_causaFalla.s_limpiar()
        bus_metodoDeteccion.s_limpiar()
        bus_actividades.s_limpiar()
        s_enlazarGrillaCatalogo(0)
        fec_horaEstimada_fh.FechaSeleccionada = Nothing
        fec_horaEstimada_fh.a_str_prefijo = "fh"
        fec_duracion.FechaSeleccionada = Nothing
        fec_duracion.a_str_prefijo = "hh"
        rbl_tipoEvento.SelectedIndex = -1
        rbl_afectaCliente.SelectedIndex = -1
        bus_estadoEvento.s_limpiar()
        bus_sistema.s_limpiar()
        fec_estadoEvento.FechaSeleccionada = Nothing
        fec_estadoEvento.a_str_prefijo = "fh"
        txt_observacionesEstadoEvento.Text = ""

        bus_estadoEvento.a_bol_deshabilitar = False
        fec_estadoEvento.a_bol_deshabilitar = True
        txt_observacionesEstadoEvento.Enabled = True
    End Sub

    ''' <summary>
    ''' Fills the catalogue grid. While an event is selected, its active catalogue rows are listed.
    ''' If it has none, or for a new event, the catalogue items of the active obras linked to the
    ''' equipment are listed with id 0 and blank values, so s_actualizarCatalogo inserts them.
    ''' </summary>
    Public Sub s_enlazarGrillaCatalogo(ByVal p_idEvento As Integer)
        Dim l_dtt_obras As DataTable
        If (a_int_idRegistroSeleccionado > 0) Then

            l_dtt_obras = dis_evento_catalogo.f_dttdis_evento_catalogos("active=1 and id_evento=" & p_idEvento, "cat_catalogo_id_subtipoCatalogo", "id,id as idObra,cantidad,cat_catalogo_catalogo as catalogo,cat_catalogo_id_subtipoCatalogo as subtipo,valorUnitario,total,equipoauxiliar,id_catalogo,observaciones", web.f_str_empresaActual(dis_evento.constantes.nombreTabla))
            If l_dtt_obras.Rows.Count = 0 Then
                l_dtt_obras = dis_obra_catalogo.f_dttdis_obra_catalogos("active=1 and id_obra in (select id_obra from dis_obra_equipo where active=1 and id_equipo=" & bus_equipo.ValorSeleccionado & ")", "cat_catalogo_id_subtipoCatalogo", "0 as id,id as idObra,'' as cantidad,'' as valorUnitario,'' as total,0 as equipoauxiliar,cat_catalogo_catalogo as catalogo,cat_catalogo_id_subtipoCatalogo as subtipo,id_catalogo,'' as observaciones", web.f_str_empresaActual("dis_obra"))
            End If
        Else
            l_dtt_obras = dis_obra_catalogo.f_dttdis_obra_catalogos("active=1 and id_obra in (select id_obra from dis_obra_equipo where active=1 and id_equipo=" & bus_equipo.ValorSeleccionado & ")", "cat_catalogo_id_subtipoCatalogo", "0 as id,id as idObra,'' as cantidad,'' as valorUnitario,'' as total,0 as equipoauxiliar,cat_catalogo_catalogo as catalogo,cat_catalogo_id_subtipoCatalogo as subtipo,id_catalogo,'' as observaciones", web.f_str_empresaActual("dis_obra"))
        End If
        ' The return value is not used, because f_dtt_agruparXsubtipoCatalogo inserts its heading
        ' rows into this same table.
        f_dtt_agruparXsubtipoCatalogo(l_dtt_obras)
        grd_catalogo.DataSource = l_dtt_obras
        grd_catalogo.DataBind()

    End Sub

    ''' <summary>
    ''' Writes the grid's quantities, unit values, auxiliary flags and observations back. An lbl_id
    ''' above 0 updates that dis_evento_catalogo row. An lbl_id of 0 inserts a new row under the
    ''' selected event for the catalogue id in lbl_idcatalogo. Heading rows carry -1 and are
    ''' skipped. Text that fails to parse is saved as 0.
    ''' </summary>
    Private Sub s_actualizarCatalogo()
        For Each l_grd_registro As GridViewRow In grd_catalogo.Rows
            Dim l_int_idRegistro As Integer = CType(l_grd_registro.FindControl("lbl_id"), Label).Text
            Dim l_dbl_cantidad As Double
            Dim l_dbl_valorUnitario As Double

            Double.TryParse(CType(l_grd_registro.FindControl("txt_cantidad"), TextBox).Text, l_dbl_cantidad)
            Double.TryParse(CType(l_grd_registro.FindControl("txt_valorUnitario"), TextBox).Text, l_dbl_valorUnitario)
            If l_int_idRegistro > 0 Then
                Dim l_obj_catalogo As New dis_evento_catalogo(l_int_idRegistro, web.f_int_usuarioActual)
                l_obj_catalogo.a_dbl_cantidad = l_dbl_cantidad
                l_obj_catalogo.a_dbl_valorUnitario = l_dbl_valorUnitario
                l_obj_catalogo.a_bol_equipoAuxiliar = CType(l_grd_registro.FindControl("chb"), CheckBox).Checked
                l_obj_catalogo.a_str_observaciones = CType(l_grd_registro.FindControl("txt_observaciones"), TextBox).Text
                l_obj_catalogo.f_strActualizar(Nothing)
            ElseIf l_int_idRegistro > -1 Then
                Dim l_obj_catalogo As New dis_evento_catalogo(web.f_int_usuarioActual)
                l_obj_catalogo.a_dbl_cantidad = l_dbl_cantidad
                l_obj_catalogo.a_dbl_valorUnitario = l_dbl_valorUnitario
                l_obj_catalogo.a_bol_equipoAuxiliar = CType(l_grd_registro.FindControl("chb"), CheckBox).Checked
                l_obj_catalogo.a_str_observaciones = CType(l_grd_registro.FindControl("txt_observaciones"), TextBox).Text
                l_int_idRegistro = CType(l_grd_registro.FindControl("lbl_idcatalogo"), Label).Text
                l_obj_catalogo.a_int_id_catalogo = l_int_idRegistro
                l_obj_catalogo.a_int_id_evento = Me.a_int_idRegistroSeleccionado
                l_obj_catalogo.f_strInsertar(web.f_str_licencia(True), web.f_str_empresaActual("dis_obra"), Nothing)

            End If

        Next
    End Sub


    ''' <summary>
    ''' Inserts a heading row before each run of equal subtipo values, so the rows must already be
    ''' sorted by subtype, as both queries here sort them. Headings carry -1 for subtipo, id and the
    ''' numeric columns, and the subtype name in catalogo. Example: subtypes 3, 3, 5 become heading
    ''' 3, 3, 3, heading 5, 5. Because the run tracker starts at 0, leading rows with subtype 0 get
    ''' no heading. The table is changed in place and also returned.
    ''' </summary>
    Private Function f_dtt_agruparXsubtipoCatalogo(ByVal p_dtt As DataTable) As DataTable

        Dim l_int_subtipo As Integer = 0
        Dim i As Int32 = 0

        While i < p_dtt.Rows.Count
            Dim l_drw_sub As DataRow = p_dtt.Rows(i)

            If l_int_subtipo <> l_drw_sub.Item("subtipo") Then

                l_int_subtipo = l_drw_sub.Item("subtipo")
                l_drw_sub = p_dtt.NewRow
                l_drw_sub.Item("subtipo") = "-1"
                l_drw_sub.Item("catalogo") = New cat_subtipoCatalogo(l_int_subtipo, -1).a_str_subtipoCatalogo
                l_drw_sub.Item("id") = "-1"
                l_drw_sub.Item("cantidad") = "-1"
                l_drw_sub.Item("valorUnitario") = "-1"
                l_drw_sub.Item("total") = "-1"
                l_drw_sub.Item("equipoauxiliar") = False

                p_dtt.Rows.InsertAt(l_drw_sub, i)
            End If
            i += 1
        End While

        Return p_dtt
    End Function

    ''' <summary>
    ''' Builds the dash-separated suggestion list for client sugerirHorometro: the previous reading,
    ''' then every non-correction reading logged that day, newest first, each followed by '-'. With
    ''' no readings at all, the value is --.
    ''' </summary>
    Private Sub s_establecerHorometrosSugeridos(ByVal p_dat_fecha As Date, ByVal p_int_idEquipo As Integer)

        Dim l_dtt As DataTable
        Dim l_str_sugerido As String = ""

        l_str_sugerido = f_str_horometroXfechaAnterior(p_dat_fecha, p_int_idEquipo) & "-"

        l_dtt = equ_trazabilidad.f_dttequ_trazabilidades("id_tipoTrazabilidad<>" & enu_tipoTrazabilidad.correccion & " and " _
                                               & equ_trazabilidad.constantes.id_equipo & "=" & p_int_idEquipo & " and " _
                                               & equ_trazabilidad.constantes.fecha_ff & ">=" & Quavavan.f_str_fechaBD(p_dat_fecha) & " and " _
                                               & equ_trazabilidad.constantes.fecha_ff & "<" & Quavavan.f_str_fechaBD(p_dat_fecha.AddDays(1)), equ_trazabilidad.constantes.fecha_ff & " desc", "id," & equ_trazabilidad.constantes.fecha_ff & "," & equ_trazabilidad.constantes.horometro, web.f_str_empresaActual("euq_trazabilidad"))

        Dim l_drw_dato As DataRow
        For Each l_drw_dato In l_dtt.Rows
            l_str_sugerido &= l_drw_dato.Item(equ_trazabilidad.constantes.horometro) & " (" & l_drw_dato.Item(equ_trazabilidad.constantes.fecha_ff) & ")" & "-"
        Next
        hdd_horometro.Value = l_str_sugerido
    End Sub

    ''' <summary>
    ''' Builds calendar tooltips for the equipment's events that start within four months of the
    ''' shown month. Each event is filed under its configured day, so a start before the
    ''' horaInicioTurnoXHorometro time counts toward the previous date. Example with 06:30: 11 March
    ''' 06:10 and 05:50 go to 10 March, while 07:00 stays on 11 March. Dates and captions are kept
    ''' in two parallel lists with matching positions.
    ''' </summary>
    Private Sub s_establecerToolTipEnCalendario()
        Dim l_int_idEquipo As Integer = bus_equipo.ValorSeleccionado

        If l_int_idEquipo > 0 Then
            Dim l_dat_fechaHora As Date
            Dim l_dat_fechaInicio As Date = cal_calendario.a_dat_fechaMostrada
            Dim l_dat_fechaFin As Date = l_dat_fechaInicio.AddMonths(4)
            Dim l_arr_fecha As ArrayList
            Dim l_dtt_eventos As DataTable

            Dim l_dtt_config As DataTable = gen_config.f_dttgen_configes("config='" & enu_config.horaInicioTurnoXHorometro.ToString & "'", "", "valor", web.f_str_empresaActual("gen_config"))
            Dim l_str_valorConfig As String = "00:00"

            If l_dtt_config.Rows.Count > 0 Then
                l_str_valorConfig = l_dtt_config.Rows(0).Item("valor")
            End If

            l_dtt_eventos = dis_evento.f_dttdis_eventos(dis_evento.constantes.fechaHoraInicio_ff & ">=" & Quavavan.f_str_fechaBD(l_dat_fechaInicio) & " and " & dis_evento.constantes.fechaHoraInicio_ff & "<=" & Quavavan.f_str_fechaBD(l_dat_fechaFin) & " and " & dis_evento.constantes.id_equipo & "=" & l_int_idEquipo, dis_evento.constantes.fechaHoraInicio_ff, "id," & dis_evento.constantes.evento & "," & dis_evento.constantes.fechaHoraInicio_ff & " as fecha, " & dis_evento.constantes.duracion_hh & " as horaFin", web.f_str_empresaActual(dis_evento.constantes.nombreTabla))

            l_arr_fecha = New ArrayList
            Dim l_arr_titulo As New ArrayList

            For Each l_drw_evento As DataRow In l_dtt_eventos.Rows
                l_dat_fechaHora = l_drw_evento.Item("fecha")
                If l_dat_fechaHora.Hour = l_str_valorConfig.Split(":")(0) Then
                    If l_dat_fechaHora.Minute < l_str_valorConfig.Split(":")(1) Then
                        l_dat_fechaHora = l_dat_fechaHora.AddDays(-1)
                    End If
                Else
                    If l_dat_fechaHora.Hour < l_str_valorConfig.Split(":")(0) Then
                        l_dat_fechaHora = l_dat_fechaHora.AddDays(-1)
                    End If
                End If

                ' Converts to a dd/MM/yyyy string and back to drop the time, so events on the same
                ' date match in Contains and IndexOf.
                l_dat_fechaHora = Format(l_dat_fechaHora, "dd/MM/yyyy")

                ' For a date already listed, the caption is appended after a line break at the
                ' same position in l_arr_titulo.
                If l_arr_fecha.Contains(l_dat_fechaHora) Then
                    Dim l_int_pos As Integer = l_arr_fecha.IndexOf(l_dat_fechaHora)

                    ' Events without an end, stored as 1900-01-01 or empty, get their caption in
                    ' red.
                    If (l_drw_evento("horaFin") = #1/1/1900# Or l_drw_evento("horaFin") = Nothing) Then
                        ' Captions are HTML-encoded before they go inside the markup.
                        l_arr_titulo(l_int_pos) &= " <br /><span style='color:#FF8888'> " & Server.HtmlEncode(Convert.ToString(l_drw_evento.Item("evento"))) & "</span>"
                    Else
                        l_arr_titulo(l_int_pos) &= " <br /> " & Server.HtmlEncode(Convert.ToString(l_drw_evento.Item("evento")))
                    End If


                Else
                    l_arr_fecha.Add(l_dat_fechaHora)
                    If (l_drw_evento("horaFin") = #1/1/1900# Or l_drw_evento("horaFin") = Nothing) Then
                        l_arr_titulo.Add("<span style='color:#FF8888'> " & Server.HtmlEncode(Convert.ToString(l_drw_evento.Item("evento"))) & "</span>")
                    Else
                        l_arr_titulo.Add(Server.HtmlEncode(Convert.ToString(l_drw_evento.Item("evento"))))
                    End If


                End If

            Next
            ' Both lists are handed over together; position n in one belongs to position n in the
            ' other.
            cal_calendario.a_strV_ToolTipXDia = l_arr_titulo
            cal_calendario.a_datV_fechasToolTip = l_arr_fecha
            cal_calendario.a_bol_mostrarToolTip = True

        End If
    End Sub

    Protected Sub chb_guardarEvento_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chb_guardarEvento.CheckedChanged
        s_habilitarValidadores(chb_guardarEvento.Checked)
    End Sub

    ''' <summary>
    ''' Sets required flags from the checkbox. Motive, start, user, equipment state, horometer,
    ''' status and status date follow it, while duration, end and estimated time are never required.
    ''' The s_inicializarControlesEventoparaAlquiler call runs last, so for motive, status and
    ''' status date its setting replaces the checkbox one: required when
    ''' f_int_obtenerAlquilerActualEquipo returns 0, optional otherwise.
    ''' </summary>
    Private Sub s_habilitarValidadores(ByVal p_bol_habilitar As Boolean)

        bus_motivoEvento.a_bln_obligatorio = p_bol_habilitar
        bus_motivoEvento.s_enlazar()
        fec_fechaHoraInicio_ff.a_bln_obligatorio = p_bol_habilitar

        fec_duracion.a_bln_obligatorio = False
        fec_fechaHoraFin_ff.a_bln_obligatorio = False
        fec_horaEstimada_fh.a_bln_obligatorio = False
        bus_usuario.a_bln_obligatorio = p_bol_habilitar
        bus_usuario.s_enlazar()
        bus_estadoEquipo.a_bln_obligatorio = p_bol_habilitar
        bus_estadoEquipo.s_enlazar()
        rfv_horometro.Enabled = p_bol_habilitar

        bus_estadoEvento.a_bln_obligatorio = p_bol_habilitar
        fec_estadoEvento.a_bln_obligatorio = p_bol_habilitar

        s_inicializarControlesEventoparaAlquiler(New doc_Alquiler().f_int_obtenerAlquilerActualEquipo(bus_equipo.ValorSeleccionado) <> 0)

    End Sub


    ''' <summary>
    ''' Reloads the same URL with a fresh GET, dropping postback state, so the page starts as on a
    ''' first request with the same query values.
    ''' </summary>
    Protected Sub bti_nuevo__Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles bti_nuevo_.Click
        Response.Redirect(Request.RawUrl)

    End Sub

    Protected Sub bus_motivoEvento_seleccionar(ByVal sender As Object, ByVal e As System.EventArgs) Handles bus_motivoEvento.seleccionar
        s_enlazarSegunMotivo()
    End Sub

    ''' <summary>
    ''' Sets up each event row: a delete confirmation, notes cut to 40 characters with the full text
    ''' as a tooltip, and click selection. Every cell writes its column index into hdd_numCol. The
    ''' row handler runs after the cell's handler as the click bubbles up, and it posts Select$ for
    ''' the row unless that index is the button column. Example: with the delete button in column 7,
    ''' a click there stores 7 and the row is not selected.
    ''' </summary>
    Protected Sub grd_evento_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grd_evento.RowDataBound

        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim l_bti_eliminar As BotonImagen
            l_bti_eliminar = e.Row.FindControl("bti_eliminar")
            l_bti_eliminar.OnClientClick = "if(!confirm('" & Resources.res_mensajes.confirmarEliminacion & "'))return false;"

            Dim l_lbl_notas As Label
            l_lbl_notas = e.Row.FindControl("lbl_notas")

            If l_lbl_notas.Text.Length > 40 Then
                l_lbl_notas.ToolTip = l_lbl_notas.Text
                l_lbl_notas.Text = Left(l_lbl_notas.Text, 40)
            End If

            Dim l_int_colBoton As Integer = 0
            For l_int_columna As Integer = 0 To grd_evento.Columns.Count - 1
                e.Row.Cells(l_int_columna).Attributes.Item("onclick") = "document.getElementById('" & hdd_numCol.ClientID & "').value='" & l_int_columna & "';"
                ' The button column is the last column whose second child control is a
                ' BotonImagen, or 0 when none is found.
                If e.Row.Cells(l_int_columna).Controls.Count > 1 AndAlso e.Row.Cells(l_int_columna).Controls(1).GetType = GetType(BotonImagen) Then
                    l_int_colBoton = l_int_columna
                End If
            Next

            e.Row.Attributes.Item("OnClick") = "if(document.getElementById('" & hdd_numCol.ClientID & "').value!='" & l_int_colBoton & "'){" & Page.ClientScript.GetPostBackClientHyperlink(grd_evento, "Select$" & e.Row.RowIndex) & "}"

        End If
    End Sub

    ''' <summary>
    ''' Deletes the event whose id is in the row's lbl_id. An error text is shown; on success the
    ''' whole day is rebound, which also clears the form.
    ''' </summary>
    Protected Sub grd_evento_RowDeleting(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewDeleteEventArgs) Handles grd_evento.RowDeleting
        Dim l_str_resultado As String = ""
        l_str_resultado = Produccion.f_str_eliminarEvento(CType(grd_evento.Rows(e.RowIndex).FindControl("lbl_id"), Label).Text, web.f_str_empresaActual, web.f_int_usuarioActual)
        If l_str_resultado <> "" Then
            lbl_mensajeHorometro.Text = l_str_resultado
        Else
            s_enlazarFecha(fec_fecha.FechaSeleccionada)
        End If
    End Sub

    ''' <summary>
    ''' Selecting a row loads its event and enables fault printing for that event's id.
    ''' </summary>
    Protected Sub grd_evento_SelectedIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewSelectEventArgs) Handles grd_evento.SelectedIndexChanging
        Dim l_lbl_id As Label = grd_evento.Rows(e.NewSelectedIndex).FindControl("lbl_id")

        s_enlazar(l_lbl_id.Text)
        bti_impresionFalla.Enabled = True
        bti_impresionFalla.OnClientClick = "javascript: popup_ventanaNuevo('dis_evento','imp',null,null,'&id=" & l_lbl_id.Text & "');return false;"

    End Sub

    ''' <summary>
    ''' The chosen failure text becomes the event description.
    ''' </summary>
    Protected Sub bus_falla_seleccionar(ByVal sender As Object, ByVal e As System.EventArgs) Handles bus_falla.seleccionar
        txt_motivoEvento.Text = bus_falla.TextoSeleccionado
    End Sub

    ''' <summary>
    ''' Reads conOt from appSettings and converts the string implicitly to Boolean, so values such
    ''' as true or false work. A missing key, or a value that cannot be converted, throws and yields
    ''' True, which shows the OT search.
    ''' </summary>
    Private Function f_bol_tieneOT() As Boolean
        Try
            Dim l_obj_configuracion As System.Configuration.AppSettingsReader = New System.Configuration.AppSettingsReader()
            Dim l_bol_conOT As Boolean = l_obj_configuracion.GetValue("conOt", GetType(System.String))
            Return l_bol_conOT
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Adjusts the form to the chosen motive. The description is set to the motive text when empty,
    ''' or replaced when it equals any motive name, so user text is kept but an earlier motive name
    ''' is swapped. For failure motives, the failure fields show, failure becomes required and user
    ''' optional, and the a_int_id_usuario_tecnico of the equipment's ter_sucursal is preselected
    ''' when set. Otherwise the failure fields hide and the user is required.
    ''' </summary>
    Private Sub s_enlazarSegunMotivo()
        If bus_motivoEvento.ValorSeleccionado > 0 Then
            Dim l_bln_esFalla As Boolean = Produccion.f_bln_motivoEsFalla(bus_motivoEvento.ValorSeleccionado)

            If txt_motivoEvento.Text = "" Then
                txt_motivoEvento.Text = bus_motivoEvento.TextoSeleccionado
            Else
                Dim l_dtt_motivoEventos As DataTable
                ' Quotes are doubled so the text stays inside the SQL string literal.
                l_dtt_motivoEventos = dis_motivoEvento.f_dttdis_motivoEventos("motivoEvento='" & txt_motivoEvento.Text.Replace("'", "''") & "'", "", "id,motivoEvento", web.f_str_empresaActual(dis_evento.constantes.nombreTabla))

                If l_dtt_motivoEventos.Rows.Count > 0 Then
                    txt_motivoEvento.Text = bus_motivoEvento.TextoSeleccionado
                End If

            End If

            If bus_equipo.ValorSeleccionado > 0 And l_bln_esFalla Then
                Dim l_obj_equipo As New equ_equipo(bus_equipo.ValorSeleccionado, web.f_int_usuarioActual)
                If l_obj_equipo.a_int_id_sucursal > 0 Then
                    Dim l_obj_Sucursal As New ter_sucursal(l_obj_equipo.a_int_id_sucursal, web.f_int_usuarioActual)
                    If l_obj_Sucursal.a_int_id_usuario_tecnico > 0 Then
                        bus_usuario.ValorSeleccionado = l_obj_Sucursal.a_int_id_usuario_tecnico
                    End If
                End If
            End If
            lbl_falla.Visible = l_bln_esFalla
            lbl_causa.Visible = l_bln_esFalla
            lbl_metodoDeteccion.Visible = l_bln_esFalla

            bus_falla.Visible = l_bln_esFalla
            bus_causaFalla.Visible = l_bln_esFalla
            bus_metodoDeteccion.Visible = l_bln_esFalla

            lbl_duracion.CssClass = "lbl"
            ' "lbl" plus "obligatorio" gives the lblobligatorio class used for required captions.
            lbl_id_usuario.CssClass = "lbl" & IIf(l_bln_esFalla = False, "obligatorio", "")
            lbl_fechaHoraFin_ff.CssClass = "lbl"
            lbl_falla.CssClass = "lbl" & IIf(l_bln_esFalla, "obligatorio", "")

            bus_falla.a_bln_obligatorio = l_bln_esFalla
            bus_usuario.a_bln_obligatorio = Not l_bln_esFalla

            fec_duracion.a_bln_obligatorio = False
            fec_fechaHoraFin_ff.a_bln_obligatorio = False


            bus_falla.s_enlazar()
            bus_causaFalla.s_enlazar()
            bus_usuario.s_enlazar()
        Else
            lbl_falla.Visible = False
            lbl_causa.Visible = False
            lbl_metodoDeteccion.Visible = False

            lbl_duracion.CssClass = "lbl"
            lbl_id_usuario.CssClass = "lblobligatorio"
            lbl_fechaHoraFin_ff.CssClass = "lbl"

            bus_falla.Visible = False
            bus_causaFalla.Visible = False
            bus_metodoDeteccion.Visible = False

            bus_falla.a_bln_obligatorio = False
            bus_usuario.a_bln_obligatorio = True

            fec_duracion.a_bln_obligatorio = False
            fec_fechaHoraFin_ff.a_bln_obligatorio = False

            bus_usuario.s_enlazar()
        End If


    End Sub

    ''' <summary>
    ''' Marks days for the calendar by adding an estilo column set to the evento colour and cutting
    ''' each fecha to its date. The table is changed in place and returned.
    ''' </summary>
    Private Function f_dtt_estiloGrilla(ByVal p_dtt_fechas As DataTable) As DataTable
        p_dtt_fechas.Columns.Add("estilo", GetType(Integer))

        For Each l_drw_fila As DataRow In p_dtt_fechas.Rows
            l_drw_fila.Item("estilo") = web.enu_coloresCalendario.evento
            l_drw_fila.Item("fecha") = CDate(l_drw_fila.Item("fecha")).Date
        Next

        Return p_dtt_fechas
    End Function

    ''' <summary>
    ''' Lists the equipment's open events from 1900-01-01 up to four months after the shown month.
    ''' When there are any, the panel, save button and state search are shown, with the state search
    ''' set to the equipment's current state. Header captions are set after DataBind because
    ''' HeaderRow exists only once the grid is bound. When there are none, the state search is
    ''' hidden and made optional.
    ''' </summary>
    Private Sub s_enlazarGrillaEventosAbiertos()

        Dim l_dtt_eventosAbiertos As DataTable = Produccion.f_dtt_eventosAbiertosEquipo(bus_equipo.ValorSeleccionado, CDate("01/01/1900"), cal_calendario.a_dat_fechaMostrada.AddMonths(4), web.f_str_empresaActual)

        Dim l_obj_equipo As New equ_equipo(bus_equipo.ValorSeleccionado, web.f_int_usuarioActual)

        If l_dtt_eventosAbiertos.Rows.Count > 0 Then
            pnl_eventosAbiertos.Visible = True
            pnl_eventosAbiertos.GroupingText = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "eventosAbiertos")

            grd_eventosAbiertos.DataSource = l_dtt_eventosAbiertos
            grd_eventosAbiertos.DataBind()
            bti_guardarEventosAbiertos.Visible = True
            CType(grd_eventosAbiertos.HeaderRow.FindControl("lbl_cabeceraEventoAbierto"), Label).Text = web.f_str_textoDesdeArchivoRecurso("res_campoGrilla", dis_evento_catalogo.constantes.nombreTabla & "_" & dis_evento_catalogo.constantes.id_evento)
            CType(grd_eventosAbiertos.HeaderRow.FindControl("lbl_horaEventoAbierto"), Label).Text = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "fechaHoraFin")
            CType(grd_eventosAbiertos.HeaderRow.FindControl("lbl_horaInicioEventoAbierto"), Label).Text = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "fechaInicio")
            lbl_estadoEquipoEventosAbiertos.Text = web.f_str_textoDesdeArchivoRecurso("res_metadata", "equ_estadoequipo_estadoequipo")
            lbl_estadoEquipoEventosAbiertos.Visible = True
            bus_estadoEquipoEventosAbiertos.Visible = True

            bus_estadoEquipoEventosAbiertos.ValorSeleccionado = l_obj_equipo.a_int_id_estadoEquipo
            bus_estadoEquipoEventosAbiertos.s_enlazar()
        Else
            pnl_eventosAbiertos.Visible = False
            bti_guardarEventosAbiertos.Visible = False
            lbl_estadoEquipoEventosAbiertos.Visible = False
            bus_estadoEquipoEventosAbiertos.Visible = False
            bus_estadoEquipoEventosAbiertos.a_bln_obligatorio = False
        End If
    End Sub

    ''' <summary>
    ''' Closes open events from the grid. Each row with a real end picker value gets an end on the
    ''' page's selected date at the picker's hour; minutes and the picker's own date are ignored.
    ''' Example: page date 12 March and picker 15:45 give 12 March 15:00. The end must come after
    ''' the event's start; otherwise fechaIncorrecta is shown with the start date. Both grids are
    ''' rebound at the end.
    ''' </summary>
    Protected Sub bti_guardarEventosAbiertos_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles bti_guardarEventosAbiertos.Click
        Dim l_obj_equipo As New equ_equipo(bus_equipo.ValorSeleccionado, web.f_int_usuarioActual)
        Dim l_obj_evento As dis_evento
        Dim l_str_resultado As String = ""
        lbl_mensajeEventoAbierto.Text = ""

        For Each l_grd_fila As GridViewRow In grd_eventosAbiertos.Rows
            Dim l_fec_fechaHoraFinEventoAbierto As samm_controles.controles_general_fechaAvanzada = l_grd_fila.FindControl("fec_fechaHoraFinEventoAbierto")

            ' Rows whose picker holds 1900-01-01 or Date.MinValue are left untouched.
            If l_fec_fechaHoraFinEventoAbierto.FechaSeleccionada <> #1/1/1900# And l_fec_fechaHoraFinEventoAbierto.FechaSeleccionada <> Date.MinValue Then

                Dim l_lbl_idEvento As Label = l_grd_fila.FindControl("lbl_idEventoAbierto")
                Dim l_lbl_fechaInicioEvento As Label = l_grd_fila.FindControl("lbl_fechaInicioEventoAbierto")

                l_obj_evento = New dis_evento(l_lbl_idEvento.Text, web.f_int_usuarioActual)

                If l_obj_evento.a_dat_fechaHoraInicio_ff < fec_fecha.FechaSeleccionada.Date.AddHours(l_fec_fechaHoraFinEventoAbierto.FechaSeleccionada.Hour) Then
                    l_obj_evento.a_dat_duracion_hh = fec_fecha.FechaSeleccionada.Date.AddHours(l_fec_fechaHoraFinEventoAbierto.FechaSeleccionada.Hour)
                    l_str_resultado = l_obj_evento.f_strActualizar(Nothing)

                    ' The first status row returned for the event is synchronised with the new
                    ' dates.
                    Dim l_dtt_estadoEvento As DataTable = dis_evento_estadoEvento.f_dttdis_evento_estadoEventos(dis_evento_estadoEvento.constantes.id_evento & "=" & l_obj_evento.a_int_id, "", "id", web.f_str_empresaActual(dis_evento_estadoEvento.constantes.nombreTabla))
                    Dim l_obj_estadoEvento As New dis_evento_estadoEvento(l_dtt_estadoEvento.Rows(0).Item("id"), web.f_int_usuarioActual)
                    Produccion.f_str_sincronizarFechasIniciales(l_obj_estadoEvento, l_obj_evento, False)

                    ' Each closed event also sets the equipment to the state chosen above the
                    ' grid.
                    l_obj_equipo.a_int_id_estadoEquipo = bus_estadoEquipoEventosAbiertos.ValorSeleccionado
                    l_str_resultado &= l_obj_equipo.f_strActualizar(Nothing)

                    Dim l_obj_estadoEquipo As New equ_estadoEquipo(l_obj_equipo.a_int_id_estadoEquipo, -1)
                    lbl_estadoActual.Text = l_obj_estadoEquipo.a_str_estadoEquipo


                Else
                    lbl_mensajeEventoAbierto.Text = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "fechaIncorrecta") & ": " & l_lbl_fechaInicioEvento.Text

                End If

            End If

        Next
        ' A non-empty result is a res_mensajes key, and its text replaces any date message set in
        ' the loop.
        If l_str_resultado <> "" Then
            lbl_mensajeEventoAbierto.Text = web.f_str_textoDesdeArchivoRecurso("res_mensajes", l_str_resultado)
        End If
        s_enlazarGrillaEventosAbiertos()
        s_enlazarGrilla(fec_fecha.FechaSeleccionada)


    End Sub

    ''' <summary>
    ''' Opens pop_historicoEstatus in the inner popup, with the selected event id from ViewState as
    ''' its parameter.
    ''' </summary>
    Protected Sub bti_historicoEstatus_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        With popInterno
            .a_str_control = "../controles/dis/pop_historicoEstatus.ascx"
            .a_str_titulo = web.f_str_textoDesdeArchivoRecurso("res_etiquetas_dis", "pop_historicoEstatus")
            .a_str_parametro = ViewState("a_int_idRegistroSeleccionado")
            .a_bol_visible = True
        End With
    End Sub

    ''' <summary>
    ''' Callers pass True when f_int_obtenerAlquilerActualEquipo is non-zero. True makes system,
    ''' status, motive and status date optional and gives their captions the plain lbl style; False
    ''' makes them required with lblobligatorio.
    ''' </summary>
    Private Sub s_inicializarControlesEventoparaAlquiler(ByVal p_bol As Boolean)
        bus_sistema.a_bln_obligatorio = Not p_bol
        bus_estadoEvento.a_bln_obligatorio = Not p_bol
        bus_motivoEvento.a_bln_obligatorio = Not p_bol
        fec_estadoEvento.a_bln_obligatorio = Not p_bol
        If p_bol Then
            lbl_estadoEvento.CssClass = "lbl"
            lbl_id_motivoEvento.CssClass = "lbl"
            lbl_sistema.CssClass = "lbl"
        Else
            lbl_estadoEvento.CssClass = "lblobligatorio"
            lbl_id_motivoEvento.CssClass = "lblobligatorio"
            lbl_sistema.CssClass = "lblobligatorio"
        End If
    End Sub

End Class
