Namespace My.Resources

    'the project's resources, from My Project\Resources.resx
    Friend Module Resources

        Friend ReadOnly Property Help As String
            Get
                ' Each read builds a new ResourceManager and looks up "Help" for the current UI
                ' culture, falling back to the neutral resources.
                Return New Global.System.Resources.ResourceManager("Quitter.Resources", GetType(Resources).Assembly).GetString("Help")
            End Get
        End Property

    End Module

End Namespace
