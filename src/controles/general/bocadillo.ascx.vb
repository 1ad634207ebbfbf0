Namespace Global

    ''' <summary>
    ''' The balloon (div "bocadillo") in which the calendar shows a day's HTML on hover.
    ''' </summary>
    Public Class controles_general_bocadillo
        Inherits UserControl
    End Class

End Namespace
