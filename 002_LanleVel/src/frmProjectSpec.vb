''' <summary>
''' Form for viewing and changing the data folder kept in the pointer file: it shows the saved path
''' on load, lets the user browse or type another, and saves it when Button3 is clicked, while
''' Button4 refills the box with the default.
''' </summary>
Public Class frmProjectSpec
   Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
      Dim fd As New FolderBrowserDialog()
      If fd.ShowDialog() = DialogResult.OK Then
         ' Browsing saves at once, even if the form is later closed without Button3.
         PMPointer.SaveDataPath(fd.SelectedPath)
         TextBox1.Text = fd.SelectedPath
      End If
   End Sub

   Private Sub frmPaths_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
      TextBox1.Text = PMPointer.GetDataPath
   End Sub

   Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
      Try
         PMPointer.SaveDataPath(TextBox1.Text)
         Me.DialogResult = Windows.Forms.DialogResult.OK
      Catch ex As Exception
         MsgBox(ex.ToString)
      End Try
   End Sub

   Private Sub Button4_Click(sender As System.Object, e As System.EventArgs) Handles Button4.Click
      ' This only fills the box; nothing is saved until Button3 is clicked.
      TextBox1.Text = PMPointer.GetDefaultDataPath
   End Sub
End Class
