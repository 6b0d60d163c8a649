Namespace My.Resources

    ''' <summary>
    ''' The project's resources. MelreTor is the log4net configuration, embedded from
    ''' MelreTor.log4net.config.
    ''' </summary>
    <HideModuleName()>
    Friend Module Resources

        Friend ReadOnly Property MelreTor() As Byte()
            Get
                Using stream As IO.Stream = GetType(Resources).Assembly.GetManifestResourceStream("MelreTor.log4net.config")
                    Dim bytes(CInt(stream.Length) - 1) As Byte
                    stream.Read(bytes, 0, bytes.Length)
                    Return bytes
                End Using
            End Get
        End Property

    End Module

End Namespace
