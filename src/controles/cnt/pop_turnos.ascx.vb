Imports samm_web
Imports capadatos.samm_datos

Namespace Global.samm_componentes

    ''' <summary>
    ''' Hour-meter readings by shift (table dis_turno) for one equipment and day. f_str_guardar writes each typed
    ''' reading at its shift's start hour.
    ''' </summary>
    Public Class controles_cnt_pop_turnos
        Inherits UserControl

        Protected WithEvents pnl_turnos As Panel
        Protected WithEvents grd_turnos As GridView
        Protected WithEvents lbl_mensaje As Label

        Private ReadOnly Property a_dat_fecha() As Date
            Get
                ' Today until s_establecerFecha stores a date, of which only the day part is kept.
                Return IIf(ViewState("f") Is Nothing, Today, ViewState("f"))
            End Get
        End Property

        Private ReadOnly Property a_int_idEquipo() As Integer
            Get
                ' 0 until s_establecerParametro runs.
                Return IIf(ViewState("e") Is Nothing, 0, ViewState("e"))
            End Get
        End Property

        ''' <summary>
        ''' Each setter rebinds at once, so setting date and equipment binds twice; only the last
        ''' call sees both.
        ''' </summary>
        Public Sub s_establecerFecha(ByVal p_dat As Date)
            ViewState("f") = p_dat.Date
            s_enlazar()
        End Sub

        Public Sub s_establecerParametro(ByVal p_int_idEquipo As Integer)
            ViewState("e") = p_int_idEquipo
            s_enlazar()
        End Sub

        Public Sub s_limpiarControles()
            For Each l_grd_fila As GridViewRow In grd_turnos.Rows
                ' Clears only the typed boxes; the registrado values stay until the next bind.
                CType(l_grd_fila.FindControl("txt_horometro"), TextBox).Text = ""
            Next
            lbl_mensaje.Text = ""
        End Sub

        ''' <summary>
        ''' Lists the shifts with the reading already written for each on that day.
        ''' </summary>
        Private Sub s_enlazar()
            Dim l_dtt As DataTable = entidad.f_dtt_seleccionar("dis_turno", "", "horaInicio", "id,turno,horaInicio", web.f_str_empresaActual())
            ' Readings of type turno in the half-open day from fecha to fecha plus one day, passed
            ' as parameters rather than literals.
            Dim l_dtt_lecturas As DataTable = entidad.f_dtt_seleccionar("equ_trazabilidad", "id_equipo=@p0 and id_tipoTrazabilidad=@p1 and fecha_ff>=@p2 and fecha_ff<@p3", "fecha_ff", "fecha_ff,horometro", web.f_str_empresaActual(), a_int_idEquipo, CInt(enu_tipoTrazabilidad.turno), a_dat_fecha, a_dat_fecha.AddDays(1))
            l_dtt.Columns.Add("registrado")
            For Each l_drw As DataRow In l_dtt.Rows
                For Each l_drw_lectura As DataRow In l_dtt_lecturas.Rows
                    ' A reading counts only if its time equals the shift start exactly: a shift at
                    ' 06:00 matches a reading stored on the chosen day at 06:00 but not one at
                    ' 06:01; when several match, the last by fecha_ff wins.
                    If l_drw_lectura("fecha_ff") = f_dat_inicioTurno(l_drw("horaInicio")) Then l_drw("registrado") = l_drw_lectura("horometro")
                Next
            Next
            grd_turnos.DataSource = l_dtt
            grd_turnos.DataBind()
        End Sub

        Private Function f_dat_inicioTurno(ByVal p_str_hora As String) As Date
            ' TimeSpan.Parse reads the horaInicio text, from the bound column or the row label;
            ' "06:00" adds six hours to the day.
            Return a_dat_fecha.Add(TimeSpan.Parse(p_str_hora))
        End Function

        ''' <summary>
        ''' "" when nothing was typed or every reading was saved; otherwise the reason, also shown here.
        ''' </summary>
        Public Function f_str_guardar() As String
            Dim l_bol_guardado As Boolean = False
            For Each l_grd_fila As GridViewRow In grd_turnos.Rows
                Dim l_str_horometro As String = CType(l_grd_fila.FindControl("txt_horometro"), TextBox).Text.Trim
                ' Blank rows are skipped, so an empty grid or no typed values return "" without
                ' writing.
                If l_str_horometro = "" Then Continue For
                Dim l_dat_fecha As Date = f_dat_inicioTurno(CType(l_grd_fila.FindControl("lbl_horaInicio"), Label).Text)
                ' A non-empty result is a res_mensajes key, shown and returned like an insert
                ' failure.
                Dim l_str_resultado As String = samm_logica.Equipo.f_str_horometroValido(l_str_horometro, a_int_idEquipo, l_dat_fecha)
                If l_str_resultado = "" Then
                    ' Id 0 starts a new row, so unset ids such as id_evento and id_ot are written
                    ' as 0.
                    Dim l_obj_trazabilidad As New equ_trazabilidad(0, web.f_int_usuarioActual)
                    l_obj_trazabilidad.a_int_id_equipo = a_int_idEquipo
                    l_obj_trazabilidad.a_dat_fecha_ff = l_dat_fecha
                    l_obj_trazabilidad.a_dbl_horometro = CDbl(l_str_horometro)
                    l_obj_trazabilidad.a_int_id_tipoTrazabilidad = enu_tipoTrazabilidad.turno
                    l_obj_trazabilidad.a_int_id_usuario = web.f_int_usuarioActual
                    l_str_resultado = l_obj_trazabilidad.f_strInsertar(web.f_str_licencia(True), web.f_str_empresaActual(), Nothing)
                End If
                If l_str_resultado <> "" Then
                    lbl_mensaje.Text = l_grd_fila.Cells(0).Text & ": " & web.f_str_textoDesdeArchivoRecurso("res_mensajes", l_str_resultado)
                    ' Stops at the first failure; readings of earlier rows are already inserted,
                    ' since each statement commits on its own.
                    Return l_str_resultado
                End If
                l_bol_guardado = True
            Next
            ' Rebinds only after a write, so the registrado column shows the new readings.
            If l_bol_guardado Then s_enlazar()
            Return ""
        End Function

        Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
            ' Hidden when dis_turno has no rows.
            pnl_turnos.Visible = grd_turnos.Rows.Count > 0
        End Sub

    End Class

End Namespace
