Imports ValreDex

''' <summary>Prints the manager's admin check and its shared paths.</summary>
Module Program
    Sub Main()
        Console.WriteLine("User: " & SystemInformation.UserName)
        ' CheckAdminPermissions runs before isAdmin is printed because the call sets that flag.
        ' The test shows it turning a preset True into False for a user outside Administrators.
        Console.WriteLine("CheckAdminPermissions(): " & modVars.CheckAdminPermissions())
        Console.WriteLine("isAdmin: " & modVars.isAdmin)
        Console.WriteLine("Service: " & modVars.pmsyncsvc)
        Console.WriteLine("temp_folder: " & modVars.temp_folder)
        Console.WriteLine("devFile: " & modVars.devFile)
        Console.WriteLine("logos_path: " & modVars.logos_path)
    End Sub
End Module
