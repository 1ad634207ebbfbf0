Namespace Global.capadatos.samm_datos

    ''' <summary>
    ''' Base of every table class. Each Public property a_&lt;tipo&gt;_&lt;columna&gt; of a derived class maps to the column
    ''' of that name in the table named as the class. The transaction argument of the writers is accepted as the callers
    ''' pass it (always Nothing) and each statement commits on its own.
    ''' </summary>
    Public MustInherit Class entidad

        Public Property a_int_id As Integer
        Protected a_int_usuario As Integer

        ''' <summary>
        ''' Loads the row with that id; an id of 0 starts a new row, whose texts are empty and whose dates are
        ''' 1900-01-01, the value of a date left empty.
        ''' </summary>
        Protected Sub New(ByVal p_int_id As Integer, ByVal p_int_usuario As Integer)
            a_int_usuario = p_int_usuario
            For Each l_prp As PropertyInfo In f_arr_propiedades()
                If l_prp.PropertyType Is GetType(String) Then l_prp.SetValue(Me, "")
                If l_prp.PropertyType Is GetType(Date) Then l_prp.SetValue(Me, #1/1/1900#)
            Next
            If p_int_id > 0 Then
                Dim l_dtt As DataTable = f_dtt_consultar("select * from " & Me.GetType.Name & " where id=@p0", samm_web.web.f_str_empresaActual, p_int_id)
                If l_dtt.Rows.Count > 0 Then
                    a_int_id = p_int_id
                    For Each l_prp As PropertyInfo In f_arr_propiedades()
                        Dim l_obj_valor As Object = l_dtt.Rows(0).Item(f_str_columna(l_prp))
                        If Not IsDBNull(l_obj_valor) Then l_prp.SetValue(Me, Convert.ChangeType(l_obj_valor, l_prp.PropertyType))
                    Next
                End If
            End If
        End Sub

        Private Function f_arr_propiedades() As List(Of PropertyInfo)
            Return Me.GetType.GetProperties().Where(Function(l_prp) l_prp.Name.StartsWith("a_") And l_prp.Name <> "a_int_id").ToList
        End Function

        Private Shared Function f_str_columna(ByVal p_prp As PropertyInfo) As String
            Return p_prp.Name.Substring(p_prp.Name.IndexOf("_", 2) + 1)
        End Function

        ''' <summary>
        ''' Writes every mapped column of the row back. Returns "" or the res_mensajes key of the failure.
        ''' </summary>
        Public Function f_strActualizar(ByVal p_trn As Object) As String
            Dim l_lst_propiedades As List(Of PropertyInfo) = f_arr_propiedades()
            Dim l_str_sql As String = "update " & Me.GetType.Name & " set " & String.Join(",", l_lst_propiedades.Select(Function(l_prp, i) f_str_columna(l_prp) & "=@p" & i)) & " where id=@p" & l_lst_propiedades.Count
            Return f_str_escribir(l_str_sql, l_lst_propiedades.Select(Function(l_prp) l_prp.GetValue(Me)).Concat({a_int_id}).ToArray)
        End Function

        ''' <summary>
        ''' Inserts the row and sets a_int_id. Returns "" or the res_mensajes key of the failure.
        ''' </summary>
        Public Function f_strInsertar(ByVal p_str_licencia As String, ByVal p_str_empresa As String, ByVal p_trn As Object) As String
            Dim l_lst_propiedades As List(Of PropertyInfo) = f_arr_propiedades()
            Dim l_str_sql As String = "insert into " & Me.GetType.Name & " (" & String.Join(",", l_lst_propiedades.Select(Function(l_prp) f_str_columna(l_prp))) & ") values (" & String.Join(",", l_lst_propiedades.Select(Function(l_prp, i) "@p" & i)) & "); select last_insert_id()"
            Try
                a_int_id = f_dtt_consultar(l_str_sql, p_str_empresa, l_lst_propiedades.Select(Function(l_prp) l_prp.GetValue(Me)).ToArray).Rows(0).Item(0)
                Return ""
            Catch
                Return "errorBaseDatos"
            End Try
        End Function

        Private Shared Function f_str_escribir(ByVal p_str_sql As String, ByVal p_arr_valores() As Object) As String
            Try
                f_int_ejecutar(p_str_sql, samm_web.web.f_str_empresaActual, p_arr_valores)
                Return ""
            Catch
                Return "errorBaseDatos"
            End Try
        End Function

        ''' <summary>
        ''' The one select builder: select campos (empty means *) from view_tabla [where filtro] [order by orden]. The
        ''' T-SQL "top N" at the head of the fields and inside a "(select top N ...)" becomes MariaDB's LIMIT N.
        ''' </summary>
        Public Shared Function f_dtt_seleccionar(ByVal p_str_tabla As String, ByVal p_str_filtro As String, ByVal p_str_orden As String, ByVal p_str_campos As String, ByVal p_str_empresa As String, ByVal ParamArray p_arr_valores() As Object) As DataTable
            Dim l_str_campos As String = IIf(p_str_campos = "", "*", p_str_campos)
            Dim l_str_limite As String = ""
            Dim l_mtc_top As Match = Regex.Match(l_str_campos, "^\s*top\s+(\d+)\s+", RegexOptions.IgnoreCase)
            If l_mtc_top.Success Then
                l_str_limite = " limit " & l_mtc_top.Groups(1).Value
                l_str_campos = l_str_campos.Substring(l_mtc_top.Length)
            End If
            Dim l_str_sql As String = "select " & l_str_campos & " from view_" & p_str_tabla & IIf(p_str_filtro = "", "", " where " & p_str_filtro) & IIf(p_str_orden = "", "", " order by " & p_str_orden) & l_str_limite
            Return f_dtt_consultar(Regex.Replace(l_str_sql, "\(select\s+top\s+(\d+)\s+([^()]*)\)", "(select $2 limit $1)", RegexOptions.IgnoreCase), p_str_empresa, p_arr_valores)
        End Function

        Public Shared Function f_dtt_consultar(ByVal p_str_sql As String, ByVal p_str_empresa As String, ByVal ParamArray p_arr_valores() As Object) As DataTable
            Using l_cnn As New MySqlConnection(f_str_conexion(p_str_empresa))
                Dim l_dtt As New DataTable
                Call New MySqlDataAdapter(f_cmd_comando(p_str_sql, l_cnn, p_arr_valores)).Fill(l_dtt)
                Return l_dtt
            End Using
        End Function

        Public Shared Function f_int_ejecutar(ByVal p_str_sql As String, ByVal p_str_empresa As String, ByVal ParamArray p_arr_valores() As Object) As Integer
            Using l_cnn As New MySqlConnection(f_str_conexion(p_str_empresa))
                l_cnn.Open()
                Return f_cmd_comando(p_str_sql, l_cnn, p_arr_valores).ExecuteNonQuery()
            End Using
        End Function

        Private Shared Function f_cmd_comando(ByVal p_str_sql As String, ByVal p_cnn As MySqlConnection, ByVal p_arr_valores() As Object) As MySqlCommand
            Dim l_cmd As New MySqlCommand(p_str_sql, p_cnn)
            For i As Integer = 0 To p_arr_valores.Length - 1
                l_cmd.Parameters.AddWithValue("@p" & i, p_arr_valores(i))
            Next
            Return l_cmd
        End Function

        Private Shared Function f_str_conexion(ByVal p_str_empresa As String) As String
            Return System.Configuration.ConfigurationManager.ConnectionStrings(p_str_empresa).ConnectionString
        End Function

    End Class

End Namespace
