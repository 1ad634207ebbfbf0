''' <summary>
''' The current session's company, user and role, and the site's texts. This code has no sign-in: where the session
''' holds none of these, web.config appSettings stand in for it.
''' </summary>
Public Module web

    Public Enum enu_coloresCalendario
        evento = 1
    End Enum

    Private Function f_str_sesion(ByVal p_str_clave As String) As String
        Dim l_obj_valor As Object = Nothing
        If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing Then
            l_obj_valor = HttpContext.Current.Session(p_str_clave)
        End If
        If l_obj_valor Is Nothing Then
            l_obj_valor = System.Configuration.ConfigurationManager.AppSettings(p_str_clave)
        End If
        Return IIf(l_obj_valor Is Nothing, "", l_obj_valor)
    End Function

    Public Function f_str_empresaActual(Optional ByVal p_str_tabla As String = "") As String
        Return f_str_sesion("empresa")
    End Function

    Public Function f_int_usuarioActual() As Integer
        Return Val(f_str_sesion("usuario"))
    End Function

    Public Function f_str_rolActual() As String
        Return f_str_sesion("rol")
    End Function

    Public Function f_str_licencia(ByVal p_bol As Boolean) As String
        Return f_str_sesion("licencia")
    End Function

    Public Function f_str_sitioWeb() As String
        Return HttpContext.Current.Request.ApplicationPath.TrimEnd("/")
    End Function

    ''' <summary>
    ''' One ResourceManager per resource file, kept for the life of the site: the page reads dozens of texts a request.
    ''' </summary>
    Private ReadOnly a_dic_recursos As New System.Collections.Concurrent.ConcurrentDictionary(Of String, System.Resources.ResourceManager)

    Public Function f_str_textoDesdeArchivoRecurso(ByVal p_str_archivo As String, ByVal p_str_clave As String) As String
        Dim l_str_texto As String = a_dic_recursos.GetOrAdd(p_str_archivo, Function(l_str_archivo) New System.Resources.ResourceManager("Resources." & l_str_archivo, GetType(web).Assembly)).GetString(p_str_clave)
        Return IIf(l_str_texto Is Nothing, p_str_clave, l_str_texto)
    End Function

End Module

Public Module Aplicacion

    Public Function f_str_version() As String
        Return GetType(Aplicacion).Assembly.GetName().Version.ToString()
    End Function

End Module
