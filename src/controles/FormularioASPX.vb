Namespace Global.samm_controles

    ''' <summary>
    ''' Base class of the forms: holds the popup the page hands it at Init.
    ''' </summary>
    Public Class FormularioASPX
        Inherits Page

        Public Property popup As controles_general_popup

    End Class

End Namespace
