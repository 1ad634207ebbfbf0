Namespace Global.controles

    ''' <summary>
    ''' Image button; a_str_imagen "guardar" shows ~/imagenes/guardar.png and, without AlternateText, that word.
    ''' </summary>
    Public Class BotonImagen
        Inherits ImageButton

        Public Property a_str_imagen As String

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            If ImageUrl = "" Then ImageUrl = "~/imagenes/" & a_str_imagen & ".png"
            If AlternateText = "" Then AlternateText = a_str_imagen
        End Sub

        ''' <summary>
        ''' The image's own submit posts the form; Mono's click script would post it a second time.
        ''' </summary>
        Protected Overrides Function GetPostBackOptions() As PostBackOptions
            Dim l_pbo As PostBackOptions = MyBase.GetPostBackOptions()
            l_pbo.ClientSubmit = False
            Return l_pbo
        End Function

    End Class

End Namespace
