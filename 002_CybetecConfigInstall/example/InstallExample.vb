Imports System.Configuration.Install

''' <summary>
''' Does the installer host's part (installutil or an MSI custom action) and no more: each NAME=value
''' argument becomes a parameter of a new InstallContext, then CybetecConfigInstaller.Install runs.
''' </summary>
Module InstallExample
    Function Main(ByVal args As String()) As Integer
        Dim context As New InstallContext()
        For Each arg As String In args
            Dim k As Integer = arg.IndexOf("="c)
            If k > 0 Then context.Parameters(arg.Substring(0, k)) = arg.Substring(k + 1)
        Next
        Dim installer As New CybetecConfigInstaller()
        installer.Context = context
        installer.Install(New Hashtable())
        Return 0
    End Function
End Module
