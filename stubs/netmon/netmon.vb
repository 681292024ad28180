' Plain stand-in for Network Monitor (netmon.exe), a Windows capture program that is not rebuilt
' here. It captures nothing: started as "netmon.exe /net:N /autostart", it makes the CAPTURES
' folder beside itself, where the consume test looks for saved captures, and ends.
Module Netmon

    Sub Main()
        ' Mono keeps the backslash of a path such as "/NM\netmon.exe" in the assembly's location
        Dim folder As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location.Replace("\", "/"))
        IO.Directory.CreateDirectory(IO.Path.Combine(folder, "CAPTURES"))
    End Sub

End Module
