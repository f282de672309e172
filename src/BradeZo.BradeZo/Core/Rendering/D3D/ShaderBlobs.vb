Namespace Core.Rendering.D3D

    ''' <summary>
    ''' The embedded shader bytecode (empty in this build) and a loader for compiled
    ''' shaders on disk.
    ''' </summary>
    Module ShaderBlobs

        Public ReadOnly Property VS As Byte() = Array.Empty(Of Byte)()
        Public ReadOnly Property PS As Byte() = Array.Empty(Of Byte)()

        ''' <summary>
        ''' Loads <c>FullScreenVS.cso</c> and <c>FullScreenPS.cso</c> from
        ''' <c>Shaders/</c> next to the executable, when both exist.
        ''' </summary>
        Public Function TryLoadFromDisk(ByRef vsBytes As Byte(), ByRef psBytes As Byte()) As Boolean
            Try
                Dim dir = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Shaders")
                Dim vsPath = IO.Path.Combine(dir, "FullScreenVS.cso")
                Dim psPath = IO.Path.Combine(dir, "FullScreenPS.cso")

                If IO.File.Exists(vsPath) AndAlso IO.File.Exists(psPath) Then
                    vsBytes = IO.File.ReadAllBytes(vsPath)
                    psBytes = IO.File.ReadAllBytes(psPath)
                    ' Both files must be non-empty. An empty one returns False but leaves the
                    ' arrays read in the outputs.
                    Return vsBytes IsNot Nothing AndAlso vsBytes.Length > 0 AndAlso
                           psBytes IsNot Nothing AndAlso psBytes.Length > 0
                End If
            Catch
                ' Treated as not found.
            End Try

            ' Both outputs are cleared on every not-found path.
            vsBytes = Nothing
            psBytes = Nothing
            Return False
        End Function

    End Module

End Namespace
