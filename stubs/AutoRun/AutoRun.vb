' Stand-in for the device's autorun program AutoRun-Titan.exe, which TAutoinstall embeds and
' starts after Install. The device's program installs the cabs of the config and soft-resets;
' this one only appends a line with its arguments to \Temp\AutoRun.log.
Module AutoRun
    Sub Main(ByVal args() As String)
        IO.File.AppendAllText("\Temp\AutoRun.log", String.Join(" ", args) & vbCrLf)
    End Sub
End Module
