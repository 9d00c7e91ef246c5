Imports LanleVel

''' <summary>Opens both path dialogs over the pointer file under %PUBLIC%\LanleVel.</summary>
Module Program
    <STAThread>
    Sub Main()
        ' The pointer file is created only when it is missing. Both dialogs below read the data
        ' path through it and save it back.
        If Not PMPointer.PMPointerExists() Then PMPointer.CreatePointerXML()
        Console.WriteLine("Pointer: " & PMPointer.GetPointerPath)
        Using spec As New frmProjectSpec
            spec.ShowDialog()
        End Using
        ' The data path is printed after each dialog because saving in either one rewrites the
        ' path that the next dialog shows.
        Console.WriteLine("Data after ProjectSpec Paths: " & PMPointer.GetDataPath)
        Using symbols As New frmProjectSymbols
            symbols.ShowDialog()
        End Using
        Console.WriteLine("Data after ProjectSymbols Paths: " & PMPointer.GetDataPath)
    End Sub
End Module
