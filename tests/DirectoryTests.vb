Imports ADSIEdit
Imports System.DirectoryServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Text
Imports Xunit
'The partition, token and schema members on a fresh stand-in store, with an account saved and the RootDSE not yet read.
Public Class DirectoryTests
    Inherits Fresh
    Private Const Partition As String = "LDAP://localhost/DC=SelravioPartition,DC=example,DC=test"
    Private ReadOnly Editor As ADSIEditor

    Public Sub New()
        ' The account is saved before the editor below is built, so that editor finds it.
        Call New ADSIEditor().SaveUserNameAndPassword("tokenadmin", "S3cret!")
        Editor = New ADSIEditor()
    End Sub

    Private Function Temp(ByVal Name As String, ByVal Text As String) As String
        Temp = IO.Path.Combine(IO.Path.GetTempPath(), Name)
        IO.File.WriteAllText(Temp, Text)
    End Function

    <Fact>
    Public Sub PartitionIsCreatedOnceAndFoundAfter()
        Assert.Equal("localhost", Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Selravio\AD", "ADServer", ""))
        Assert.Null(Editor.SelravioPartition())
        Assert.True(Editor.CreateApplicationPartition())
        ' LowPart carries the change number. Comparing it after the second create shows that the
        ' existing partition was found and not rewritten.
        Dim Usn As Integer = Editor.SelravioPartition().InvokeGet("uSNChanged").LowPart
        Assert.True(Editor.CreateApplicationPartition())
        Assert.Equal("DC=SelravioPartition", Editor.SelravioPartition().Name)
        Assert.Equal(Usn, Editor.SelravioPartition().InvokeGet("uSNChanged").LowPart)
        'A domain path given by the caller names the domain that holds the partition.
        Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Selravio\AD", "ADServer", "dc2.example.test")
        Assert.Equal("DC=SelravioPartition", New ADSIEditor().SelravioPartition("LDAP://localhost/DC=example,DC=test").Name)
    End Sub

    <Fact>
    Public Sub TokenContainerIsCreatedWithThePartitionOnlyWhenAsked()
        Assert.Null(Editor.SoftTokenObject())
        Assert.Null(Editor.SelravioPartition())
        Assert.Equal("OU=SoftToken", Editor.SoftTokenObject(DoCreate:=True).Name)
        Assert.Equal("OU=SoftToken", Editor.SoftTokenObject().Name)
    End Sub

    <Fact>
    Public Sub ForceCreateInTheRegistryCreatesTheContainer()
        Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Selravio\AD", "ForceCreate", "1")
        Assert.Equal("OU=SoftToken", Editor.SoftTokenObject().Name)
    End Sub

    <Fact>
    Public Sub TokenIsStoredReadBackAndUpdated()
        ' DoCreate builds the partition, container and token entry as needed. The name is written
        ' as "token1" and read as "TOKEN1" by a second editor.
        Editor.SoftToken("token1", DoCreate:=True) = {1, 2, 3}
        Dim Reader As New ADSIEditor()
        Assert.Equal(New Byte() {1, 2, 3}, Reader.SoftToken("TOKEN1"))
        Assert.True(Editor.LastSaveUSN > 0)
        Assert.Equal(Editor.LastSaveUSN, Reader.LastLoadUSN)
        ' Neither the container nor the token may carry an Allow GenericAll rule for Everyone.
        Assert.False(OpenToEveryone("LDAP://localhost/OU=SoftToken,DC=SelravioPartition,DC=example,DC=test"))
        Assert.False(OpenToEveryone("LDAP://localhost/CN=TOKEN1,OU=SoftToken,DC=SelravioPartition,DC=example,DC=test"))

        Dim FirstUsn As ULong = Editor.LastSaveUSN
        ' Writing the same bytes again leaves LastSaveUSN unchanged, so an unchanged value is not
        ' committed.
        Editor.SoftToken("TOKEN1") = {1, 2, 3}
        Assert.Equal(FirstUsn, Editor.LastSaveUSN)
        Editor.SoftToken("TOKEN1") = {4, 5}
        Assert.Equal(New Byte() {4, 5}, Reader.SoftToken("TOKEN1"))
        Assert.True(Editor.LastSaveUSN > FirstUsn)
        Assert.Equal(Editor.LastSaveUSN, Reader.LastLoadUSN)
    End Sub

    <Fact>
    Public Sub TokenIsNotStoredWithoutCreation()
        ' Without DoCreate or CreationMode there is no entry to write into. LastSaveUSN stays 0,
        ' and reads give an empty array and a change number of zero.
        Editor.SoftToken("TOKEN1") = {1, 2, 3}
        Assert.Equal(0UL, Editor.LastSaveUSN)
        Assert.Empty(Editor.SoftToken("TOKEN1"))
        Assert.Equal(0UL, Editor.SoftToken_uSN_Changed("TOKEN1"))
    End Sub

    <Fact>
    Public Sub TokenTextIsStoredAndReadBack()
        Editor.SoftTokenSTR("TOKEN1", DoCreate:=True) = "[Generic]" & vbCrLf & "User=alice"
        Assert.Equal("[Generic]" & vbCrLf & "User=alice", New ADSIEditor().SoftTokenSTR("TOKEN1"))
    End Sub

    <Fact>
    Public Sub TokenTextFromAnIniIsStoredUnderBothNamesAndMarksTheFile()
        'On Linux the backslash is part of the file name, which the code splits off as on Windows.
        Dim IniPath As String = Temp("x\TOKEN2.ini", "[Generic]" & vbCrLf & "User=bob" & vbCrLf & "[Other]" & vbCrLf & "Key=1")
        ' CreationMode lets the write create the token. The value given is a file path, and the
        ' stored text appears under both the requested name and the file's base name.
        Editor.CreationMode = True
        Editor.SoftTokenSTR("TOKEN9") = IniPath
        Dim Stored As String = Editor.SoftTokenSTR("TOKEN2")
        Assert.Contains("User=bob", Stored)
        Assert.Contains("LastUpload=", Stored)
        Assert.Equal(Stored, Editor.SoftTokenSTR("TOKEN9"))
        Dim Lines As String() = IO.File.ReadAllLines(IniPath)
        ' The file gains LastUpload and uSNChanged lines after the last key of [Generic] and
        ' before [Other]. The upload time is masked because it varies between runs.
        Assert.Equal({"[Generic]", "User=bob", "LastUpload=", "uSNChanged=" & Editor.SoftToken_uSNChanged("TOKEN2"), "[Other]", "Key=1"},
                     Lines.Select(Function(l) If(l.StartsWith("LastUpload="), "LastUpload=", l)))
    End Sub

    <Fact>
    Public Sub IniFileIsUploadedUnderItsName()
        Editor.CreationMode = True
        Editor.IniFile = Temp("y\TOKEN3.ini", "[Generic]" & vbCrLf & "User=carol")
        ' A new editor reads the uploaded text back by the file's base name, given here in
        ' lowercase.
        Assert.Equal("[Generic]" & vbCrLf & "User=carol", New ADSIEditor().IniFile("token3"))
    End Sub

    <Fact>
    Public Sub ChangeNumberAndTimeFollowTheToken()
        Editor.SoftToken("TOKEN1", DoCreate:=True) = {1}
        ' The token's change number equals the number of the editor's last save, both as a number
        ' and as text.
        Assert.Equal(Editor.LastSaveUSN, Editor.SoftToken_uSN_Changed("TOKEN1"))
        Assert.Equal(Editor.LastSaveUSN.ToString(), Editor.SoftToken_uSNChanged("TOKEN1"))
        ' whenChanged is kept in UTC and cut to whole seconds, so it falls within the last minute.
        Assert.InRange(Editor.SoftTokenChanged("TOKEN1"), Date.UtcNow.AddMinutes(-1), Date.UtcNow)
    End Sub

    <Fact>
    Public Sub ObjectIsOpenedToEveryone()
        Editor.CreateApplicationPartition()
        Editor.ChangePermsEveryone(New DirectoryEntry(Partition))
        Assert.True(OpenToEveryone(Partition))
    End Sub

    'Whether the entry's security holds an Allow GenericAll rule for Everyone.
    Private Function OpenToEveryone(ByVal Path As String) As Boolean
        ' Everyone is resolved from its well-known SID, so the account name matches however the
        ' system spells it.
        Dim Everyone As IdentityReference = New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing).Translate(GetType(NTAccount))
        Dim Security As ActiveDirectorySecurity = New DirectoryEntry(Path).ObjectSecurity
        ' RemoveAccessRule returns True only when an identical rule was present. The entry is
        ' never committed, so the store is not affected.
        Return Security.RemoveAccessRule(New ActiveDirectoryAccessRule(Everyone, ActiveDirectoryRights.GenericAll, AccessControlType.Allow, ActiveDirectorySecurityInheritance.All))
    End Function

    <Fact>
    Public Sub ConfigurationContainerIsCreatedAndFoundAfter()
        Assert.Equal("CN=Configuration", Editor.ConfigurationObject().Name)
        ' Reading the container directly and then through a second editor must give the same
        ' change number, which shows the second call finds the container rather than recreating
        ' it.
        Dim Usn As Integer = New DirectoryEntry("LDAP://localhost/CN=Configuration,DC=SelravioPartition,DC=example,DC=test").InvokeGet("uSNChanged").LowPart
        Assert.Equal(Usn, New ADSIEditor().ConfigurationObject().InvokeGet("uSNChanged").LowPart)
    End Sub

    <Fact>
    Public Sub SchemaIsExtendedOnlyWhenAsked()
        ' Before any DoCreate the class is absent. The attribute is created first, then the class,
        ' and finally a new editor finds the class.
        Assert.Null(Editor.AD_Class(ADSIEditor.SelravioSchemaClass.CredentialSoftToken))
        Assert.Equal("CN=Selravio-Smartlogin-BLOB", Editor.AD_Attribute(ADSIEditor.SelravioSchemaAttributes.CredentialBlog, DoCreate:=True).Name)
        Assert.Equal("CN=Selravio-Smartlogin-Container", Editor.AD_Class(ADSIEditor.SelravioSchemaClass.CredentialSoftToken, DoCreate:=True).Name)
        Assert.Equal("CN=Selravio-Smartlogin-Container", New ADSIEditor().AD_Class(ADSIEditor.SelravioSchemaClass.CredentialSoftToken).Name)
    End Sub
End Class
