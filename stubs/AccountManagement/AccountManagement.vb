' STAND-IN for the Windows framework assembly System.DirectoryServices.AccountManagement, which Mono
' lacks. It holds only what 001_ValreDex's modVars calls, and looks the machine's local accounts up in
' this machine's own account files: users in /etc/passwd, groups in /etc/group.
Imports System.IO

Public Enum ContextType
    Machine
End Enum

''' <summary>The local machine's accounts; the account files are read on each search.</summary>
Public Class PrincipalContext
    Implements IDisposable

    Public Sub New(contextType As ContextType)
    End Sub

    ''' <summary>Nothing is held open: the account files are read whole on each search.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

''' <summary>A local user or group; a group's string form is its name.</summary>
Public Class Principal
    Public Property Name As String
    Friend PrimaryGroupId As String

    ''' <summary>The groups whose id is the user's primary group or whose member list names the user.</summary>
    Public Function GetGroups() As PrincipalSearchResult(Of Principal)
        ' Each line of /etc/group is name:password:gid:member,member
        Return New PrincipalSearchResult(Of Principal)(
            From fields In ReadAccountFile("/etc/group")
            Where fields(2) = PrimaryGroupId OrElse fields(3).Split(","c).Contains(Name)
            Select New Principal With {.Name = fields(0)})
    End Function

    Public Overrides Function ToString() As String
        Return Name
    End Function

    Friend Shared Function ReadAccountFile(path As String) As IEnumerable(Of String())
        Return From line In File.ReadAllLines(path)
               Where line.Trim <> "" AndAlso Not line.StartsWith("#")
               Select (line & ":::").Split(":"c)
    End Function
End Class

Public Class UserPrincipal
    Inherits Principal

    Public Sub New(context As PrincipalContext)
    End Sub
End Class

''' <summary>Finds the local users whose name is the query's name.</summary>
Public Class PrincipalSearcher
    Implements IDisposable

    Public Property QueryFilter As Principal

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    Public Function FindAll() As PrincipalSearchResult(Of Principal)
        ' Each line of /etc/passwd is name:password:uid:gid:...
        Return New PrincipalSearchResult(Of Principal)(
            From fields In Principal.ReadAccountFile("/etc/passwd")
            Where fields(0) = QueryFilter.Name
            Select New UserPrincipal(Nothing) With {.Name = fields(0), .PrimaryGroupId = fields(3)})
    End Function
End Class

Public Class PrincipalSearchResult(Of T)
    Implements IEnumerable(Of T), IDisposable

    Private ReadOnly found As List(Of T)

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    Friend Sub New(items As IEnumerable(Of T))
        found = items.ToList
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return found.GetEnumerator
    End Function

    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class
