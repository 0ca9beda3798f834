''' <summary>
''' Demonstrates a full round trip on one current-user subkey: create it, write a string and an
''' integer, read them back, list the value names, then delete the key and confirm it is gone.
''' </summary>
Module Program
    Sub Main()
        Dim Reg As New CRegistry
        Dim Hive As CRegistry.RootKey = CRegistry.RootKey.HKEY_CURRENT_USER
        Dim SubKey As String = "Software\ConfigExample"

        Console.WriteLine("CreateKey: " & Reg.CreateKey(Hive, SubKey))
        ' False asks SetValue not to create a missing key, so these writes depend on CreateKey
        ' above.
        Console.WriteLine("SetValue Greeting: " & Reg.SetValue(Hive, SubKey, "Greeting", "hello", False))
        Console.WriteLine("SetValue Count: " & Reg.SetValue(Hive, SubKey, "Count", 3, False))
        Console.WriteLine("GetValueString Greeting: " & Reg.GetValueString(Hive, SubKey, "Greeting", "none"))
        Console.WriteLine("GetValueInt Count: " & Reg.GetValueInt(Hive, SubKey, "Count", 0))
        Console.WriteLine("GetAllValueNameStrings: " & String.Join(", ", Reg.GetAllValueNameStrings(Hive, SubKey)))
        Console.WriteLine("KeyExists: " & Reg.KeyExists(Hive, SubKey))
        Console.WriteLine("DeleteKey: " & Reg.DeleteKey(Hive, SubKey))
        Console.WriteLine("KeyExists after DeleteKey: " & Reg.KeyExists(Hive, SubKey))
    End Sub
End Module
