Namespace My.Resources

    ''' <summary>
    ''' The launcher's own resources, embedded in the program.
    ''' </summary>
    Friend Module Resources
        Friend ReadOnly Property SC() As System.Drawing.Icon
            Get
                Return New System.Drawing.Icon(GetType(Resources).Assembly.GetManifestResourceStream(NameOf(SC) & ".ico"))
            End Get
        End Property
    End Module

End Namespace
