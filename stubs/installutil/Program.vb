' Stand-in for InstallUtil's part in the setup, since Debian's installutil sets no Context on an
' installer and passes no /name=value parameters. It loads the assembly named on the command line
' and, for each Installer that carries RunInstaller(True), gives it a Context whose Parameters hold
' each /name=value of the command line, then calls Install, or Uninstall with /u.
' Usage: mono installutil.exe [/u] [/name=value ...] <assembly>
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Reflection

Module Program

    Function Main(ByVal args() As String) As Integer
        ' Mono's InstallContext keeps the slash in each parameter's name, so the names are cut here.
        Dim oContext As New InstallContext()
        For Each sArg As String In args
            Dim nEquals As Integer = sArg.IndexOf("="c)
            If sArg.StartsWith("/") AndAlso nEquals > 1 Then oContext.Parameters(sArg.Substring(1, nEquals - 1)) = sArg.Substring(nEquals + 1)
        Next
        Try
            For Each oType As Type In Assembly.LoadFrom(args.Last()).GetTypes()
                Dim oRun As RunInstallerAttribute = CType(Attribute.GetCustomAttribute(oType, GetType(RunInstallerAttribute)), RunInstallerAttribute)
                If GetType(Installer).IsAssignableFrom(oType) AndAlso oRun IsNot Nothing AndAlso oRun.RunInstaller Then
                    Dim oInstaller As Installer = CType(Activator.CreateInstance(oType), Installer)
                    oInstaller.Context = oContext
                    If args.Contains("/u") Then
                        oInstaller.Uninstall(Nothing)
                    Else
                        oInstaller.Install(New Hashtable)
                    End If
                End If
            Next
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString)
            Return 1
        End Try
        Return 0
    End Function

End Module
