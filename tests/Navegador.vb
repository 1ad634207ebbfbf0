''' <summary>
''' Drives the page as a browser does: keeps its cookies, reads the form's fields from the HTML and posts them back.
''' </summary>
Public Class Navegador
    ''' <summary>
    ''' The SAMM_URL environment variable, when set, replaces the default page address; the print
    ''' test builds its own address from this value too.
    ''' </summary>
    Public Shared ReadOnly a_str_url As String = If(Environment.GetEnvironmentVariable("SAMM_URL"), "http://127.0.0.1:8080/forms/dis/evento_.aspx")
    ''' <summary>
    ''' Each instance has one client with its own cookie container, so the session cookie from the
    ''' first GET goes with every later post, and each new Navegador starts a separate session.
    ''' </summary>
    Private ReadOnly a_cli As New HttpClient(New HttpClientHandler With {.CookieContainer = New Net.CookieContainer})
    ''' <summary>
    ''' Only f_str_abrir_url sets this, so every postback goes to the address last opened, query
    ''' string included, however many posts follow.
    ''' </summary>
    Private a_str_accion As String
    ''' <summary>
    ''' Holds the body of the last response, GET or POST; f_lst_campos rebuilds the form from it, so
    ''' each post carries the hidden inputs the previous response returned.
    ''' </summary>
    Public a_str_html As String

    Public Function f_str_abrir(Optional ByVal p_str_query As String = "") As String
        Return f_str_abrir_url(a_str_url & p_str_query)
    End Function

    Public Function f_str_abrir_url(ByVal p_str_url As String) As String
        a_str_accion = p_str_url
        ' Blocks on the task; a non-success status raises an exception here instead of returning
        ' an error page.
        a_str_html = a_cli.GetStringAsync(a_str_accion).Result
        Return a_str_html
    End Function

    ''' <summary>
    ''' Posts the form back as a click on p_str_origen: an image button when its name ends with "!", else __EVENTTARGET.
    ''' p_arr_campos are pairs of field name and value (Nothing leaves the field out, as an unchecked box).
    ''' </summary>
    Public Function f_str_enviar(ByVal p_str_origen As String, ParamArray p_arr_campos() As String) As String
        Dim l_lst As List(Of KeyValuePair(Of String, String)) = f_lst_campos()
        ' The page's own values for these two fields are dropped so that the click added below is
        ' the only one posted.
        l_lst.RemoveAll(Function(l_kvp) l_kvp.Key = "__EVENTTARGET" Or l_kvp.Key = "__EVENTARGUMENT")
        If p_str_origen.EndsWith("!") Then
            ' An image click posts coordinates: "bti_fecha!" gives bti_fecha.x=1 and
            ' bti_fecha.y=1.
            l_lst.Add(New KeyValuePair(Of String, String)(p_str_origen.TrimEnd("!") & ".x", "1"))
            l_lst.Add(New KeyValuePair(Of String, String)(p_str_origen.TrimEnd("!") & ".y", "1"))
        Else
            ' "grd_evento|Select$0" posts target grd_evento with argument Select$0; without "|"
            ' the argument is empty.
            Dim l_arr_origen() As String = p_str_origen.Split("|")
            l_lst.Add(New KeyValuePair(Of String, String)("__EVENTTARGET", l_arr_origen(0)))
            l_lst.Add(New KeyValuePair(Of String, String)("__EVENTARGUMENT", If(l_arr_origen.Length > 1, l_arr_origen(1), "")))
        End If
        ' The array must hold name and value in pairs; an odd count fails when it reads the value
        ' after the last name.
        For i As Integer = 0 To p_arr_campos.Length - 1 Step 2
            Dim l_str_nombre As String = p_arr_campos(i)
            ' Every earlier value under the name is removed first, including one added by an
            ' earlier pair in this call, so the last pair for a name wins.
            l_lst.RemoveAll(Function(l_kvp) l_kvp.Key = l_str_nombre)
            If p_arr_campos(i + 1) IsNot Nothing Then l_lst.Add(New KeyValuePair(Of String, String)(l_str_nombre, p_arr_campos(i + 1)))
        Next
        ' Fields are URL-encoded in list order and sent to the address of the last page opened.
        Dim l_rsp As HttpResponseMessage = a_cli.PostAsync(a_str_accion, New FormUrlEncodedContent(l_lst)).Result
        a_str_html = l_rsp.Content.ReadAsStringAsync().Result
        ' The response body becomes the failure message, so a server error page shows up in the
        ' test output.
        Assert.True(l_rsp.IsSuccessStatusCode, a_str_html)
        Return a_str_html
    End Function

    ''' <summary>
    ''' The fields a browser posts: inputs (checked boxes only, no buttons, nothing disabled), selects and text areas.
    ''' </summary>
    Private Function f_lst_campos() As List(Of KeyValuePair(Of String, String))
        Dim l_lst As New List(Of KeyValuePair(Of String, String))
        ' Group 1 is the tag name, group 2 its attribute text, and group 3 the content up to the
        ' matching closing tag, which only select and textarea use.
        For Each l_mtc As Match In Regex.Matches(a_str_html, "<(input|select|textarea)\b([^>]*)>(?:(.*?)</\1>)?", RegexOptions.Singleline)
            Dim l_dic As Dictionary(Of String, String) = f_dic_atributos(l_mtc.Groups(2).Value)
            If Not l_dic.ContainsKey("name") Or l_dic.ContainsKey("disabled") Then Continue For
            Dim l_str_tipo As String = If(l_dic.GetValueOrDefault("type"), "")
            ' Buttons are left out because f_str_enviar adds the one that was clicked; check boxes
            ' and radios count only when checked.
            If {"submit", "image", "button"}.Contains(l_str_tipo) Or ({"checkbox", "radio"}.Contains(l_str_tipo) And Not l_dic.ContainsKey("checked")) Then Continue For
            Dim l_lst_valores As New List(Of String)
            If l_mtc.Groups(1).Value = "select" Then
                Dim l_lst_opciones As List(Of Dictionary(Of String, String)) = Regex.Matches(l_mtc.Groups(3).Value, "<option\b([^>]*)>").Select(Function(l_opc) f_dic_atributos(l_opc.Groups(1).Value)).ToList
                l_lst_valores = l_lst_opciones.Where(Function(l_opc) l_opc.ContainsKey("selected")).Select(Function(l_opc) l_opc("value")).ToList
                ' When no option is selected, a single select posts its first option, as a browser
                ' does; a multiple select then posts nothing.
                If l_lst_valores.Count = 0 And l_lst_opciones.Count > 0 And Not l_dic.ContainsKey("multiple") Then l_lst_valores.Add(l_lst_opciones(0)("value"))
            ElseIf l_mtc.Groups(1).Value = "textarea" Then
                ' The line break right after the opening tag is dropped and entities are decoded,
                ' giving the text a browser would send.
                l_lst_valores.Add(Net.WebUtility.HtmlDecode(l_mtc.Groups(3).Value.TrimStart(vbCr, vbLf)))
            Else
                ' A check box with no value attribute posts "on"; any other input without one
                ' posts an empty string.
                l_lst_valores.Add(If(l_dic.GetValueOrDefault("value"), If(l_str_tipo = "checkbox", "on", "")))
            End If
            For Each l_str_valor As String In l_lst_valores
                l_lst.Add(New KeyValuePair(Of String, String)(l_dic("name"), l_str_valor))
            Next
        Next
        Return l_lst
    End Function

    Private Shared Function f_dic_atributos(ByVal p_str_etiqueta As String) As Dictionary(Of String, String)
        ' Each name, optionally followed by ="value", becomes a lower-cased key. Bare attributes
        ' such as checked or selected map to an empty string so ContainsKey finds them. Only
        ' double-quoted values are read, and a repeated attribute keeps its first value.
        Return Regex.Matches(p_str_etiqueta, "([\w:-]+)(?:=""([^""]*)"")?").GroupBy(Function(l_mtc) l_mtc.Groups(1).Value.ToLower).ToDictionary(Function(l_grp) l_grp.Key, Function(l_grp) Net.WebUtility.HtmlDecode(l_grp.First.Groups(2).Value))
    End Function

End Class
