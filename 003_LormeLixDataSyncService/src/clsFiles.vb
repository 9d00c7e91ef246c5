Imports System.IO
Public Class clsFiles

    ''' <summary>
    ''' Deletes each listed path that exists as a file and skips absent paths; an exception from any
    ''' delete stops the loop, so later paths stay in place, and it is passed on to the caller.
    ''' </summary>
    Public Shared Sub DeleteFiles(_deletefiles As List(Of String))
        Try
            For Each item In _deletefiles
                If File.Exists(item) Then
                    File.Delete(item)
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Builds the LanleVel\Data folder under the folder from GetPublicFolder, creating the parent
    ''' before the child; folders that already exist are left untouched, so repeated calls do
    ''' nothing extra.
    ''' </summary>
    Public Shared Sub CreateDataFolder()
        Try
            Dim dataroot = LanleVel.PMPointer.GetPublicFolder
            Dim corepath = dataroot & "\LanleVel"
            Dim datapath = corepath & "\Data"
            If Not Directory.Exists(corepath) Then
                Directory.CreateDirectory(corepath)
            End If
            If Not Directory.Exists(datapath) Then
                Directory.CreateDirectory(datapath)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

End Class
