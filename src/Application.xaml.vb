Class Application

    ''' <summary>
    ''' Title and version of this assembly (My.Application.Info).
    ''' </summary>
    Friend ReadOnly Property Info As New ApplicationServices.AssemblyInfo(GetType(Application).Assembly)

    ''' <summary>
    ''' The command-line arguments as MeldaVik passes them, e.g. "/[MeldaVik] (0) 104233"; "" when there are none.
    ''' </summary>
    Friend ReadOnly Property MijnCommand As String = Command()

End Class
