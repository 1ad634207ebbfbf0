Imports capadatos.samm_datos

Namespace Global.samm_logica

    ''' <summary>
    ''' The permissions of a role: pairs of object and action in seg_permiso.
    ''' </summary>
    Public Class Seguridad

        ''' <summary>
        ''' Empty until s_setPermisos runs, so every check returns False before then.
        ''' </summary>
        Private a_lst_permisos As New List(Of String)

        Public Sub s_setPermisos(ByVal p_str_rol As String)
            ' Replaces the whole list with the role's pairs for the current company, each stored
            ' as "objeto|accion".
            a_lst_permisos = entidad.f_dtt_consultar("select objeto, accion from seg_permiso where rol=@p0", samm_web.web.f_str_empresaActual, p_str_rol).Rows.Cast(Of DataRow).Select(Function(l_drw) CStr(l_drw("objeto") & "|" & l_drw("accion"))).ToList
        End Sub

        Public Function f_bln_tienePermiso(ByVal p_str_objeto As String, ByVal p_str_accion As String) As Boolean
            ' Exact, case-sensitive match on the combined string.
            Return a_lst_permisos.Contains(p_str_objeto & "|" & p_str_accion)
        End Function

    End Class

    Public Module Miscelanea

        Public Function f_str_campoToComas(ByVal p_dtt As DataTable, ByVal p_str_campo As String, ByVal p_str_separador As String) As String
            ' An empty table gives "", and DBNull values give empty items.
            Return String.Join(p_str_separador, p_dtt.Rows.Cast(Of DataRow).Select(Function(l_drw) l_drw(p_str_campo).ToString))
        End Function

    End Module

End Namespace
