Imports ADSIEdit
'Uploads the token of the .ini file named on the command line and prints it back.
Module Upload
    Sub Main(ByVal Args As String())
        Dim TokenID As String = UCase(Split(IO.Path.GetFileName(Args(0)), ".")(0))
        Call New ADSIEditor().SaveUserNameAndPassword("tokenadmin", "tokenpass")
        Dim Editor As New ADSIEditor() With {.CreationMode = True}
        Editor.IniFile = Args(0)
        Console.WriteLine(Editor.SoftTokenSTR(TokenID))
        Console.WriteLine("uSNChanged:  " & Editor.SoftToken_uSNChanged(TokenID))
        Console.WriteLine("whenChanged: " & Editor.SoftTokenChanged(TokenID))
    End Sub
End Module
