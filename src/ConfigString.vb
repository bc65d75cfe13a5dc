Namespace My

    ''' <summary>
    ''' Advertisement timing settings (in seconds)
    ''' </summary>
    Friend Module ConfigString
        ''' <summary>
        ''' Time to display a picture that has no display time of its own
        ''' </summary>
        Public Const SwitchTime As Integer = 10
        ''' <summary>
        ''' Shortest time between two switches
        ''' </summary>
        Public Const SwitchInterval As Integer = 1
    End Module

End Namespace
