' Holds module-wide state shared across the program: a controller for the data sync service,
' status flags, version strings and folder paths under the common application data folder.
' CheckAdminPermissions refreshes the shared isAdmin flag by looking up the current user's local
' machine group memberships.
Imports System.ServiceProcess
Imports LanleVel
Imports System.DirectoryServices.AccountManagement
Module modVars
    Public Const pmsyncsvc As String = "LanleVel Data Sync Service"
    Public WithEvents myPMService As New ServiceProcess.ServiceController(pmsyncsvc)
    Public isAdmin As Boolean
    Public my_version, new_version As String
    Public isBusy As Boolean = False
    Public temp_folder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\LanleVel\LanleVel Data Server\Updates"
    Public filepath As String
    Public progdata As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    Public devFile As String = $"{progdata}\LanleVel\DataWarehouseDev"
    Public logos_path = PMPointer.GetPMFolder & "\Logos"
    Public Function CheckAdminPermissions() As Boolean
        ' Reset first so that a true result from an earlier call does not survive when no matching
        ' group is found.
        isAdmin = False
        Using pc As New PrincipalContext(ContextType.Machine), ps As New PrincipalSearcher
            Dim qbe As New UserPrincipal(pc)
            qbe.Name = SystemInformation.UserName
            ps.QueryFilter = qbe
            Using results As PrincipalSearchResult(Of Principal) = ps.FindAll()
                For Each p As Principal In results
                    Using groups As PrincipalSearchResult(Of Principal) = p.GetGroups()
                        For Each gp As Principal In groups
                            ' This is an exact, case-sensitive match on the group's string form,
                            ' and a match for any found user sets the flag.
                            If gp.ToString = "Administrators" Then
                                isAdmin = True
                            End If
                        Next
                    End Using
                Next
            End Using
        End Using
        ' The result is both stored in the shared isAdmin and returned.
        Return isAdmin
    End Function
End Module
