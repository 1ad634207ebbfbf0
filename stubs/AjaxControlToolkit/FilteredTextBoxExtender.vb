' Stand-in for AjaxControlToolkit's FilteredTextBoxExtender (the package is not served here): keeps only the
' allowed characters (digits with Numbers, ValidChars with Custom) in the text box TargetControlID.
Namespace Global.AjaxControlToolkit

    <Flags()> Public Enum FilterTypes
        Custom = 1
        Numbers = 2
    End Enum

    Public Class FilteredTextBoxExtender
        Inherits Control

        Public Property TargetControlID As String

        Public Property FilterType As FilterTypes = FilterTypes.Custom Or FilterTypes.Numbers

        Public Property ValidChars() As String
            Get
                Return Convert.ToString(ViewState("c"))
            End Get
            Set(ByVal value As String)
                ViewState("c") = value
            End Set
        End Property

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            ScriptManager.RegisterStartupScript(Me, GetType(FilteredTextBoxExtender), "ftb_filtrar", "function ftb_filtrar(t,v){if(t)t.addEventListener('input',function(){var s='';for(var i=0;i<t.value.length;i++)if(v.indexOf(t.value.charAt(i))>=0)s+=t.value.charAt(i);if(s!=t.value)t.value=s;});}", True)
        End Sub

        ''' <summary>
        ''' Registered while its text box renders, in full and partial postbacks, so a box that is not rendered (a hidden grid
        ''' column) gets no filter. Keys are not empty: Mono leaves scripts with an empty key out of partial postbacks.
        ''' </summary>
        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            Dim l_ctl As Control = NamingContainer.FindControl(TargetControlID)
            Dim l_str_validos As String = IIf((FilterType And FilterTypes.Numbers) <> 0, "0123456789", "") & IIf((FilterType And FilterTypes.Custom) <> 0, ValidChars, "")
            ScriptManager.RegisterStartupScript(Me, GetType(FilteredTextBoxExtender), ClientID, "ftb_filtrar(document.getElementById('" & l_ctl.ClientID & "'),'" & HttpUtility.JavaScriptStringEncode(l_str_validos) & "');", True)
        End Sub

    End Class

End Namespace
