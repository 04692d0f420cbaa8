' Checks that saved account credentials land in the registry and that new editor instances read
' them back. The password is not stored as given, a wrong passphrase yields an empty user, and a
' copy under the current user takes precedence over the machine-wide one.
Imports ADSIEdit
Imports Microsoft.Win32
Imports Xunit
Public Class AccountTests
    Inherits Fresh

    <Fact>
    Public Sub SavedAccountIsReadBackByANewEditor()
        Call New ADSIEditor().SaveUserNameAndPassword("tokenadmin", "S3cret!")
        Assert.NotEqual("", Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Selravio\AD", "Securet1", ""))
        Assert.NotEqual("S3cret!", Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Selravio\AD", "Securet2", ""))
        Assert.Equal("tokenadmin", New ADSIEditor().User)
    End Sub

    <Fact>
    Public Sub WrongPassphraseReadsNothing()
        Call New ADSIEditor().SaveUserNameAndPassword("tokenadmin", "S3cret!", "phrase one")
        Dim Editor As New ADSIEditor()
        Editor.ReadUserNameAndPassword("phrase two")
        Assert.Equal("", Editor.User)
        Editor.ReadUserNameAndPassword("phrase one")
        Assert.Equal("tokenadmin", Editor.User)
    End Sub

    <Fact>
    Public Sub CurrentUserAccountComesBeforeMachineAccount()
        Call New ADSIEditor().SaveUserNameAndPassword("useradmin", "S3cret!")
        For Each Name As String In {"Securet1", "Securet2"}
            ' Copies the first saved pair into HKEY_CURRENT_USER before the machine copy is
            ' overwritten, so the user name read back shows which hive wins.
            Registry.SetValue("HKEY_CURRENT_USER\Software\Selravio\AD", Name, Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Selravio\AD", Name, ""))
        Next
        Call New ADSIEditor().SaveUserNameAndPassword("machineadmin", "S3cret!")
        Assert.Equal("useradmin", New ADSIEditor().User)
    End Sub
End Class
