<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Folders

    ' A new empty folder under the temporary folder, with a path ending in a separator
    Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

End Module
