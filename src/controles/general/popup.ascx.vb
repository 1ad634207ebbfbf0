Namespace Global.samm_controles

    ''' <summary>
    ''' A panel over the page showing the user control a_str_control (path relative to the page), which gets
    ''' a_str_parametro. While visible the control is loaded again on each postback.
    ''' </summary>
    Public Class controles_general_popup
        Inherits UserControl

        Protected WithEvents pnl_popup As Panel
        Protected WithEvents lbl_titulo As Label
        Protected WithEvents bti_cerrar As Global.controles.BotonImagen
        Protected WithEvents plh_control As PlaceHolder

        ''' <summary>
        ''' A virtual path for Page.LoadControl, kept in ViewState so the control can be loaded
        ''' again on later postbacks.
        ''' </summary>
        Public Property a_str_control() As String
            Get
                Return Convert.ToString(ViewState("c"))
            End Get
            Set(ByVal value As String)
                ViewState("c") = value
            End Set
        End Property

        ''' <summary>
        ''' Passed late-bound to the loaded control, which must expose a writable a_str_parametro.
        ''' </summary>
        Public Property a_str_parametro() As String
            Get
                Return Convert.ToString(ViewState("p"))
            End Get
            Set(ByVal value As String)
                ViewState("p") = value
            End Set
        End Property

        Public Property a_str_titulo() As String
            Get
                Return lbl_titulo.Text
            End Get
            Set(ByVal value As String)
                lbl_titulo.Text = value
            End Set
        End Property

        Public Property a_bol_visible() As Boolean
            Get
                Return pnl_popup.Visible
            End Get
            Set(ByVal value As Boolean)
                pnl_popup.Visible = value
                ' Clearing first means showing twice does not add a second copy, and hiding
                ' removes the loaded control.
                plh_control.Controls.Clear()
                If value Then s_cargar()
            End Set
        End Property

        Private Sub s_cargar()
            ' With no path set the panel shows empty.
            If a_str_control = "" Then Return
            Dim l_obj_control As Object = Page.LoadControl(a_str_control)
            l_obj_control.a_str_parametro = a_str_parametro
            plh_control.Controls.Add(l_obj_control)
        End Sub

        Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
            ' Dynamically loaded controls are not recreated by ASP.NET on postback, so they are
            ' loaded again here for their events and state to work; the count check skips this
            ' when a_bol_visible already loaded it earlier in the request.
            If pnl_popup.Visible AndAlso plh_control.Controls.Count = 0 Then s_cargar()
        End Sub

        Protected Sub bti_cerrar_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs) Handles bti_cerrar.Click
            a_bol_visible = False
        End Sub

    End Class

End Namespace
