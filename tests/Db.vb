Imports System.Diagnostics

''' <summary>Reads and sets rows of the site's databases through the mariadb client.</summary>
Public Module Db
    Public Function Sql(query As String, Optional database As String = "posinventory") As String
        ' -N drops the header row and -B gives tab-separated output, so one row comes back as its
        ' values joined by tabs, as the tests compare them.
        Dim info As New ProcessStartInfo("mariadb", "-h127.0.0.1 -uposuser -ppospass -N -B " & database) With {
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p = Process.Start(info)
            p.StandardInput.Write(query)
            ' Closing input ends the script, so the client runs it and exits.
            p.StandardInput.Close()
            Dim output = p.StandardOutput.ReadToEnd()
            Dim errors = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException(errors)
            Return output.Trim()
        End Using
    End Function
End Module
