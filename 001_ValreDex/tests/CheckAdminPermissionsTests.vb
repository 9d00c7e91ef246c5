Public Class CheckAdminPermissionsTests
    <Fact>
    Public Sub UserInNoAdministratorsGroupIsNotAdmin()
        ' This machine has no local group named Administrators with the current user in it.
        Assert.DoesNotContain(File.ReadAllLines("/etc/group"), Function(line) line.StartsWith("Administrators:") AndAlso line.Split(":"c)(3).Split(","c).Contains(Environment.UserName))
        ValreDex.modVars.isAdmin = True
        Assert.False(ValreDex.modVars.CheckAdminPermissions())
        Assert.False(ValreDex.modVars.isAdmin)
    End Sub
End Class
