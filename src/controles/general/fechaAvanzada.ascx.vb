Imports samm_web

Namespace Global.samm_controles

    ''' <summary>
    ''' Date box (dd/MM/yyyy) and hour box (HH:mm). a_str_prefijo: "fh" both, "hh" hour only, otherwise date only.
    ''' </summary>
    Public Class controles_general_fechaAvanzada
        Inherits UserControl

        Protected WithEvents txt_fecha As TextBox
        Protected WithEvents txt_hora As TextBox
        Protected WithEvents rfv_fecha As RequiredFieldValidator
        Protected WithEvents rfv_hora As RequiredFieldValidator

        ''' <summary>
        ''' Read only in Page_Init, so this and ErrorMessage must be set in markup; later changes do
        ''' not reach the validators.
        ''' </summary>
        Public Property ValidationGroup As String
        Public Property ErrorMessage As String

        ''' <summary>
        ''' Date.MinValue when empty or unreadable; with "hh" the date part is Date.MinValue's.
        ''' </summary>
        Public Property FechaSeleccionada() As Date
            Get
                ' Starts at Date.MinValue so in "hh" mode the hour is added to 01/01/0001.
                Dim l_dat_fecha As Date = Date.MinValue
                Dim l_dat_hora As Date
                ' Both padded and unpadded day and month are accepted, e.g. "05/03/2024" and
                ' "5/3/2024"; an empty or unreadable date returns Date.MinValue even when the hour
                ' is valid.
                If a_str_prefijo <> "hh" AndAlso Not Date.TryParseExact(txt_fecha.Text.Trim, New String() {"dd/MM/yyyy", "d/M/yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, l_dat_fecha) Then
                    Return Date.MinValue
                End If
                ' An empty or unreadable hour leaves the date at midnight; "17/03/2024" with
                ' "8:05" gives 17/03/2024 08:05.
                If (a_str_prefijo = "fh" Or a_str_prefijo = "hh") AndAlso Date.TryParseExact(txt_hora.Text.Trim, New String() {"HH:mm", "H:mm"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, l_dat_hora) Then
                    l_dat_fecha = l_dat_fecha.Add(l_dat_hora.TimeOfDay)
                End If
                Return l_dat_fecha
            End Get
            Set(ByVal value As Date)
                ' Both boxes are filled whatever the prefix, and Date.MinValue empties both.
                txt_fecha.Text = IIf(value = Date.MinValue, "", value.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture))
                txt_hora.Text = IIf(value = Date.MinValue, "", value.ToString("HH:mm", Globalization.CultureInfo.InvariantCulture))
            End Set
        End Property

        Public ReadOnly Property Texto() As String
            Get
                ' The raw, untrimmed text, which may not be a valid date.
                Return txt_fecha.Text
            End Get
        End Property

        Public ReadOnly Property ClientIDFecha() As String
            Get
                Return txt_fecha.ClientID
            End Get
        End Property

        Public ReadOnly Property ClientIDHora() As String
            Get
                Return txt_hora.ClientID
            End Get
        End Property

        Public Property onTxtHoraChange() As String
            Get
                Return txt_hora.Attributes("onchange")
            End Get
            Set(ByVal value As String)
                txt_hora.Attributes("onchange") = value
            End Set
        End Property

        ''' <summary>
        ''' Each of these setters calls s_aplicar, so visibility and validators follow at once when
        ''' the child controls already exist.
        ''' </summary>
        Public Property a_str_prefijo() As String
            Get
                Return Convert.ToString(ViewState("p"))
            End Get
            Set(ByVal value As String)
                ViewState("p") = value
                s_aplicar()
            End Set
        End Property

        Public Property a_bln_obligatorio() As Boolean
            Get
                Return ViewState("o") = True
            End Get
            Set(ByVal value As Boolean)
                ViewState("o") = value
                s_aplicar()
            End Set
        End Property

        ''' <summary>
        ''' Read-only in the browser, yet still posted, so values that client script writes reach the server.
        ''' </summary>
        Public Property a_bol_deshabilitar() As Boolean
            Get
                Return ViewState("d") = True
            End Get
            Set(ByVal value As Boolean)
                ViewState("d") = value
                s_aplicar()
            End Set
        End Property

        Private Sub s_aplicar()
            ' Setters can run before the child controls are created; Page_Init applies the
            ' settings again.
            If txt_fecha Is Nothing Then Return
            txt_fecha.Visible = a_str_prefijo <> "hh"
            txt_hora.Visible = a_str_prefijo = "fh" Or a_str_prefijo = "hh"
            ' No date validator when the date box is hidden.
            rfv_fecha.Enabled = a_bln_obligatorio And txt_fecha.Visible
            ' The hour is required only in "hh" mode; in "fh" an empty hour passes and
            ' FechaSeleccionada gives midnight.
            rfv_hora.Enabled = a_bln_obligatorio And a_str_prefijo = "hh"
            For Each l_txt As TextBox In New TextBox() {txt_fecha, txt_hora}
                ' A readonly attribute instead of Enabled = False, because disabled inputs are not
                ' posted back.
                If a_bol_deshabilitar Then l_txt.Attributes("readonly") = "readonly" Else l_txt.Attributes.Remove("readonly")
            Next
        End Sub

        Protected Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
            For Each l_rfv As RequiredFieldValidator In New RequiredFieldValidator() {rfv_fecha, rfv_hora}
                l_rfv.ValidationGroup = ValidationGroup
                ' An empty or unset ErrorMessage falls back to the resource text, which is the key
                ' itself if the resource has no such entry.
                l_rfv.ErrorMessage = If(ErrorMessage <> "", ErrorMessage, web.f_str_textoDesdeArchivoRecurso("res_mensajes", "fechaObligatoria"))
            Next
            s_aplicar()
        End Sub

    End Class

End Namespace
