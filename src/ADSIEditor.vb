' Stores per-token byte blobs as objects in an Active Directory application partition and exposes
' the store to COM through the ADSIEditor class. Reads and writes go through the SoftToken
' property, which builds the path CN=<ID>,OU=SoftToken,<partition>,<domain>. When a token is
' missing and creation is enabled, the setter asks SoftTokenObject for the OU, which falls back to
' the partition getter and CreateApplicationPartition; AD_Attribute and AD_Class add the matching
' schema attribute and class. Server name, naming context and bind credentials are shared fields
' filled lazily by GetRootDSE and ReadUserNameAndPassword, and any explicit username/password pair
' passed to a member overwrites them for later calls. Most members run under On Error Resume Next,
' so failures show up only as empty arrays, Nothing or zero. Whether an entry exists is tested by
' reading its Name after binding and checking Err.
Imports System.DirectoryServices
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports SDirectoryServices = System.DirectoryServices
''' <summary>
''' The three GUIDs here must stay identical to the ClassId, InterfaceId and EventsId constants
''' below; changing one side alone makes the constants report a different COM identity than the one
''' registered.
''' </summary>
<Microsoft.VisualBasic.ComClass("E553F751-C75D-49ca-953F-8FB5A09A9D64", "F0E0B466-4E63-4711-9933-B6DABE739B14", "156EC561-C379-4e18-A917-1E68CA78A5AC")> _
Public Class ADSIEditor
    Implements iADSIEditor

    Public Const ClassId As String = "E553F751-C75D-49ca-953F-8FB5A09A9D64"
    Public Const InterfaceId As String = "F0E0B466-4E63-4711-9933-B6DABE739B14"
    Public Const EventsId As String = "156EC561-C379-4e18-A917-1E68CA78A5AC"
    Public Const ProgId As String = "ADSIEdit.ADSIEditor"

    ''' <summary>
    ''' Named flag put into instanceType of new schema entries; the partition and OU creation code
    ''' writes a literal instanceType instead.
    ''' </summary>
    Private Const DS_INSTANCETYPE_NC_IS_WRITEABLE As Integer = &H4
    ''' <summary>
    ''' Default passphrase for the registry credential store. ReadUserNameAndPassword uses it as its
    ''' default, and SaveUserNameAndPassword substitutes it for a blank passphrase. Both sides must
    ''' hash the same passphrase, or the stored pair no longer decrypts.
    ''' </summary>
    Private Const ClearPass As String = "<ENCRYPTION-PASSPHRASE>"
    Private Const PartitionName As String = "SelravioPartition"
    ''' <summary>
    ''' Base OID for created schema entries: the class gets this value plus ".1.4" and the attribute
    ''' gets this value plus ".2.2". Lookups go by CN only, so an existing class or attribute with a
    ''' different ID is still reused.
    ''' </summary>
    Private Const Selravio_OID As String = "1.2.840.113556.1.8000.2554.34571.55765.54980.18149.39302.11463616.2376609"
    ''' <summary>
    ''' LDAP name of the schema class. AD_Class creates it, and the SoftToken setter uses it as the
    ''' object class of each new token object.
    ''' </summary>
    Private Const TokenClass As String = "Selravio-Smartlogin-Container"
    ''' <summary>
    ''' Attribute that holds a token's bytes. It is read and written with InvokeGet/InvokeSet and is
    ''' listed in the class's mayContain, so the class and this name must stay in step.
    ''' </summary>
    Private Const TokenValue As String = "Selravio-Smartlogin-BLOB"

    ''' <summary>
    ''' Shared bind credentials. Any member given both a nonblank username and a nonblank password
    ''' stores them here, so later calls without credentials bind as the last pair passed.
    ''' </summary>
    Private _user As String = ""
    Private _pass As String = ""
    Private _path As String = ""
    Private _server As String = ""
    Private _DataPath As String = ""
    Private _SelravioPath As String = ""
    Private _CertificatesPath As String = ""
    Private _SchemaClassName As String = ""
    ''' <summary>
    ''' Naming context and DC host name cached by GetRootDSE. They are not looked up again once both
    ''' are nonempty, and every LDAP path in the class is built from them.
    ''' </summary>
    Private _defaultNamingContext As String = ""
    Private _ADServer As String = ""
    ''' <summary>
    ''' Set True whenever CreateApplicationPartition or the partition getter confirms the partition
    ''' by reading its Name.
    ''' </summary>
    Private _PartitionExists As Boolean = False
    ''' <summary>
    ''' Cached partition entry, filled and read only by ConfigurationObject, so later configuration
    ''' lookups skip the partition probe.
    ''' </summary>
    Private _SelravioPartition As DirectoryServices.DirectoryEntry = Nothing
    ''' <summary>
    ''' USN of the last token written or confirmed by the SoftToken setter. SoftTokenSTR sets it to
    ''' 0 before each write, so a nonzero value afterwards shows that this write reached the
    ''' directory.
    ''' </summary>
    Public LastSaveUSN As ULong = Nothing
    ''' <summary>
    ''' USN of the last token read by the SoftToken getter. A failed read leaves it unchanged, so it
    ''' may still belong to an earlier token.
    ''' </summary>
    Public LastLoadUSN As ULong = Nothing
    Private CertificatesEntry As DirectoryServices.DirectoryEntry = Nothing
    Private SelravioEntry As DirectoryServices.DirectoryEntry = Nothing
    Private Root As DirectoryServices.DirectoryEntry = Nothing
    ''' <summary>
    ''' Set True by SoftTokenObject only after it has created and committed the OU. The SoftToken
    ''' setter clears it before asking for the container.
    ''' </summary>
    Private SofttokenJustCreated As Boolean = False
    ''' <summary>
    ''' Each enum has one member, and the Select Case in AD_Class and AD_Attribute handles only that
    ''' member; any other value leaves the names empty, so nothing is looked up and Nothing is
    ''' returned.
    ''' </summary>
    Public Enum SelravioSchemaClass
        CredentialSoftToken
    End Enum
    Public Enum SelravioSchemaAttributes
        CredentialBlog
    End Enum
    ''' <summary>
    ''' When True, SoftTokenObject, ConfigurationObject, AD_Class and AD_Attribute treat DoCreate as
    ''' True. The partition getter does not check it, but it is reached through SoftTokenObject with
    ''' DoCreate already forced.
    ''' </summary>
    Public CreationMode As Boolean = False
    ''' <summary>
    ''' The getter loads the registry credentials on demand when the name is blank, so reading User
    ''' can also fill _pass.
    ''' </summary>
    Public Property User() As String
        Get
            If Trim(_user) = "" Then
                ReadUserNameAndPassword(ClearPass)
            End If
            Return _user
        End Get
        Set(ByVal value As String)
            _user = value
        End Set
    End Property
    ''' <summary>
    ''' Write-only, so a COM client can set the bind password but cannot read it back.
    ''' </summary>
    Public WriteOnly Property pass() As String
        Set(ByVal value As String)
            _pass = value
        End Set
    End Property
    ''' <summary>
    ''' GetRootDSE runs first and already loads the stored registry credentials. The arguments
    ''' replace them only if both are nonblank; otherwise the stored pair stays in use.
    ''' </summary>
    Public Sub New(ByVal ADUsername As String, ByVal ADPassword As String)
        On Error Resume Next
        GetRootDSE()
        If (Not Trim(ADUsername) = "") And (Not Trim(ADPassword) = "") Then
            _user = ADUsername
            _pass = ADPassword
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' GetRootDSE has usually loaded the credentials already; the second call does nothing once
    ''' both fields are set.
    ''' </summary>
    Public Sub New()
        On Error Resume Next
        GetRootDSE()
        ReadUserNameAndPassword(ClearPass)
        Err.Clear()
    End Sub
    '======================================================================================
    Public Sub ReadUserNameAndPassword(Optional ByVal EncPassWord As String = ClearPass)
        On Error Resume Next
        Dim PassHash As String = ""
        Dim PasswdEncPass As String = ""
        Dim UsernmEncPass As String = ""
        Dim PlainPassword As String = ""
        Dim PlainUsername As String = ""
        ' The passphrase hash is the key for the password. The username's key is the decrypted
        ' password followed by that hash, so the username can only be recovered after the
        ' password.
        PassHash = Crypto.GenerateMD5Hash(EncPassWord, True)
        If _user = "" Or _pass = "" Then
            UsernmEncPass = PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\AD\Securet1", True, False)
            PasswdEncPass = PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\AD\Securet2", True, False)
            ' Both HKCU values are discarded if either is missing, so the pair always comes from a
            ' single hive.
            If UsernmEncPass = "" Or PasswdEncPass = "" Then
                UsernmEncPass = ""
                PasswdEncPass = ""
                UsernmEncPass = PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\AD\Securet1", True, False)
                PasswdEncPass = PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\AD\Securet2", True, False)
            End If
            ' Each decrypted value must be nonempty before anything is assigned. A wrong
            ' passphrase therefore leaves both fields as they were instead of half-filled.
            If Not UsernmEncPass = "" And Not PasswdEncPass = "" Then
                PlainPassword = Crypto.Decrypt(PasswdEncPass, PassHash)
                If Not PlainPassword = "" Then
                    PlainUsername = Crypto.Decrypt(UsernmEncPass, PlainPassword & PassHash)
                    If Not PlainUsername = "" Then
                        _user = PlainUsername
                        _pass = PlainPassword
                    End If
                End If
            End If
        End If
        Err.Clear()
    End Sub
    '======================================================================================
    Public Function IsCertificateRevoked(ByVal CertBytes As Byte(), _
                                        Optional ByVal TestEndCertOnly As Boolean = False, _
                                        Optional ByRef IsRevoked As Boolean = Nothing, _
                                        Optional ByRef StatusUnknown As Boolean = Nothing, _
                                        Optional ByRef isExpired As Boolean = Nothing, _
                                        Optional ByRef InvalidSignature As Boolean = Nothing) As Boolean Implements iADSIEditor.IsCertificateRevoked
        On Error Resume Next
        Dim retval As Boolean
        ' Pass-through to PlainHelper, whose ByRef flags flow straight back to the caller. If the
        ' call raises, the result stays False and the flags keep their incoming values.
        retval = PlainHelper.IsCertificateRevoked(CertBytes, TestEndCertOnly, IsRevoked, StatusUnknown, isExpired, InvalidSignature)
        Err.Clear()
        Return retval
    End Function
    '======================================================================================
    '======================================================================================
    Public Sub SaveUserNameAndPassword(ByVal sUsername As String, ByVal sPassword As String, Optional ByVal EncPassWord As String = "") Implements iADSIEditor.SaveUserNameAndPassword
        On Error Resume Next
        Dim PasswdEncPass As String = ""
        Dim UsernmEncPass As String = ""
        If Trim(EncPassWord) = "" Then
            EncPassWord = ClearPass
        End If
        ' The same key layout as the reader: the password is encrypted under the passphrase hash,
        ' and the username under the password plus the hash.
        PasswdEncPass = Crypto.GenerateMD5Hash(EncPassWord, True)
        If (Not sUsername = "") And (Not sPassword = "") Then
            UsernmEncPass = Crypto.Encrypt(sUsername, sPassword & PasswdEncPass)
            PasswdEncPass = Crypto.Encrypt(sPassword, PasswdEncPass)
            PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\AD\Securet1", True, False) = UsernmEncPass
            PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\AD\Securet2", True, False) = PasswdEncPass
        End If
        Err.Clear()
    End Sub
    Private Sub ReadADPath()
        On Error Resume Next
        Err.Clear()
    End Sub
    '======================================================================================
    Private Sub GetRootDSE()
        On Error Resume Next
        If Trim(_user) = "" Or Trim(_pass) = "" Then
            ReadUserNameAndPassword(ClearPass)
        End If
        If _ADServer = "" Then
            _ADServer = PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\AD\ADServer", True, False)
        End If
        If _defaultNamingContext = "" Then
            _defaultNamingContext = PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\AD\defaultNamingContext", True, False)
        End If
        ' Both values are taken from RootDSE even if one was cached. They are written back to HKLM
        ' only when both came back nonempty, so a partial answer is not persisted.
        If _ADServer = "" Or _defaultNamingContext = "" Then
            Dim adsRootEntry As DirectoryServices.DirectoryEntry
            adsRootEntry = New DirectoryServices.DirectoryEntry("LDAP://RootDSE")
            _defaultNamingContext = adsRootEntry.Properties("defaultNamingContext").Value
            _ADServer = adsRootEntry.Properties("dnsHostName").Value
            If Not (_defaultNamingContext = "") And Not (_ADServer = "") Then
                PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\AD\defaultNamingContext", True, False) = _defaultNamingContext
                PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\AD\ADServer", True, False) = _ADServer
            End If
            adsRootEntry.Close()
            adsRootEntry = Nothing
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Makes sure the application partition exists. It probes the partition path, creates a
    ''' domainDNS child under the domain head if the probe fails, then probes again. It returns True
    ''' if the partition was found or confirmed after creation, and False when no domain path can be
    ''' formed.
    ''' </summary>
    Public Function CreateApplicationPartition(Optional ByVal DCADsPath As String = "", _
    Optional ByVal PartitionPath As String = "DC=SelravioPartition", _
    Optional ByVal Description As String = "Selravio AD Partition", _
    Optional ByVal ADUsername As String = "", _
    Optional ByVal ADPassword As String = "") As Boolean
        On Error Resume Next
        Dim deSub As DirectoryEntry = Nothing
        Dim Partition As DirectoryEntry
        Dim deDC As DirectoryEntry = Nothing
        Dim Parent As String = ""
        Dim deSubName As String = ""
        Dim PartitionADsPath As String = ""
        Dim PartitionExist As Boolean = False
        Dim retval As Boolean = False

        GetRootDSE()
        If Trim(DCADsPath) = "" Then
            If Not _defaultNamingContext = "" And Not _ADServer = "" Then
                DCADsPath = "LDAP://" & _ADServer & "/" & _defaultNamingContext
            End If
        End If
        If Not Trim(PartitionPath) = "" Then
            ' A bare partition name is turned into an RDN, for example "P" becomes "DC=P"; any
            ' value already containing "=" is kept as given.
            If InStr(PartitionPath, "=") = 0 Then
                PartitionPath = "DC=" & Trim(PartitionPath)
            End If
        End If
        ' Missing arguments are filled from the shared pair, and a complete pair is stored back,
        ' so later members bind with the same account.
        If Trim(ADUsername) = "" Or Trim(ADPassword) = "" Then
            If (Not Trim(_user) = "") And (Not Trim(_pass) = "") Then
                ADUsername = _user
                ADPassword = _pass
            End If
        End If
        If (Not Trim(ADUsername) = "") And (Not Trim(ADPassword) = "") Then
            _user = ADUsername
            _pass = ADPassword
        End If
        PartitionExist = False
        'Check if partition exists first...
        If (Not DCADsPath = "") And (Not PartitionPath = "") Then
            Err.Clear()
            'First do a partition path check, if its format is correct...

            'This will be the root path.....
            Parent = Split(DCADsPath, "/")(UBound(Split(DCADsPath, "/")))
            'Main part of partition....
            If Not Parent = "" Then
                PartitionADsPath = Left(DCADsPath, Len(DCADsPath) - 1 - Len(Parent))
                If Not PartitionADsPath = "" Then
                    PartitionADsPath = PartitionADsPath & "/" & PartitionPath & "," & Parent
                    deSub = Nothing
                    If Not Trim(ADPassword) = "" And Not Trim(ADUsername) = "" Then
                        deSub = New DirectoryEntry(PartitionADsPath, ADUsername, ADPassword, SDirectoryServices.AuthenticationTypes.Secure _
                                                   Or SDirectoryServices.AuthenticationTypes.Delegation)
                    Else
                        deSub = New DirectoryEntry(PartitionADsPath)
                    End If
                    Err.Clear()
                    ' DirectoryEntry binds lazily, so reading Name is the real existence and
                    ' credential test. Err is cleared just before, so Err.Number reflects only
                    ' this bind.
                    deSubName = Trim(deSub.Name)
                    If Not deSubName = "" Then
                        If Err.Number = 0 Then
                            PartitionExist = True
                            _PartitionExists = True
                            retval = True
                        Else
                            ' The credentialed bind failed, so the probe is repeated with the
                            ' default constructor, which binds as the calling process.
                            deSub.Close()
                            deSub = Nothing
                            Err.Clear()
                            deSub = New DirectoryEntry(PartitionADsPath)
                            Err.Clear()
                            deSubName = Trim(deSub.Name)
                            If Not deSubName = "" Then
                                If Err.Number = 0 Then
                                    PartitionExist = True
                                    _PartitionExists = True
                                    retval = True
                                End If
                            End If
                        End If
                    Else
                        ' The name came back empty, so the same retry as the process identity is
                        ' made.
                        deSub.Close()
                        deSub = Nothing
                        Err.Clear()
                        deSub = New DirectoryEntry(PartitionADsPath)
                        Err.Clear()
                        deSubName = Trim(deSub.Name)
                        If Not deSubName = "" Then
                            If Err.Number = 0 Then
                                PartitionExist = True
                                _PartitionExists = True
                                retval = True
                            End If
                        End If
                    End If
                    deSub.Close()
                    deSub = Nothing
                End If

            End If
            ' Creation runs only after both probes fail. FastBind in the credentialed bind skips
            ' ADSI's object-class lookup on the domain head.
            If Not PartitionExist Then
                Err.Clear()
                If Not Trim(ADPassword) = "" And Not Trim(ADUsername) = "" Then
                    deDC = New DirectoryEntry( _
                                DCADsPath, _
                                ADUsername, _
                                ADPassword, _
                                SDirectoryServices.AuthenticationTypes.Secure Or _
                                SDirectoryServices.AuthenticationTypes.FastBind Or SDirectoryServices.AuthenticationTypes.Delegation)
                Else
                    deDC = New DirectoryEntry(DCADsPath)
                End If
                'partition
                Partition = deDC.Children.Add(PartitionPath, "domainDNS")

                Partition.Properties("instanceType").Value = 5


                Partition.Properties("description").Value = Description
                Partition.Properties("adminDescription").Value = Description
                Partition.Properties("adminDisplayName").Value = Description
                Partition.CommitChanges()
                Partition.Properties("instanceType").Value = 5
                Partition.Properties("description").Value = Description
                Partition.Properties("adminDescription").Value = Description
                Partition.Properties("adminDisplayName").Value = Description

                Partition.CommitChanges()
                deDC.CommitChanges()

                Partition.Close()
                deDC.Close()

                ' The result comes from a fresh probe rather than from the commits, because errors
                ' during creation are swallowed. If no partition path could be built, retval stays
                ' False even when creation succeeded.
                If Not PartitionADsPath = "" Then
                    If Not Trim(ADPassword) = "" And Not Trim(ADUsername) = "" Then
                        deSub = New DirectoryEntry(PartitionADsPath, ADUsername, ADPassword, SDirectoryServices.AuthenticationTypes.Secure _
                                                   Or SDirectoryServices.AuthenticationTypes.Delegation)
                    Else
                        deSub = New DirectoryEntry(PartitionADsPath)
                    End If
                    Err.Clear()
                    deSubName = Trim(deSub.Name)

                    If Not deSubName = "" Then
                        If Err.Number = 0 Then
                            PartitionExist = True
                            _PartitionExists = True
                            retval = True
                        End If
                    End If
                    deSub.Close()
                    deSub = Nothing
                End If
            Else
                ' The partition already existed, so True is returned without writing anything.
                retval = True
            End If

        End If
        Partition = Nothing
        deDC = Nothing

        Err.Clear()

        Return retval
    End Function
    ''' <summary>
    ''' The getter returns the stored token as UTF-8 text through SoftTokenSTR; a blank TokenID
    ''' gives an empty string without touching the directory.
    ''' </summary>
    Public Property IniFile(Optional ByVal TokenID As String = "", _
                                Optional ByVal DCADsPath As String = "", _
                                    Optional ByVal PartitionPath As String = "DC=SelravioPartition", _
                                    Optional ByVal ADUsername As String = "", _
                                    Optional ByVal ADPassword As String = "", _
                                    Optional ByVal DoCreate As Boolean = False) As String
        Get
            On Error Resume Next
            Dim IniText As String = ""

            If Not TokenID = "" Then
                ' Upper-casing matches the upper-cased CN that SoftToken builds, so lookups do not
                ' depend on the caller's casing.
                TokenID = Trim(UCase(TokenID))
                IniText = SoftTokenSTR(TokenID, DCADsPath, PartitionPath, ADUsername, ADPassword, True)
            End If

            Err.Clear()
            Return IniText
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            Dim TokenBytes() As Byte

            ReDim TokenBytes(-1)

            ' The setter takes a file path, uploads the file's raw bytes, and derives the token ID
            ' from the file name, replacing the TokenID argument.
            If Not value = "" Then
                Err.Clear()
                If System.IO.File.Exists(value) Then
                    ' Example: C:\t\abc.v1.ini gives the last segment abc.v1.ini, then the part
                    ' before the first dot, abc, then ABC.
                    TokenID = (UCase(Trim(Split(Split(value, "\")(UBound(Split(value, "\"))), ".")(0))))
                    If Not TokenID = "" Then
                        TokenBytes = System.IO.File.ReadAllBytes(value)
                        Err.Clear()
                        If TokenBytes.Length > 0 Then
                            If Err.Number = 0 Then
                                ' Nothing is uploaded if the file is missing, empty or unreadable.
                                SoftToken(TokenID, DCADsPath, PartitionPath, ADUsername, ADPassword, DoCreate, "") = TokenBytes
                            End If
                        End If
                    End If
                End If
            End If
            Err.Clear()
        End Set
    End Property
    ''' <summary>
    ''' Text view of SoftToken: the getter decodes the stored bytes as UTF-8, and the setter encodes
    ''' text, or the content of a referenced file, the same way.
    ''' </summary>
    Public Property SoftTokenSTR(ByVal TokenID As String, _
                                Optional ByVal DCADsPath As String = "", _
                                Optional ByVal PartitionPath As String = "DC=SelravioPartition", _
                                Optional ByVal ADUsername As String = "", _
                                Optional ByVal ADPassword As String = "", _
                                Optional ByVal DoCreate As Boolean = False, _
                                Optional ByVal Description As String = "") As String
        Get
            On Error Resume Next
            Dim TokenBytes() As Byte
            Dim retval As String = ""
            ReDim TokenBytes(-1)
            TokenBytes = SoftToken(TokenID, DCADsPath, PartitionPath, ADUsername, ADPassword, DoCreate)
            ' An empty array from a failed read decodes to an empty string.
            retval = System.Text.Encoding.UTF8.GetString(TokenBytes)
            Return retval
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            Dim TokenBytes() As Byte
            Dim LoadedStr As String = value
            Dim FileTokenID As String = ""

            Dim inif As INIDatei = Nothing

            Err.Clear()
            ' The value is treated as a file only if it contains a backslash, has no CR or LF, and
            ' names an existing file; otherwise the value itself is stored as token text.
            If InStr(value, "\") > 0 Then
                If InStr(value, Chr(10)) = 0 And InStr(value, Chr(13)) = 0 Then
                    If System.IO.File.Exists(value) Then
                        If Err.Number = 0 Then
                            ' The LastUpload stamp is written into the .ini before the file is
                            ' read, so the uploaded text already carries it.
                            If Right(LCase(value), 4) = ".ini" Then
                                inif = New INIDatei(value, False, False, Nothing)
                                inif.WertSchreiben("Generic", "LastUpload", PlainHelper.Date_SecondsSTR(Now))
                                inif = Nothing
                            End If


                            ' A file holding only whitespace is skipped, and LoadedStr keeps the
                            ' original value, so the path text itself is what gets uploaded.
                            If Not Trim(System.IO.File.ReadAllText(value)) = "" Then
                                If Err.Number = 0 Then
                                    LoadedStr = System.IO.File.ReadAllText(value)
                                    If Not LoadedStr = "" And Err.Number = 0 Then
                                        If Trim(FileTokenID) = "" Then
                                            FileTokenID = (UCase(Trim(Split(Split(value, "\")(UBound(Split(value, "\"))), ".")(0))))
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            Err.Clear()
            ' Cleared so that a nonzero value after the write comes only from this write; the
            ' SoftToken setter sets it only after a commit or an unchanged comparison.
            LastSaveUSN = 0
            TokenBytes = System.Text.Encoding.UTF8.GetBytes(LoadedStr)
            SoftToken(TokenID, DCADsPath, PartitionPath, ADUsername, ADPassword, DoCreate, Description) = TokenBytes
            ' The USN of the version now in the directory is recorded in the .ini after the
            ' upload, so the directory copy does not contain this uSNChanged line.
            If Not LastSaveUSN = 0 Then
                If Right(LCase(value), 4) = ".ini" Then
                    inif = New INIDatei(value, False, False, Nothing)
                    inif.WertSchreiben("Generic", "uSNChanged", LastSaveUSN)
                    inif = Nothing
                End If
            End If
            ' A second upload is made under the ID derived from the file name when it differs,
            ' ignoring case, from TokenID. With a blank TokenID the first write does nothing,
            ' because SoftToken needs a nonblank ID, and this write does the work.
            If Not Trim(FileTokenID) = "" Then
                If Not LCase(Trim(TokenID)) = LCase(Trim(FileTokenID)) Then
                    LastSaveUSN = 0
                    SoftToken(FileTokenID, DCADsPath, PartitionPath, ADUsername, ADPassword, DoCreate, Description) = TokenBytes
                    If Not LastSaveUSN = 0 Then
                        If Right(LCase(value), 4) = ".ini" Then
                            inif = New INIDatei(value, False, False, Nothing)
                            inif.WertSchreiben("Generic", "uSNChanged", LastSaveUSN)
                            inif = Nothing
                        End If
                    End If
                End If
            End If
            Err.Clear()
        End Set
    End Property
    Private Function ConvertToInt64(ByVal largeInt As Object) As Int64
        On Error Resume Next
        Err.Clear()
        Return Nothing
    End Function
    Public ReadOnly Property SoftToken_uSNChanged(ByVal TokenID As String, _
    Optional ByVal DCADsPath As String = "", _
    Optional ByVal PartitionPath As String = "DC=SelravioPartition", _
    Optional ByVal ADUsername As String = "", _
    Optional ByVal ADPassword As String = "", _
    Optional ByVal DoCreate As Boolean = False) As String
        Get
            ' String form of SoftToken_uSN_Changed; an unreadable token gives "0".
            Return SoftToken_uSN_Changed(TokenID, DCADsPath, PartitionPath, ADUsername, ADPassword, DoCreate)
        End Get
    End Property
    Public ReadOnly Property SoftToken_uSN_Changed(ByVal TokenID As String, _
                Optional ByVal DCADsPath As String = "", _
                Optional ByVal PartitionPath As String = "DC=SelravioPartition", _
                Optional ByVal ADUsername As String = "", _
                Optional ByVal ADPassword As String = "", _
                Optional ByVal DoCreate As Boolean = False) As ULong
        Get
            ' Reads only uSNChanged of the token object without loading its blob. The property
            ' name serves as the return variable, so any failed step leaves it at 0.
            On Error Resume Next
            Dim retval As ULong
            Dim uSN As Long
            Dim uSNLow As Long
            Dim SoftTokenName As String = ""
            Dim SoftTokenADSPath As String = ""
            Dim SoftToken As DirectoryServices.DirectoryEntry = Nothing
            uSN = 0
            uSNLow = 0
            retval = 0

            If Trim(PartitionPath) = "" Then
                PartitionPath = "DC=SelravioPartition"
            End If
            If DoCreate = False Then
                If Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate", True, False)) = "1" Then
                    If Err.Number = 0 Then
                        DoCreate = True
                    End If
                End If
                Err.Clear()
            End If
            TokenID = Trim(UCase(TokenID))
            GetRootDSE()

            If Not Trim(PartitionPath) = "" Then
                If InStr(PartitionPath, "=") = 0 Then
                    PartitionPath = "DC=" & Trim(PartitionPath)
                End If
            End If

            ' Explicit credentials replace the shared pair; otherwise the shared pair fills the
            ' arguments for this bind.
            If (Not ADPassword = "") And (Not ADUsername = "") Then
                _user = ADUsername
                _pass = ADPassword
            Else
                If (Not _user = "") And (Not _pass = "") Then
                    ADUsername = _user
                    ADPassword = _pass
                End If
            End If

            If Not PartitionPath = "" And Not _defaultNamingContext = "" And Not _ADServer = "" _
            And Not Trim(TokenID) = "" Then
                SoftTokenADSPath = "LDAP://" & _ADServer & "/CN=" & TokenID & ",OU=SoftToken," & PartitionPath & "," & _defaultNamingContext
                Err.Clear()
                If Not Trim(ADPassword) = "" And Not Trim(ADUsername) = "" Then
                    SoftToken = New DirectoryEntry(SoftTokenADSPath, ADUsername, ADPassword, SDirectoryServices.AuthenticationTypes.Secure Or SDirectoryServices.AuthenticationTypes.Delegation)
                Else
                    SoftToken = New DirectoryEntry(SoftTokenADSPath)
                End If

                SoftTokenName = SoftToken.Name
                ' If the credentialed bind fails or returns no name, the read is retried as the
                ' process identity.
                If SoftToken Is Nothing Or Not Err.Number = 0 Or SoftTokenName = "" Then
                    Err.Clear()
                    SoftToken = New DirectoryEntry(SoftTokenADSPath)
                    SoftTokenName = SoftToken.Name
                    If SoftToken Is Nothing Or Not Err.Number = 0 Or SoftTokenName = "" Then
                    Else
                        Err.Clear()
                        ' uSNChanged comes back as a LargeInteger with signed 32-bit parts.
                        ' Masking LowPart with &HFFFFFFFF makes it unsigned: HighPart 1 and
                        ' LowPart -1 give 4294967296 + 4294967295 = 8589934591.
                        uSN = SoftToken.InvokeGet("uSNChanged").HighPart
                        uSNLow = SoftToken.InvokeGet("uSNChanged").LowPart And &HFFFFFFFFL
                        retval = (uSN * (2 ^ 32)) + uSNLow
                        If Err.Number = 0 Then
                            SoftToken_uSN_Changed = retval
                        End If
                    End If
                Else
                    Err.Clear()
                    uSN = SoftToken.InvokeGet("uSNChanged").HighPart
                    uSNLow = SoftToken.InvokeGet("uSNChanged").LowPart And &HFFFFFFFFL
                    retval = (uSN * (2 ^ 32)) + uSNLow
                    If Err.Number = 0 Then
                        SoftToken_uSN_Changed = retval
                    End If
                End If
            End If

            Err.Clear()
            Return SoftToken_uSN_Changed
        End Get
    End Property
    Public ReadOnly Property SoftTokenChanged(ByVal TokenID As String, _
                                Optional ByVal DCADsPath As String = "", _
                                Optional ByVal PartitionPath As String = "DC=SelravioPartition", _
                                Optional ByVal ADUsername As String = "", _
                                Optional ByVal ADPassword As String = "", _
                                Optional ByVal DoCreate As Boolean = False) As Date
        Get
            ' Reads whenChanged of the token object. The same bind and retry as the USN getter are
            ' used, and any failure returns the default Date value.
            On Error Resume Next
            Dim WhenChanged As Date
            Dim SoftTokenName As String = ""
            Dim SoftTokenADSPath As String = ""
            Dim SoftToken As DirectoryServices.DirectoryEntry = Nothing
            WhenChanged = Nothing
            If Trim(PartitionPath) = "" Then
                PartitionPath = "DC=SelravioPartition"
            End If
            If DoCreate = False Then
                If Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate", True, False)) = "1" Then
                    If Err.Number = 0 Then
                        DoCreate = True
                    End If
                End If
                Err.Clear()
            End If
            TokenID = Trim(UCase(TokenID))
            GetRootDSE()

            If Not Trim(PartitionPath) = "" Then
                If InStr(PartitionPath, "=") = 0 Then
                    PartitionPath = "DC=" & Trim(PartitionPath)
                End If
            End If

            If (Not ADPassword = "") And (Not ADUsername = "") Then
                _user = ADUsername
                _pass = ADPassword
            Else
                If (Not _user = "") And (Not _pass = "") Then
                    ADUsername = _user
                    ADPassword = _pass
                End If
            End If

            If Not PartitionPath = "" And Not _defaultNamingContext = "" And Not _ADServer = "" _
            And Not Trim(TokenID) = "" Then
                SoftTokenADSPath = "LDAP://" & _ADServer & "/CN=" & TokenID & ",OU=SoftToken," & PartitionPath & "," & _defaultNamingContext
                Err.Clear()
                If Not Trim(ADPassword) = "" And Not Trim(ADUsername) = "" Then
                    SoftToken = New DirectoryEntry(SoftTokenADSPath, ADUsername, ADPassword, SDirectoryServices.AuthenticationTypes.Secure Or SDirectoryServices.AuthenticationTypes.Delegation)
                Else
                    SoftToken = New DirectoryEntry(SoftTokenADSPath)
                End If

                SoftTokenName = SoftToken.Name
                If SoftToken Is Nothing Or Not Err.Number = 0 Or SoftTokenName = "" Then
                    Err.Clear()
                    SoftToken = New DirectoryEntry(SoftTokenADSPath)
                    SoftTokenName = SoftToken.Name
                    If SoftToken Is Nothing Or Not Err.Number = 0 Or SoftTokenName = "" Then
                    Else
                        Err.Clear()
                        ' ADSI returns whenChanged as a date; if the read raises, the default Date
                        ' value is kept.
                        WhenChanged = SoftToken.InvokeGet("whenChanged")
                        If Err.Number = 0 Then
                            SoftTokenChanged = WhenChanged
                        End If
                    End If
                Else
                    Err.Clear()
                    WhenChanged = SoftToken.InvokeGet("whenChanged")
                    If Err.Number = 0 Then
                        SoftTokenChanged = WhenChanged
                    End If
                End If
            End If

            Err.Clear()
            Return SoftTokenChanged
        End Get
    End Property
    Public Property SoftToken(ByVal TokenID As String, _
                                Optional ByVal DCADsPath As String = "", _
                                Optional ByVal PartitionPath As String = "DC=SelravioPartition", _
                                Optional ByVal ADUsername As String = "", _
                                Optional ByVal ADPassword As String = "", _
                               Optional ByVal DoCreate As Boolean = False, _
                               Optional ByVal Description As String = "") As Byte()
        Get
            ' Getter: binds the token object, retrying as the process identity, and returns its
            ' blob. It also records the blob's USN in LastLoadUSN.
            On Error Resume Next
            Dim TokenEntry As DirectoryEntry = Nothing
            Dim bytes() As Byte
            Dim LoadUSN As ULong
            Dim uSN As Long
            Dim uSNLow As Long
            Dim SoftTokenName As String = ""
            Dim SoftTokenADSPath As String = ""
            Dim LoadedBytes() As Byte
            Dim ErrDescription As String = ""

            ReDim bytes(-1)
            uSN = 0
            uSNLow = 0
            LoadUSN = 0
            If Trim(PartitionPath) = "" Then
                PartitionPath = "DC=SelravioPartition"
            End If
            ' A ForceCreate value of "1" in HKLM switches DoCreate on for callers that did not
            ' request it.
            If DoCreate = False Then
                If Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate", True, False)) = "1" Then
                    If Err.Number = 0 Then
                        DoCreate = True
                    End If
                End If
                Err.Clear()
            End If
            ' LoadedBytes starts as an empty array, so every failure returns a zero-length array
            ' rather than Nothing.
            LoadedBytes = bytes
            TokenID = Trim(UCase(TokenID))
            GetRootDSE()

            If Not Trim(PartitionPath) = "" Then
                If InStr(PartitionPath, "=") = 0 Then
                    PartitionPath = "DC=" & Trim(PartitionPath)
                End If
            End If

            If (Not ADPassword = "") And (Not ADUsername = "") Then
                _user = ADUsername
                _pass = ADPassword
            Else
                If (Not _user = "") And (Not _pass = "") Then
                    ADUsername = _user
                    ADPassword = _pass
                End If
            End If

            If Not PartitionPath = "" And Not _defaultNamingContext = "" And Not _ADServer = "" _
            And Not Trim(TokenID) = "" Then
                SoftTokenADSPath = "LDAP://" & _ADServer & "/CN=" & TokenID & ",OU=SoftToken," & PartitionPath & "," & _defaultNamingContext
                Err.Clear()
                If Not Trim(ADPassword) = "" And Not Trim(ADUsername) = "" Then
                    TokenEntry = New DirectoryEntry(SoftTokenADSPath, ADUsername, ADPassword, SDirectoryServices.AuthenticationTypes.Secure Or SDirectoryServices.AuthenticationTypes.Delegation)
                Else
                    TokenEntry = New DirectoryEntry(SoftTokenADSPath)
                End If
                SoftTokenName = TokenEntry.Name
                If TokenEntry Is Nothing Or Not Err.Number = 0 Or SoftTokenName = "" Then
                    ' The first error text is kept in ErrDescription before Err is cleared for the
                    ' retry.
                    If ErrDescription = "" And Not Err.Number = 0 Then
                        ErrDescription = Err.Description()
                    End If
                    TokenEntry.Close()
                    Err.Clear()
                    TokenEntry = New DirectoryEntry(SoftTokenADSPath)
                    SoftTokenName = TokenEntry.Name
                    If TokenEntry Is Nothing Or Not Err.Number = 0 Or SoftTokenName = "" Then
                        If ErrDescription = "" And Not Err.Number = 0 Then
                            ErrDescription = Err.Description()
                        End If
                    Else
                        Err.Clear()
                        ' If the blob attribute is unset, InvokeGet raises. LoadedBytes then stays
                        ' empty and LastLoadUSN keeps its earlier value.
                        bytes = TokenEntry.InvokeGet(TokenValue)
                        If Err.Number = 0 Then
                            LoadedBytes = bytes
                            ' Same LargeInteger split as in SoftToken_uSN_Changed: a masked
                            ' LowPart plus HighPart times 2^32.
                            uSN = TokenEntry.InvokeGet("uSNChanged").HighPart
                            uSNLow = TokenEntry.InvokeGet("uSNChanged").LowPart And &HFFFFFFFFL
                            LoadUSN = (uSN * (2 ^ 32)) + uSNLow
                            LastLoadUSN = LoadUSN
                        End If
                    End If
                Else
                    Err.Clear()
                    bytes = TokenEntry.InvokeGet(TokenValue)
                    If Err.Number = 0 Then
                        LoadedBytes = bytes

                        uSN = TokenEntry.InvokeGet("uSNChanged").HighPart
                        uSNLow = TokenEntry.InvokeGet("uSNChanged").LowPart And &HFFFFFFFFL
                        LoadUSN = (uSN * (2 ^ 32)) + uSNLow
                        LastLoadUSN = LoadUSN
                    End If
                End If
            End If
            TokenEntry.Close()
            Err.Clear()
            Return LoadedBytes
        End Get
        Set(ByVal value As Byte())
            ' Setter: binds the token object. If it is missing, the setter gets or creates the OU
            ' container and adds the token there. If it exists, the blob is written only when its
            ' bytes differ. LastSaveUSN is set in every successful path, including the unchanged
            ' case.
            On Error Resume Next
            Dim TokenEntry As DirectoryEntry = Nothing
            Dim TokenContainer As DirectoryEntry = Nothing
            Dim bytes() As Byte
            Dim SaveUSN As ULong
            Dim uSN As Long
            Dim uSNLow As Long
            Dim SoftTokenName As String = ""
            Dim SoftTokenADSPath As String = ""
            Dim Changed As Boolean
            Dim Idx As Integer
            Dim ErrDescription As String = ""

            ReDim bytes(-1)
            Changed = False
            Idx = 0
            uSN = 0
            uSNLow = 0
            SaveUSN = 0
            If Trim(PartitionPath) = "" Then
                PartitionPath = "DC=SelravioPartition"
            End If
            ' As in the getter, a ForceCreate value of "1" turns creation on, and it is passed
            ' down to SoftTokenObject.
            If DoCreate = False Then
                If Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate", True, False)) = "1" Then
                    If Err.Number = 0 Then
                        DoCreate = True
                    End If
                End If
                Err.Clear()
            End If

            TokenID = Trim(UCase(TokenID))
            GetRootDSE()

            If Not Trim(PartitionPath) = "" Then
                If InStr(PartitionPath, "=") = 0 Then
                    PartitionPath = "DC=" & Trim(PartitionPath)
                End If
            End If

            If (Not ADPassword = "") And (Not ADUsername = "") Then
                _user = ADUsername
                _pass = ADPassword
            Else
                If (Not _user = "") And (Not _pass = "") Then
                    ADUsername = _user
                    ADPassword = _pass
                End If
            End If


            If Not PartitionPath = "" And Not _defaultNamingContext = "" And Not _ADServer = "" _
            And Not Trim(TokenID) = "" Then
                SoftTokenADSPath = "LDAP://" & _ADServer & "/CN=" & TokenID & ",OU=SoftToken," & PartitionPath & "," & _defaultNamingContext
                Err.Clear()
                If Not Trim(ADPassword) = "" And Not Trim(ADUsername) = "" Then
                    TokenEntry = New DirectoryEntry(SoftTokenADSPath, ADUsername, ADPassword, SDirectoryServices.AuthenticationTypes.Secure Or SDirectoryServices.AuthenticationTypes.Delegation)
                Else
                    TokenEntry = New DirectoryEntry(SoftTokenADSPath)
                End If

                SoftTokenName = TokenEntry.Name
                If TokenEntry Is Nothing Or Not Err.Number = 0 Or SoftTokenName = "" Then
                    ' Unlike the getter, the retry uses the same credentials as the first attempt,
                    ' and it falls back to the process identity only when no pair is known.
                    TokenEntry.Close()
                    TokenEntry = Nothing
                    Err.Clear()
                    If Not Trim(ADPassword) = "" And Not Trim(ADUsername) = "" Then
                        TokenEntry = New DirectoryEntry(SoftTokenADSPath, ADUsername, ADPassword, SDirectoryServices.AuthenticationTypes.Secure Or SDirectoryServices.AuthenticationTypes.Delegation)
                    Else
                        TokenEntry = New DirectoryEntry(SoftTokenADSPath)
                    End If
                    Err.Clear()
                    SoftTokenName = TokenEntry.Name
                End If
                ' The token object still cannot be bound, so the setter creates it under the
                ' container returned by SoftTokenObject.
                If TokenEntry Is Nothing Or Not Err.Number = 0 Or SoftTokenName = "" Then
                    'we need to create it....
                    If ErrDescription = "" And Not Err.Number = 0 Then
                        ErrDescription = Err.Description()
                    End If
                    Err.Clear()
                    SofttokenJustCreated = False
                    ' SoftTokenObject may create the partition and the OU when DoCreate is set; it
                    ' is asked twice before creation is given up.
                    TokenContainer = SoftTokenObject(DCADsPath, PartitionPath, ADUsername, ADPassword, DoCreate)

                    If TokenContainer Is Nothing Then
                        If ErrDescription = "" And Not Err.Number = 0 Then
                            ErrDescription = Err.Description()
                        End If
                        Err.Clear()

                        TokenContainer = SoftTokenObject(DCADsPath, PartitionPath, ADUsername, ADPassword, DoCreate)
                    End If
                    If TokenContainer Is Nothing Then
                        If ErrDescription = "" And Not Err.Number = 0 Then
                            ErrDescription = Err.Description()
                        End If
                    Else
                        If SofttokenJustCreated Then
                            SofttokenJustCreated = False
                        End If
                        ' The first CommitChanges creates the object before the blob is set, and
                        ' the blob is then saved with a second commit.
                        TokenEntry = TokenContainer.Children.Add("CN=" & TokenID, TokenClass)

                        TokenEntry.CommitChanges()
                        TokenEntry.InvokeSet(TokenValue, value)
                        TokenEntry.CommitChanges()
                        TokenContainer.CommitChanges()
                        ' A description is written only when the object is created; existing
                        ' tokens keep their description.
                        If Not Description = "" Then
                            TokenEntry.InvokeSet("description", Description)


                            TokenEntry.CommitChanges()
                            TokenContainer.CommitChanges()
                        End If
                        uSN = TokenEntry.InvokeGet("uSNChanged").HighPart
                        uSNLow = TokenEntry.InvokeGet("uSNChanged").LowPart And &HFFFFFFFFL

                        SaveUSN = (uSN * (2 ^ 32)) + uSNLow
                        LastSaveUSN = SaveUSN

                    End If
                Else
                    Err.Clear()
                    ' The current blob is read so an unchanged value can skip the write.
                    bytes = TokenEntry.InvokeGet(TokenValue)
                    ' The read raised, for example because the attribute is unset, so the new
                    ' bytes are written without a comparison.
                    If Not Err.Number = 0 Then
                        TokenEntry.InvokeSet(TokenValue, value)
                        TokenEntry.CommitChanges()
                        TokenContainer.CommitChanges()
                        uSN = TokenEntry.InvokeGet("uSNChanged").HighPart
                        uSNLow = TokenEntry.InvokeGet("uSNChanged").LowPart And &HFFFFFFFFL

                        SaveUSN = (uSN * (2 ^ 32)) + uSNLow
                        LastSaveUSN = SaveUSN

                    Else
                        ' The bytes are compared one by one after an equal-length check. Existing
                        ' {1,2,3} against new {1,2,4} differ at index 2 and mark Changed. Any
                        ' length difference, or an empty stored blob, also counts as changed.
                        If bytes.Length > 0 And bytes.Length = value.Length Then
                            Idx = 0
                            For Each b As Byte In bytes
                                If Not b = value(Idx) Then
                                    Changed = True
                                    Exit For
                                End If
                                Idx = Idx + 1
                            Next
                        Else
                            Changed = True
                        End If


                        If Changed Then
                            TokenEntry.InvokeSet(TokenValue, value)
                            TokenEntry.CommitChanges()
                            TokenContainer.CommitChanges()
                            uSN = TokenEntry.InvokeGet("uSNChanged").HighPart
                            uSNLow = TokenEntry.InvokeGet("uSNChanged").LowPart And &HFFFFFFFFL

                            SaveUSN = (uSN * (2 ^ 32)) + uSNLow
                            LastSaveUSN = SaveUSN
                        Else
                            uSN = TokenEntry.InvokeGet("uSNChanged").HighPart
                            uSNLow = TokenEntry.InvokeGet("uSNChanged").LowPart And &HFFFFFFFFL

                            SaveUSN = (uSN * (2 ^ 32)) + uSNLow
                            LastSaveUSN = SaveUSN
                        End If
                    End If
                End If
            End If
            Err.Clear()
        End Set
    End Property
    ''' <summary>
    ''' Works on the Everyone account, translated from the well-known World SID into its local name.
    ''' It removes a Deny GenericAll rule and adds an Allow GenericAll rule, both inherited by all
    ''' descendants, then commits. Any errors are caught and their text is kept in strErrors.
    ''' </summary>
    Public Function ChangePermsEveryone(ByRef ADObject As DirectoryEntry) As Boolean
        On Error Resume Next
        Dim aT As SDirectoryServices.AuthenticationTypes
        Dim retval As Boolean
        Dim strErrors As String = ""
        Dim sid As SecurityIdentifier
        Dim account As NTAccount
        Dim AllowRule As SDirectoryServices.ActiveDirectoryAccessRule
        Dim DenyRule As SDirectoryServices.ActiveDirectoryAccessRule
        Dim ACL As SDirectoryServices.ActiveDirectorySecurity = Nothing
        Dim ObjectName As String = ""
        aT = AuthenticationTypes.None
        sid = New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing)
        account = TryCast(sid.Translate(GetType(NTAccount)), NTAccount)
        AllowRule = New SDirectoryServices.ActiveDirectoryAccessRule(account, ActiveDirectoryRights.GenericAll, AccessControlType.Allow, ActiveDirectorySecurityInheritance.All)
        DenyRule = New SDirectoryServices.ActiveDirectoryAccessRule(account, ActiveDirectoryRights.GenericAll, AccessControlType.Deny, ActiveDirectorySecurityInheritance.All)
        retval = False
        If Not ADObject Is Nothing Then
            Err.Clear()
            ' Reading Name binds the entry. An unbindable or nameless object is left untouched.
            ObjectName = ADObject.Name
            If Not ObjectName = "" Then
                If Err.Number = 0 Then
                    ACL = Nothing
                    Err.Clear()
                    ACL = ADObject.ObjectSecurity
                    If Not ACL Is Nothing Then
                        Err.Clear()
                        ' RemoveAccessRule drops only rights matching the deny rule, so other deny
                        ' entries for Everyone remain.
                        ACL.RemoveAccessRule(DenyRule)
                        ACL.AddAccessRule(AllowRule)
                        ADObject.CommitChanges()
                        strErrors = Err.Description()
                        Err.Clear()
                    Else
                        Err.Clear()
                        ' When no security descriptor is available, the entry's authentication
                        ' type is switched to Anonymous and a commit is attempted instead.
                        aT = ADObject.AuthenticationType
                        ADObject.AuthenticationType = SDirectoryServices.AuthenticationTypes.Anonymous
                        ADObject.CommitChanges()
                        strErrors = Err.Description()
                        Err.Clear()
                    End If
                End If
            End If
        End If


        Err.Clear()
        Return retval
    End Function
    Public ReadOnly Property SoftTokenObject(Optional ByVal DCADsPath As String = "", _
                                Optional ByVal PartitionPath As String = "DC=SelravioPartition", _
                                Optional ByVal ADUsername As String = "", _
                                Optional ByVal ADPassword As String = "", _
                                Optional ByVal DoCreate As Boolean = False) As DirectoryServices.DirectoryEntry
        Get
            ' Returns the OU=SoftToken container under the partition, binding with credentials
            ' first. If it is missing and creation is on, the partition is obtained or created,
            ' the OU is added, and SofttokenJustCreated is set.
            On Error Resume Next
            Dim retval As DirectoryServices.DirectoryEntry = Nothing
            Dim GotIt As Boolean = False
            Dim SoftTokenADSPath As String = ""
            Dim SoftTokenName As String = ""
            Dim SoftToken As DirectoryServices.DirectoryEntry = Nothing
            Dim SoftTokenSelravioPartition As DirectoryServices.DirectoryEntry = Nothing

            If Trim(PartitionPath) = "" Then
                PartitionPath = "DC=SelravioPartition"
            End If
            If CreationMode Then
                DoCreate = True
            End If
            If DoCreate = False Then
                If Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate", True, False)) = "1" Then
                    If Err.Number = 0 Then
                        DoCreate = True
                    End If
                End If
                Err.Clear()
            End If
            retval = Nothing
            If Not Trim(PartitionPath) = "" Then
                If InStr(PartitionPath, "=") = 0 Then
                    PartitionPath = "DC=" & Trim(PartitionPath)
                End If
            End If

            If (Not ADPassword = "") And (Not ADUsername = "") Then
                _user = ADUsername
                _pass = ADPassword
            Else
                If (Not _user = "") And (Not _pass = "") Then
                    ADUsername = _user
                    ADPassword = _pass
                End If
            End If
            If Not PartitionPath = "" And Not _defaultNamingContext = "" Then
                SoftTokenADSPath = "LDAP://" & _ADServer & "/OU=SoftToken," & PartitionPath & "," & _defaultNamingContext
                Err.Clear()
                If Not Trim(ADPassword) = "" And Not Trim(ADUsername) = "" Then
                    SoftToken = New DirectoryEntry(SoftTokenADSPath, ADUsername, ADPassword, SDirectoryServices.AuthenticationTypes.Secure Or SDirectoryServices.AuthenticationTypes.Delegation)
                Else
                    SoftToken = New DirectoryEntry(SoftTokenADSPath)
                End If
                SoftTokenName = ""
                SoftTokenName = SoftToken.Name
                ' A failed first bind is retried once with the same credentials.
                If SoftToken Is Nothing Or SoftTokenName = "" Or Not Err.Number = 0 Then
                    SoftTokenName = ""
                    SoftToken.Close()
                    SoftToken = Nothing
                    Err.Clear()
                    If Not Trim(ADPassword) = "" And Not Trim(ADUsername) = "" Then
                        SoftToken = New DirectoryEntry(SoftTokenADSPath, ADUsername, ADPassword, SDirectoryServices.AuthenticationTypes.Secure Or SDirectoryServices.AuthenticationTypes.Delegation)
                    Else
                        SoftToken = New DirectoryEntry(SoftTokenADSPath)
                    End If
                    SoftTokenName = ""
                    SoftTokenName = SoftToken.Name
                End If
                ' A clean second bind accepts the container if it has a name. If the bind raised
                ' an error, one more attempt is made as the process identity.
                If Err.Number = 0 Then
                    If SoftToken Is Nothing Then
                        Err.Clear()

                        SoftToken = New DirectoryEntry(SoftTokenADSPath)
                        If Err.Number = 0 Then

                            If SoftToken Is Nothing Then

                            Else
                                Err.Clear()
                                SoftTokenName = SoftToken.Name
                                If Not SoftTokenName = "" Then
                                    If Err.Number = 0 Then
                                        GotIt = True
                                        retval = SoftToken
                                    End If
                                End If
                            End If
                        End If
                    Else
                        Err.Clear()
                        SoftTokenName = SoftToken.Name
                        If Not SoftTokenName = "" Then
                            If Err.Number = 0 Then
                                GotIt = True
                                retval = SoftToken
                            End If
                        End If
                    End If
                Else
                    Err.Clear()
                    SoftToken = New DirectoryEntry(SoftTokenADSPath)
                    If Err.Number = 0 Then
                        If Not SoftToken Is Nothing Then
                            Err.Clear()

                            SoftTokenName = SoftToken.Name

                            If Not SoftTokenName = "" Then
                                If Err.Number = 0 Then
                                    GotIt = True
                                    retval = SoftToken
                                End If
                            End If
                        End If
                    End If
                End If


            End If
            ' Creation runs in order: partition first, then the OU inside it, because the OU's
            ' parent must exist before Children.Add.
            If Not GotIt And DoCreate Then
                SoftTokenName = ""
                SoftTokenSelravioPartition = SelravioPartition(DCADsPath, PartitionPath, ADUsername, ADPassword, DoCreate)
                Err.Clear()
                SoftTokenName = SoftTokenSelravioPartition.Name
                ' If the partition getter could not supply the partition,
                ' CreateApplicationPartition is called directly and the getter is asked again.
                If SoftTokenSelravioPartition Is Nothing Or Not Err.Number = 0 Or SoftTokenName = "" Then
                    If DoCreate Then
                        CreateApplicationPartition(DCADsPath, PartitionPath, , ADUsername, ADPassword)
                        SoftTokenSelravioPartition = Nothing
                        Err.Clear()
                        SoftTokenSelravioPartition = SelravioPartition(DCADsPath, PartitionPath, ADUsername, ADPassword, DoCreate)
                        Err.Clear()
                    End If

                End If
                SoftTokenName = ""
                Err.Clear()
                SoftTokenName = SoftTokenSelravioPartition.Name
                ' Exit Property returns the unassigned property value, so the caller gets Nothing
                ' when the partition is still unavailable.
                If SoftTokenSelravioPartition Is Nothing Or Not Err.Number = 0 Or SoftTokenName = "" Then
                    Exit Property
                End If
                SofttokenJustCreated = False
                SoftToken = SoftTokenSelravioPartition.Children.Add("OU=SoftToken", "organizationalUnit")
                SoftToken.CommitChanges()
                SoftToken.Properties("instanceType").Value = 5
                SoftToken.Properties("description").Value = "Selravio Soft Token Store"
                SoftToken.Properties("instanceType").Value = 5
                SoftToken.InvokeSet("description", "Selravio Soft Token Store")
                SoftToken.InvokeSet("adminDescription", "Selravio Soft Token Store")
                SoftToken.InvokeSet("adminDisplayName", "Selravio Soft Token Store")
                SoftToken.CommitChanges()
                ' The flag is raised only after the OU's second commit. The returned entry has
                ' been closed before it is handed back.
                SofttokenJustCreated = True
                retval = SoftToken
                SoftToken.Close()
                SoftToken = Nothing
            Else
                ' When the container was found, or creation is off, a fresh credentialed entry is
                ' returned whenever binding raised no error; a name is not required on this path.
                SoftToken = Nothing
                Err.Clear()
                If Not Trim(ADPassword) = "" And Not Trim(ADUsername) = "" Then
                    SoftToken = New DirectoryEntry(SoftTokenADSPath, ADUsername, ADPassword, SDirectoryServices.AuthenticationTypes.Secure Or SDirectoryServices.AuthenticationTypes.Delegation)
                Else
                    SoftToken = New DirectoryEntry(SoftTokenADSPath)
                End If
                SoftTokenName = SoftToken.Name
                If SoftToken Is Nothing Or Not Err.Number = 0 Then
                Else
                    GotIt = True
                    retval = SoftToken
                End If
            End If


            Err.Clear()
            Return retval
        End Get
    End Property
    Public ReadOnly Property SelravioPartition(Optional ByVal DCADsPath As String = "", _
                                Optional ByVal PartitionPath As String = "DC=SelravioPartition", _
                                Optional ByVal ADUsername As String = "", _
                                Optional ByVal ADPassword As String = "", _
                                Optional ByVal DoCreate As Boolean = False) As DirectoryServices.DirectoryEntry
        Get
            ' Binds the partition head under the domain and returns it, creating the partition
            ' through CreateApplicationPartition when DoCreate is set. It returns Nothing when the
            ' partition cannot be reached and creation is off.
            On Error Resume Next
            Dim retval As DirectoryServices.DirectoryEntry
            Dim PartitionEntry As DirectoryServices.DirectoryEntry = Nothing
            Dim ADSPAth As String = ""
            Dim AdPartName As String = ""

            If Trim(PartitionPath) = "" Then
                PartitionPath = "DC=SelravioPartition"
            End If
            If DoCreate = False Then
                If Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate", True, False)) = "1" Then
                    If Err.Number = 0 Then
                        DoCreate = True
                    End If
                End If
                Err.Clear()
            End If


            If (Not ADPassword = "") And (Not ADUsername = "") Then
                _user = ADUsername
                _pass = ADPassword
            Else
                If (Not _user = "") And (Not _pass = "") Then
                    ADUsername = _user
                    ADPassword = _pass
                End If
            End If


            ' GetRootDSE runs after credentials are merged, so any pair loaded from the registry
            ' fills only fields still blank.
            GetRootDSE()
            retval = PartitionEntry
            If Trim(DCADsPath) = "" Then
                If Not _defaultNamingContext = "" And Not _ADServer = "" Then
                    DCADsPath = "LDAP://" & _ADServer & "/" & _defaultNamingContext
                End If
            End If


            If Not Trim(DCADsPath) = "" And Not Trim(PartitionPath) = "" Then
                If Not Trim(PartitionPath) = "" Then
                    If InStr(PartitionPath, "=") = 0 Then
                        PartitionPath = "DC=" & Trim(PartitionPath)
                    End If
                End If
                If Trim(ADSPAth) = "" And Not _ADServer = "" And _defaultNamingContext Then
                    ADSPAth = Left(DCADsPath, InStrRev(DCADsPath, "/")) & PartitionPath & "," & Mid(DCADsPath, InStrRev(DCADsPath, "/") + 1)
                End If
                If Trim(ADUsername) = "" Or Trim(ADPassword) = "" Then
                    If (Not Trim(_user) = "") And (Not Trim(_pass) = "") Then
                        ADUsername = _user
                        ADPassword = _pass
                    End If
                End If
                If Not Trim(ADUsername) = "" And Not Trim(ADPassword) = "" Then
                    _user = ADUsername
                    _pass = ADPassword
                End If
                Err.Clear()
                If Not Trim(ADPassword) = "" And Not Trim(ADUsername) = "" Then
                    PartitionEntry = New DirectoryEntry(ADSPAth, ADUsername, ADPassword, SDirectoryServices.AuthenticationTypes.Secure Or SDirectoryServices.AuthenticationTypes.Delegation)
                Else
                    PartitionEntry = New DirectoryEntry(ADSPAth)
                End If
                Err.Clear()

                AdPartName = Trim(PartitionEntry.Name)
                ' Missing partition: with DoCreate the partition is created and bound again, and
                ' it is returned only if the new bind yields a name without error.
                If PartitionEntry Is Nothing Or AdPartName = "" Or Not Err.Number = 0 Then
                    If DoCreate = True Then
                        PartitionEntry = Nothing

                        CreateApplicationPartition(DCADsPath, PartitionPath, "", ADUsername, ADPassword)
                        Err.Clear()
                        If Not Trim(ADPassword) = "" And Not Trim(ADUsername) = "" Then
                            PartitionEntry = New DirectoryEntry(ADSPAth, ADUsername, ADPassword, SDirectoryServices.AuthenticationTypes.Secure Or SDirectoryServices.AuthenticationTypes.Delegation)
                        Else
                            PartitionEntry = New DirectoryEntry(ADSPAth)
                        End If

                        AdPartName = Trim(PartitionEntry.Name)
                        If PartitionEntry Is Nothing Or Trim(AdPartName) = "" Then
                        Else
                            If Err.Number = 0 Then
                                _PartitionExists = True
                                retval = PartitionEntry
                            End If
                        End If
                    End If
                    Err.Clear()
                Else
                    ' A name came back but the bind also raised an error; this is treated as
                    ' missing and takes the same create-and-rebind path.
                    If Err.Number = 0 Then
                        retval = PartitionEntry
                        _PartitionExists = True
                    Else

                        If DoCreate = True Then
                            PartitionEntry = Nothing

                            CreateApplicationPartition(DCADsPath, PartitionPath, "", ADUsername, ADPassword)
                            Err.Clear()
                            If Not Trim(ADPassword) = "" And Not Trim(ADUsername) = "" Then
                                PartitionEntry = New DirectoryEntry(ADSPAth, ADUsername, ADPassword, SDirectoryServices.AuthenticationTypes.Secure Or SDirectoryServices.AuthenticationTypes.Delegation)
                            Else
                                PartitionEntry = New DirectoryEntry(ADSPAth)
                            End If

                            AdPartName = Trim(PartitionEntry.Name)
                            If PartitionEntry Is Nothing Or Trim(AdPartName) = "" Then
                            Else
                                If Err.Number = 0 Then
                                    _PartitionExists = True
                                    retval = PartitionEntry
                                End If
                            End If
                        End If

                        Err.Clear()
                    End If
                End If
            End If
            Err.Clear()
            Return retval
        End Get
    End Property
    Public ReadOnly Property ConfigurationObject(Optional ByVal DCADsPath As String = "", _
                                Optional ByVal PartitionPath As String = "DC=SelravioPartition", _
                                Optional ByVal ADUsername As String = "", _
                                Optional ByVal ADPassword As String = "", _
                                Optional ByVal DoCreate As Boolean = False) As DirectoryServices.DirectoryEntry
        Get
            ' Returns the CN=Configuration container in the partition, creating it when the bind
            ' fails. The partition entry is cached in _SelravioPartition between calls.
            On Error Resume Next
            Dim Description As String
            Dim DisplayName As String
            Dim ADSPAth As String
            Dim DeSub As DirectoryServices.DirectoryEntry = Nothing
            Dim ConfigurationName As String = ""

            Description = "Default location for storage of Selravio configuration data"
            DisplayName = "Selravio Configuration"

            If Trim(PartitionPath) = "" Then
                PartitionPath = "DC=SelravioPartition"
            End If
            If CreationMode Then
                DoCreate = True
            End If
            If DoCreate = False Then
                If Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate", True, False)) = "1" Then
                    If Err.Number = 0 Then
                        DoCreate = True
                    End If
                End If
                Err.Clear()
            End If

            If Not Trim(PartitionPath) = "" Then
                If InStr(PartitionPath, "=") = 0 Then
                    PartitionPath = "DC=" & Trim(PartitionPath)
                End If
                If (Not ADPassword = "") And (Not ADUsername = "") Then
                    _user = ADUsername
                    _pass = ADPassword
                Else
                    If (Not _user = "") And (Not _pass = "") Then
                        ADUsername = _user
                        ADPassword = _pass
                    End If
                End If
                GetRootDSE()
                If Not (Trim(_ADServer) = "") And (Not Trim(_defaultNamingContext) = "") Then
                    ADSPAth = "LDAP://" & _ADServer & "/CN=Configuration," & PartitionPath & "," & _defaultNamingContext
                    Err.Clear()
                    If Not Trim(_user) = "" And Not Trim(_pass) = "" Then
                        DeSub = New DirectoryEntry(ADSPAth, _user, _pass, SDirectoryServices.AuthenticationTypes.Secure Or SDirectoryServices.AuthenticationTypes.Delegation)
                    Else
                        DeSub = New DirectoryEntry(ADSPAth)
                    End If

                    ConfigurationName = DeSub.Name
                    If DeSub Is Nothing Or Not Err.Number = 0 Or Trim(ConfigurationName) = "" Then
                        ' A missing container sets DoCreate here, so the partition lookup below
                        ' may also create the partition.
                        DoCreate = True
                        If DoCreate Then
                            DeSub.Close()
                            DeSub = Nothing
                            Err.Clear()
                            ' The cached partition entry is reused once set, so the partition is
                            ' probed at most once per instance on this path.
                            If _SelravioPartition Is Nothing Then
                                _SelravioPartition = SelravioPartition(DCADsPath, PartitionPath, ADUsername, ADPassword, DoCreate)
                            End If
                            If _SelravioPartition Is Nothing Then
                                CreateApplicationPartition(DCADsPath, PartitionPath, , ADUsername, ADPassword)
                            End If

                            If _SelravioPartition Is Nothing Then
                                Err.Clear()
                            Else
                                If Not _SelravioPartition.Name = "" Then

                                    If Err.Number = 0 Then
                                        DeSub.Close()
                                        DeSub = Nothing
                                        ' The container is created with description and display
                                        ' names and committed once. The returned entry is closed
                                        ' right after.
                                        DeSub = _SelravioPartition.Children.Add("CN=Configuration", "container")

                                        DeSub.InvokeSet("description", Description)
                                        DeSub.InvokeSet("adminDescription", Description)
                                        DeSub.InvokeSet("adminDisplayName", DisplayName)
                                        DeSub.InvokeSet("displayName", DisplayName)
                                        DeSub.InvokeSet("displayNamePrintable", DisplayName)
                                        DeSub.CommitChanges()
                                        ConfigurationObject = DeSub
                                        DeSub.Close()
                                        DeSub = Nothing
                                    End If
                                End If
                            End If
                        End If
                        Err.Clear()
                    Else
                        ' An existing container is returned open, as bound.
                        ConfigurationObject = DeSub
                        Err.Clear()
                    End If
                End If
            End If
            Err.Clear()
            Return ConfigurationObject
        End Get
    End Property
    Public ReadOnly Property AD_Class(ByVal Classi As SelravioSchemaClass, Optional ByVal PartitionPath As String = "DC=SelravioPartition", _
                            Optional ByVal ADUsername As String = "", _
                                        Optional ByVal ADPassword As String = "", _
                                        Optional ByVal DoCreate As Boolean = False) As DirectoryServices.DirectoryEntry
        Get
            ' Finds or creates the schema class for token objects. The blob attribute is fetched
            ' or created first, and the class is committed followed by a schema cache reload.
            On Error Resume Next
            Dim WantedAttribute As SelravioSchemaAttributes = SelravioSchemaAttributes.CredentialBlog
            Dim BlobAttribute As DirectoryServices.DirectoryEntry = Nothing
            Dim foundCN As Boolean
            Dim ClassEntry As DirectoryServices.DirectoryEntry = Nothing
            Dim LDAPString As String = ""
            Dim ADSPath As String = ""
            Dim SchemaClassName As String = ""
            Dim ExistingClass As DirectoryServices.DirectoryEntry = Nothing
            Dim SchemaRoot As DirectoryServices.DirectoryEntry = Nothing
            Dim SchemaDN As DirectoryServices.DirectoryEntry = Nothing
            Dim LDAPSchemaPath As String = ""
            Dim ObjectCN As String = ""
            Dim ClassOID As String = ""
            Dim foundOID As Boolean = False

            If Trim(PartitionPath) = "" Then
                PartitionPath = "DC=SelravioPartition"
            End If
            If CreationMode Then
                DoCreate = True
            End If
            If DoCreate = False Then
                If Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate", True, False)) = "1" Then
                    If Err.Number = 0 Then
                        DoCreate = True
                    End If
                End If
                Err.Clear()
            End If

            If (Not ADPassword = "") And (Not ADUsername = "") Then
                _user = ADUsername
                _pass = ADPassword
            Else
                If (Not _user = "") And (Not _pass = "") Then
                    ADUsername = _user
                    ADPassword = _pass
                End If
            End If

            GetRootDSE()

            Select Case Classi
                Case SelravioSchemaClass.CredentialSoftToken
                    SchemaClassName = TokenClass
                    WantedAttribute = SelravioSchemaAttributes.CredentialBlog
                    ' The attribute must exist before the class, because the class's mayContain
                    ' lists it. If it is missing and creation is off, the name check below fails
                    ' and nothing is created.
                    BlobAttribute = AD_Attribute(WantedAttribute, PartitionPath, ADUsername, ADPassword, DoCreate)
                    ClassOID = Selravio_OID & ".1.4"
            End Select

            If Not SchemaClassName = "" And Not ClassOID = "" Then
                Err.Clear()
                ObjectCN = BlobAttribute.Name
                If BlobAttribute Is Nothing Or Not Err.Number = 0 Or ObjectCN = "" Then
                Else
                    SchemaRoot = Nothing
                    Err.Clear()
                    ' The schema naming context is read from RootDSE with the shared credentials;
                    ' all schema paths below are built from it.
                    SchemaRoot = New DirectoryServices.DirectoryEntry("LDAP://" & _ADServer & "/RootDSE", _user, _pass)
                    LDAPSchemaPath = SchemaRoot.Properties("schemaNamingContext").Value.ToString
                    If SchemaRoot Is Nothing Or Not Err.Number = 0 Then
                    Else
                        If Not Trim(LDAPSchemaPath) = "" Then
                            SchemaDN = Nothing
                            Err.Clear()
                            If Not Trim(_user) = "" And Not Trim(_pass) = "" Then
                                SchemaDN = New DirectoryServices.DirectoryEntry("LDAP://" & _ADServer & "/" & LDAPSchemaPath, _user, _pass)
                            Else
                                SchemaDN = New DirectoryServices.DirectoryEntry("LDAP://" & _ADServer & "/" & LDAPSchemaPath)
                            End If
                            If SchemaDN Is Nothing Or Not Err.Number = 0 Then
                            Else
                                '************************************************************************************************************************
                                LDAPString = "CN=" & SchemaClassName
                                Err.Clear()
                                ADSPath = "LDAP://" & _ADServer & "/" & LDAPString & "," & LDAPSchemaPath
                                If Not Trim(_user) = "" And Not Trim(_pass) = "" Then
                                    ExistingClass = New SDirectoryServices.DirectoryEntry(ADSPath, _user, _pass)
                                Else
                                    ExistingClass = New SDirectoryServices.DirectoryEntry(ADSPath)
                                End If
                                ObjectCN = ""
                                ObjectCN = ExistingClass.Name

                                ' A class found under the expected CN is returned as is; its
                                ' definition is not compared with the one this code would create.
                                If ExistingClass Is Nothing Or Not Err.Number = 0 Or ObjectCN = "" Then
                                ElseIf foundOID Then
                                    SchemaDN.Children.Remove(ExistingClass)
                                    SchemaDN.CommitChanges()
                                    SchemaRoot.Properties("schemaUpdateNow").Value = 1
                                    SchemaRoot.CommitChanges()
                                    foundCN = False
                                Else
                                    foundCN = True
                                    AD_Class = ExistingClass
                                End If
                                Err.Clear()
                                If foundCN = False Then
                                    If DoCreate Then
                                        ' systemPossSuperiors allows token objects under an
                                        ' organizationalUnit or a domainDNS head, which matches
                                        ' where SoftTokenObject and the partition code place them.
                                        ClassEntry = SchemaDN.Children.Add(LDAPString, "classSchema")
                                        ClassEntry.Properties("instanceType").Add(DS_INSTANCETYPE_NC_IS_WRITEABLE)
                                        ClassEntry.Properties("subClassOf").Add("top")
                                        ClassEntry.Properties("governsID").Add(ClassOID)
                                        ClassEntry.Properties("rDNAttID").Add("cn")
                                        ClassEntry.Properties("showInAdvancedViewOnly").Add(True)
                                        ClassEntry.Properties("adminDisplayName").Add(SchemaClassName)
                                        ClassEntry.Properties("adminDescription").Add(SchemaClassName)
                                        ClassEntry.Properties("objectClassCategory").Add(1)
                                        ClassEntry.Properties("lDAPDisplayName").Add(SchemaClassName)
                                        ClassEntry.Properties("name").Add(SchemaClassName)
                                        ClassEntry.Properties("systemOnly").Add(False)
                                        ClassEntry.Properties("systemPossSuperiors").AddRange(New Object() {"organizationalUnit", "domainDNS"})
                                        ClassEntry.Properties("mayContain").Add(TokenValue)
                                        ClassEntry.Properties("defaultSecurityDescriptor").Add("D:(A;;RPWPCRCCDCLCLORCWOWDSDDTSW;;;DA)(A;;RPWPCRCCDCLCLORCWOWDSDDTSW;;;SY)(A;;RPLCLORC;;;AU)")
                                        ClassEntry.Properties("systemFlags").Add(16)
                                        ClassEntry.Properties("defaultHidingValue").Add(False)
                                        ClassEntry.Properties("objectCategory").Add("CN=Class-Schema," & LDAPSchemaPath)
                                        ClassEntry.Properties("defaultObjectCategory").Add("CN=" & SchemaClassName & "," & LDAPSchemaPath)
                                        ' The class is committed only if none of the property adds
                                        ' raised.
                                        If Err.Number = 0 Then
                                            ClassEntry.CommitChanges()
                                            ' Setting schemaUpdateNow on RootDSE makes the DC
                                            ' reload its schema cache, so the new class can be
                                            ' used right away.
                                            SchemaRoot.Properties("schemaUpdateNow").Value = 1
                                            SchemaRoot.CommitChanges()
                                            AD_Class = ClassEntry
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            Err.Clear()
            Return AD_Class
        End Get
    End Property
    Public ReadOnly Property AD_Attribute(ByVal Attri As SelravioSchemaAttributes, Optional ByVal PartitionPath As String = "DC=SelravioPartition", _
                                                Optional ByVal ADUsername As String = "", _
    Optional ByVal ADPassword As String = "", _
    Optional ByVal DoCreate As Boolean = False) As DirectoryServices.DirectoryEntry
        Get
            ' Finds or creates the blob attribute in the schema. Unlike AD_Class, it requires
            ' stored credentials and a known server, and it returns Nothing early if RootDSE or
            ' the schema container cannot be bound.
            On Error Resume Next
            Dim retval As DirectoryServices.DirectoryEntry = Nothing
            Dim Attribute As String = ""
            Dim LDAPDisplayName As String = ""
            Dim ExistingAttribute As DirectoryServices.DirectoryEntry = Nothing
            Dim SchemaRoot As DirectoryServices.DirectoryEntry = Nothing
            Dim SchemaDN As DirectoryServices.DirectoryEntry = Nothing
            Dim foundCN As Boolean
            Dim AttributeEntry As DirectoryServices.DirectoryEntry
            Dim LDAPSchemaPath As String = ""
            Dim AttributeOID As String = ""
            Dim AttributeTyp As Integer
            Dim LDAPString As String = ""
            Dim ObjectCN As String = ""

            If Trim(PartitionPath) = "" Then
                PartitionPath = "DC=SelravioPartition"
            End If
            If CreationMode Then
                DoCreate = True
            End If
            If DoCreate = False Then
                If Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\AD\ForceCreate", True, False)) = "1" Then
                    If Err.Number = 0 Then
                        DoCreate = True
                    End If
                End If
                Err.Clear()
            End If

            If (Not ADPassword = "") And (Not ADUsername = "") Then
                _user = ADUsername
                _pass = ADPassword
            Else
                If (Not _user = "") And (Not _pass = "") Then
                    ADUsername = _user
                    ADPassword = _pass
                End If
            End If
            GetRootDSE()

            Select Case Attri
                Case SelravioSchemaAttributes.CredentialBlog
                    Attribute = TokenValue
                    LDAPDisplayName = TokenValue
                    AttributeOID = Selravio_OID & ".2.2"
                    AttributeTyp = 4
            End Select

            If Not _user = "" And Not _pass = "" And Not _ADServer = "" And Not Attribute = "" _
        And Not AttributeOID = "" Then
                '************************************************************************************************************************
                SchemaRoot = Nothing
                Err.Clear()
                SchemaRoot = New DirectoryServices.DirectoryEntry("LDAP://" & _ADServer & "/RootDSE", _user, _pass)
                If SchemaRoot Is Nothing Or Not Err.Number = 0 Then
                    Return retval
                End If
                LDAPSchemaPath = SchemaRoot.Properties("schemaNamingContext").Value.ToString
                If Not Trim(LDAPSchemaPath) = "" Then
                    SchemaDN = Nothing
                    Err.Clear()
                    SchemaDN = New DirectoryServices.DirectoryEntry("LDAP://" & _ADServer & "/" & LDAPSchemaPath, _user, _pass)
                    If SchemaDN Is Nothing Or Not Err.Number = 0 Then
                        Return retval
                    End If
                    ExistingAttribute = Nothing
                    LDAPString = "CN=" & Attribute
                    foundCN = False
                    Err.Clear()
                    If Not Trim(_user) = "" And Not Trim(_pass) = "" Then
                        ExistingAttribute = New SDirectoryServices.DirectoryEntry("LDAP://" & _ADServer & "/" & LDAPString & "," & LDAPSchemaPath, _user, _pass)
                    Else
                        ExistingAttribute = New SDirectoryServices.DirectoryEntry("LDAP://" & _ADServer & "/" & LDAPString & "," & LDAPSchemaPath)
                    End If

                    ' An attribute with the expected CN is reused without checking its ID or
                    ' syntax.
                    ObjectCN = Trim(ExistingAttribute.Name)

                    If ExistingAttribute Is Nothing Or Not Err.Number = 0 Or ObjectCN = "" Then
                    Else
                        retval = ExistingAttribute
                        foundCN = True
                    End If
                    If foundCN = False Then
                        If DoCreate Then
                            Err.Clear()
                            ' The attribute is defined as single-valued and is given the constant
                            ' ID, display names and syntax values chosen above.
                            AttributeEntry = SchemaDN.Children.Add(LDAPString, "attributeSchema")
                            If AttributeEntry Is Nothing Or Not Err.Number = 0 Then
                                Return retval
                            End If
                            AttributeEntry.Properties("instanceType").Add(DS_INSTANCETYPE_NC_IS_WRITEABLE)
                            AttributeEntry.Properties("attributeID").Add(AttributeOID)
                            AttributeEntry.Properties("attributeSyntax").Add("2.5.5.10")
                            AttributeEntry.Properties("isSingleValued").Add(True)
                            AttributeEntry.Properties("showInAdvancedViewOnly").Add(True)
                            AttributeEntry.Properties("adminDisplayName").Add(Attribute)

                            AttributeEntry.Properties("adminDescription").Add(Attribute)
                            AttributeEntry.Properties("oMSyntax").Add(AttributeTyp)
                            AttributeEntry.Properties("searchFlags").Add(0)
                            AttributeEntry.Properties("lDAPDisplayName").Add(LDAPDisplayName)
                            AttributeEntry.Properties("name").Add(Attribute)
                            AttributeEntry.Properties("systemOnly").Add(False)

                            AttributeEntry.Properties("systemFlags").Add(16)
                            AttributeEntry.Properties("objectCategory").Add("CN=Attribute-Schema," & LDAPSchemaPath)
                            Err.Clear()
                            ' Err is cleared just before the commit, so the schema cache is
                            ' reloaded and the entry returned only if the commit itself succeeded.
                            AttributeEntry.CommitChanges()

                            If Err.Number = 0 Then
                                retval = AttributeEntry
                                SchemaRoot.Properties("schemaUpdateNow").Value = 1
                                SchemaRoot.CommitChanges()
                            End If

                        End If
                    End If
                End If
            End If
            Return retval
        End Get
    End Property
    '************************************************************************************************************************
    Public ReadOnly Property Info() As Integer
        Get
            ' Returns the constant 1 and reads no state.
            On Error Resume Next
            Return 1
        End Get
    End Property
    '************************************************************************************************************************
End Class
