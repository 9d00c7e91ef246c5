' STAND-IN for the PM Access sign-in service (access-db.example:60294), which is not rebuilt here.
' Every sign-in succeeds and grants no test catalogs.

''' <summary>The answer of a sign-in: the test catalogs granted, one row per EnterpriseId.</summary>
Public Class PMAccessLogin
    Public Property dtCatalogTesting As New DataTable("CAT_TEST")

    Public Sub New()
        dtCatalogTesting.Columns.Add("EnterpriseId")
    End Sub

    Public Shared Function Login(server As String, port As String) As PMAccessLogin
        Return New PMAccessLogin
    End Function
End Class
