Imports capadatos.samm_datos

Namespace Global.samm_logica

    ''' <summary>
    ''' Rules of saving, closing and deleting availability events. An event whose end (duracion_hh) is 1900-01-01 is
    ''' still open. Returned strings: "" on success, else what the page shows or looks up in res_mensajes.
    ''' </summary>
    Public Module Produccion

        ''' <summary>
        ''' The end value that marks an event as still open.
        ''' </summary>
        Private ReadOnly a_dat_sinFin As Date = #1/1/1900#

        Public Function f_dtt_eventosAbiertosEquipo(ByVal p_int_idEquipo As Integer, ByVal p_dat_desde As Date, ByVal p_dat_hasta As Date, ByVal p_str_empresa As String) As DataTable
            ' Open events of the equipment starting within the bounds, both inclusive, oldest
            ' first, with the start returned as fecha.
            Return entidad.f_dtt_seleccionar(dis_evento.constantes.nombreTabla, "id_equipo=@p0 and duracion_hh=@p1 and fechaHoraInicio_ff>=@p2 and fechaHoraInicio_ff<=@p3", "fechaHoraInicio_ff", "id,evento,fechaHoraInicio_ff as fecha", p_str_empresa, p_int_idEquipo, a_dat_sinFin, p_dat_desde, p_dat_hasta)
        End Function

        Public Function f_dtt_eventosAbiertosEquipoDistintoAActual(ByVal p_int_idEquipo As Integer, ByVal p_str_empresa As String, ByVal p_int_idEvento As Integer) As DataTable
            ' Excludes the given event, so the result lists the other open events of the
            ' equipment.
            Return entidad.f_dtt_seleccionar(dis_evento.constantes.nombreTabla, "id_equipo=@p0 and duracion_hh=@p1 and id<>@p2", "", "id,evento", p_str_empresa, p_int_idEquipo, a_dat_sinFin, p_int_idEvento)
        End Function

        Public Function f_bol_tieneEventoResgitradoCodigo(ByVal p_str_codigo As String, ByVal p_int_idEvento As Integer) As Boolean
            ' An empty code never counts as taken, and the event's own id is excluded.
            Return p_str_codigo <> "" AndAlso entidad.f_dtt_seleccionar(dis_evento.constantes.nombreTabla, "codigo=@p0 and id<>@p1", "", "id", samm_web.web.f_str_empresaActual, p_str_codigo, p_int_idEvento).Rows.Count > 0
        End Function

        Public Function f_bln_motivoEsFalla(ByVal p_int_idMotivo As Integer) As Boolean
            Return New dis_motivoEvento(p_int_idMotivo, -1).a_bol_esFalla
        End Function

        ''' <summary>
        ''' The other events of the equipment whose span overlaps this one's; an open event runs on without end.
        ''' </summary>
        Public Function f_str_CruceEvento(ByVal p_obj_evento As dis_evento, ByVal p_str_empresa As String) As String
            ' An open event is treated as ending on 31/12/9999.
            Dim l_dat_fin As Date = IIf(p_obj_evento.a_dat_duracion_hh = a_dat_sinFin, Date.MaxValue.Date, p_obj_evento.a_dat_duracion_hh)
            ' Overlap means the other starts before this one ends, and is open or ends after this
            ' one starts; with this one 10:00–12:00, an open event from 11:00 matches, while one
            ' from 08:00–10:00 does not, because ends that only touch are not counted.
            Dim l_dtt As DataTable = entidad.f_dtt_seleccionar(dis_evento.constantes.nombreTabla, "id_equipo=@p0 and id<>@p1 and fechaHoraInicio_ff<@p2 and (duracion_hh=@p3 or duracion_hh>@p4)", "fechaHoraInicio_ff", "codigo,evento,fechaHoraInicio_ff,duracion_hh", p_str_empresa, p_obj_evento.a_int_id_equipo, p_obj_evento.a_int_id, l_dat_fin, a_dat_sinFin, p_obj_evento.a_dat_fechaHoraInicio_ff)
            ' Shows the code, or the evento text when the code is empty, and gives open events
            ' only their start; no overlaps give "".
            Return String.Join("; ", l_dtt.Rows.Cast(Of DataRow).Select(Function(l_drw) IIf(l_drw("codigo") = "", l_drw("evento"), l_drw("codigo")) & " (" & Format(l_drw("fechaHoraInicio_ff"), "dd/MM/yyyy HH:mm") & IIf(l_drw("duracion_hh") = a_dat_sinFin, "", " - " & Format(l_drw("duracion_hh"), "dd/MM/yyyy HH:mm")) & ")"))
        End Function

        ''' <summary>
        ''' Inserts (id 0) or updates the event, then, unless p_dbl_horometro is -1, replaces its hour-meter reading. The
        ''' last two arguments are accepted as the page passes them (0).
        ''' </summary>
        Public Function f_str_crearTrazaEvento(ByVal p_obj_evento As dis_evento, ByVal p_dbl_horometro As Double, ByVal p_int_usuario As Integer, ByVal p_int_idOt As Integer, ByVal p_str_licencia As String, ByVal p_str_empresa As String, ByVal p_int_opcion1 As Integer, ByVal p_int_opcion2 As Integer) As String
            ' An id of 0 means the event is new.
            Dim l_str_resultado As String = If(p_obj_evento.a_int_id = 0, p_obj_evento.f_strInsertar(p_str_licencia, p_str_empresa, Nothing), p_obj_evento.f_strActualizar(Nothing))
            ' A failed insert or update skips the reading and returns its message.
            If l_str_resultado = "" And p_dbl_horometro <> -1 Then
                ' All readings tied to the event are removed before the new one is inserted.
                entidad.f_int_ejecutar("delete from equ_trazabilidad where id_evento=@p0", p_str_empresa, p_obj_evento.a_int_id)
                Dim l_obj_traza As New equ_trazabilidad(0, p_int_usuario)
                l_obj_traza.a_int_id_equipo = p_obj_evento.a_int_id_equipo
                ' The reading is dated at the event's start.
                l_obj_traza.a_dat_fecha_ff = p_obj_evento.a_dat_fechaHoraInicio_ff
                l_obj_traza.a_dbl_horometro = p_dbl_horometro
                l_obj_traza.a_int_id_tipoTrazabilidad = enu_tipoTrazabilidad.evento
                l_obj_traza.a_int_id_evento = p_obj_evento.a_int_id
                l_obj_traza.a_int_id_ot = p_int_idOt
                l_obj_traza.a_int_id_usuario = p_int_usuario
                l_str_resultado = l_obj_traza.f_strInsertar(p_str_licencia, p_str_empresa, Nothing)
            End If
            Return l_str_resultado
        End Function

        Public Function f_str_guardarEventoCatalogo(ByVal p_str_ids As String, ByVal p_int_idEvento As Integer, ByVal p_dbl_cantidad As Double, ByVal p_str_licencia As String, ByVal p_str_empresa As String, ByVal p_int_usuario As Integer) As String
            Dim l_str_resultado As String = ""
            ' Each comma-separated id is linked once; ids already linked by an active row are
            ' skipped.
            For Each l_str_id As String In p_str_ids.Split(",")
                If entidad.f_dtt_seleccionar(dis_evento_catalogo.constantes.nombreTabla, "active=1 and id_evento=@p0 and id_catalogo=@p1", "", "id", p_str_empresa, p_int_idEvento, l_str_id).Rows.Count = 0 Then
                    Dim l_obj_catalogo As New dis_evento_catalogo(p_int_usuario)
                    l_obj_catalogo.a_int_id_evento = p_int_idEvento
                    l_obj_catalogo.a_int_id_catalogo = l_str_id
                    l_obj_catalogo.a_dbl_cantidad = p_dbl_cantidad
                    ' Messages are joined with no separator, so the result is "" only when every
                    ' insert succeeds.
                    l_str_resultado &= l_obj_catalogo.f_strInsertar(p_str_licencia, p_str_empresa, Nothing)
                End If
            Next
            Return l_str_resultado
        End Function

        ''' <summary>
        ''' A new status row when the status changed or the event has none yet; else the current one is updated.
        ''' </summary>
        Public Function f_str_guardarEstatusEvento(ByVal p_int_idEvento As Integer, ByVal p_int_estadoAnterior As Integer, ByVal p_int_estadoNuevo As Integer, ByVal p_dat_fecha As Date, ByVal p_str_observaciones As String, ByVal p_afectaCliente As Object, ByVal p_int_idSistema As Integer, ByVal p_int_usuario As Integer, ByVal p_str_empresa As String, ByVal p_str_licencia As String) As String
            Dim l_dtt As DataTable = entidad.f_dtt_seleccionar(dis_evento_estadoEvento.constantes.nombreTabla, "id_evento=@p0", "id desc", "id", p_str_empresa, p_int_idEvento)
            ' Updates the newest row (highest id) only when the status is unchanged and a row
            ' exists, otherwise inserts; with rows 7 and 4, 2 to 2 updates row 7, and 2 to 3 adds
            ' a new row.
            Dim l_obj_estado As New dis_evento_estadoEvento(If(p_int_estadoAnterior = p_int_estadoNuevo And l_dtt.Rows.Count > 0, CInt(l_dtt.Rows(0)("id")), 0), p_int_usuario)
            l_obj_estado.a_int_id_evento = p_int_idEvento
            l_obj_estado.a_int_id_estadoEvento = p_int_estadoNuevo
            l_obj_estado.a_dat_fechaHoraRegistro_fh = p_dat_fecha
            l_obj_estado.a_str_evento_estadoEvento = p_str_observaciones
            ' CBool turns Nothing into False.
            l_obj_estado.a_bol_afectaCliente = CBool(p_afectaCliente)
            l_obj_estado.a_int_id_sistema = p_int_idSistema
            l_obj_estado.a_int_id_usuario = p_int_usuario
            Return If(l_obj_estado.a_int_id = 0, l_obj_estado.f_strInsertar(p_str_licencia, p_str_empresa, Nothing), l_obj_estado.f_strActualizar(Nothing))
        End Function

        ''' <summary>
        ''' The status row takes the event's start as its date and is saved. p_bol is accepted as the page passes it.
        ''' </summary>
        Public Function f_str_sincronizarFechasIniciales(ByVal p_obj_estadoEvento As dis_evento_estadoEvento, ByVal p_obj_evento As dis_evento, ByVal p_bol As Boolean) As String
            p_obj_estadoEvento.a_dat_fechaHoraRegistro_fh = p_obj_evento.a_dat_fechaHoraInicio_ff
            ' Saves with f_strActualizar only, so the status row must already exist.
            Return p_obj_estadoEvento.f_strActualizar(Nothing)
        End Function

        Public Function f_str_eliminarEvento(ByVal p_int_idEvento As Integer, ByVal p_str_empresa As String, ByVal p_int_usuario As Integer) As String
            Try
                ' Child rows are deleted first and the event last; deletes already done are not
                ' undone here if a later one throws.
                For Each l_str_tabla As String In {"equ_trazabilidad", "dis_evento_estadoEvento", "dis_evento_catalogo"}
                    entidad.f_int_ejecutar("delete from " & l_str_tabla & " where id_evento=@p0", p_str_empresa, p_int_idEvento)
                Next
                entidad.f_int_ejecutar("delete from dis_evento where id=@p0", p_str_empresa, p_int_idEvento)
                Return ""
            Catch
                ' Any exception in the deletes returns the errorBaseDatos text.
                Return samm_web.web.f_str_textoDesdeArchivoRecurso("res_mensajes", "errorBaseDatos")
            End Try
        End Function

        Public Function f_dbl_horometroEvento(ByVal p_int_idEvento As Integer, ByVal p_str_empresa As String) As Double
            Return f_obj_trazaEvento(p_int_idEvento, p_str_empresa, equ_trazabilidad.constantes.horometro)
        End Function

        Public Function f_int_otEvento(ByVal p_int_idEvento As Integer, ByVal p_str_empresa As String) As Integer
            Return f_obj_trazaEvento(p_int_idEvento, p_str_empresa, "id_ot")
        End Function

        Private Function f_obj_trazaEvento(ByVal p_int_idEvento As Integer, ByVal p_str_empresa As String, ByVal p_str_campo As String) As Object
            Dim l_dtt As DataTable = entidad.f_dtt_seleccionar(equ_trazabilidad.constantes.nombreTabla, "id_evento=@p0", "", "top 1 " & p_str_campo, p_str_empresa, p_int_idEvento)
            ' Returns 0 when the event has no reading; top 1 has no ordering, so with several rows
            ' this query does not fix which one is used.
            Return If(l_dtt.Rows.Count > 0, l_dtt.Rows(0)(0), 0)
        End Function

    End Module

End Namespace
