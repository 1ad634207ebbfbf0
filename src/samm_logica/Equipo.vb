Imports capadatos.samm_datos

Namespace Global.samm_logica

    Public Module Equipo

        Public Function f_bol_manejaHorometro(ByVal p_int_idCatalogoEquipo As Integer) As Boolean
            ' The -1 second argument matches how the other entity constructors here are called.
            Return New equ_catalogo_equipo(p_int_idCatalogoEquipo, -1).a_bol_manejaHorometro
        End Function

        ''' <summary>
        ''' "" when the reading is a number not below the equipment's latest reading before that moment and not above its
        ''' earliest reading after it (corrections left out); else the reason.
        ''' </summary>
        Public Function f_str_horometroValido(ByVal p_horometro As Object, ByVal p_int_idEquipo As Integer, ByVal p_dat_fecha As Date) As String
            ' Nothing or a non-numeric reading is rejected before any query.
            If p_horometro Is Nothing OrElse Not IsNumeric(p_horometro) Then Return samm_web.Resources.res_mensajes.horometroInvalido
            ' Correction records are left out, and the fecha_ff comparison is completed
            ' differently by each query below.
            Dim l_str_filtro As String = "id_tipoTrazabilidad<>@p0 and id_equipo=@p1 and fecha_ff"
            ' An earlier record with a higher reading; for example, 500 at 10:00 after 520 at
            ' 08:00 finds the 08:00 record.
            Dim l_dtt_anterior As DataTable = entidad.f_dtt_seleccionar(equ_trazabilidad.constantes.nombreTabla, l_str_filtro & "<@p2 and horometro>@p3", "fecha_ff desc", "top 1 fecha_ff,horometro", samm_web.web.f_str_empresaActual, enu_tipoTrazabilidad.correccion, p_int_idEquipo, p_dat_fecha, CDbl(p_horometro))
            ' A later record with a lower reading, taking the nearest in time.
            Dim l_dtt_siguiente As DataTable = entidad.f_dtt_seleccionar(equ_trazabilidad.constantes.nombreTabla, l_str_filtro & ">@p2 and horometro<@p3", "fecha_ff", "top 1 fecha_ff,horometro", samm_web.web.f_str_empresaActual, enu_tipoTrazabilidad.correccion, p_int_idEquipo, p_dat_fecha, CDbl(p_horometro))
            For Each l_dtt As DataTable In {l_dtt_anterior, l_dtt_siguiente}
                ' The earlier conflict is reported first, giving its reading and date.
                If l_dtt.Rows.Count > 0 Then Return samm_web.Resources.res_mensajes.horometroInvalido & ": " & l_dtt.Rows(0)("horometro") & " (" & Format(l_dtt.Rows(0)("fecha_ff"), "dd/MM/yyyy HH:mm") & ")"
            Next
            Return ""
        End Function

    End Module

End Namespace
