Imports System.Reflection
Imports System.Configuration.Install
Public Class clsSelfInstaller

    ''' <summary>
    ''' Gets the location of the executable created for your project.
    ''' </summary>
    ''' <remarks>IMPORTANT: You should compile this code into an application in Visual Studio to avoid receiving the incorrect project's executable path if you're using multiple projects</remarks>
    Private Shared ReadOnly _exePath As String = Assembly.GetExecutingAssembly().Location

    ''' <summary>
    ''' Installs the current project's service into the Service Control Manager.
    ''' </summary>
    ''' <returns>Whether the installation succeeded</returns>
    Public Shared Function InstallMe() As Boolean
        Try
            ManagedInstallerClass.InstallHelper(New String() {_exePath})
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Uninstalls the current project's service from the Service Control Manager.
    ''' </summary>
    ''' <returns>Whether the uninstallation succeeded</returns>
    Public Shared Function UninstallMe() As Boolean
        Try
            ManagedInstallerClass.InstallHelper(New String() {"/u", _exePath})
        Catch
            Return False
        End Try
        Return True
    End Function

End Class
