Imports System.IO

''' <summary>The shipped web root (001's folder) and copies of it in temp folders.</summary>
Public Module WebRoot
    Public ReadOnly Property Shipped As String
        Get
            Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
            Do Until Directory.Exists(Path.Combine(dir, "001_CybetecSite"))
                dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
            Loop
            Return Path.Combine(dir, "001_CybetecSite", "src")
        End Get
    End Property

    ''' <summary>Copies web.config and the Sites folder; the folder goes in under both spellings the code uses.</summary>
    Public Function Copy() As String
        Dim target As String = Path.Combine(Path.GetTempPath(), "cybetec-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(target, "Sites"))
        File.Copy(Path.Combine(Shipped, "web.config"), Path.Combine(target, "web.config"))
        For Each f As String In Directory.GetFiles(Path.Combine(Shipped, "Sites"))
            File.Copy(f, Path.Combine(target, "Sites", Path.GetFileName(f)))
        Next
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            Process.Start("ln", "-s Sites """ & Path.Combine(target, "sites") & """").WaitForExit()
        End If
        Return target
    End Function
End Module
