' Reads and writes string registry values addressed by one backslash-separated path, checks an
' X.509 certificate's chain with online revocation checking, and formats dates to the second. The
' registry helpers split the path into hive, key and value name. The getter turns any error into
' an empty string, while the setter creates the key if needed and lets errors propagate.
Imports Microsoft.Win32
Imports System.Security.Cryptography.X509Certificates
Public Module PlainHelper
    '======================================================================================
    'Path: hive\key\value name, the hive written HKLM or HKCU.
    Public Property RegistryRW_STR(ByVal RegPath As String, ByVal CreateKey As Boolean, ByVal DeleteValue As Boolean) As String
        Get
            On Error Resume Next
            Dim retval As String = ""
            ' Example: "HKCU\Software\App\Name" splits into CurrentUser, key "Software\App" (the
            ' text between the first and last backslash) and value name "Name" (the text after the
            ' last backslash).
            Dim RegKey As RegistryKey = RegistryHive(RegPath).OpenSubKey(RegistryKeyName(RegPath))
            If Not RegKey Is Nothing Then
                ' A missing value yields the default empty string. The key is closed only when it
                ' was opened.
                retval = RegKey.GetValue(RegistryValueName(RegPath), "").ToString()
                RegKey.Close()
            End If
            Err.Clear()
            Return retval
        End Get
        Set(ByVal value As String)
            Dim RegKey As RegistryKey = RegistryHive(RegPath).CreateSubKey(RegistryKeyName(RegPath))
            RegKey.SetValue(RegistryValueName(RegPath), value)
            RegKey.Close()
        End Set
    End Property
    Private Function RegistryHive(ByVal RegPath As String) As RegistryKey
        ' Any first segment other than HKCU, including a misspelling, selects LocalMachine.
        If UCase(Split(RegPath, "\")(0)) = "HKCU" Then
            Return Registry.CurrentUser
        End If
        Return Registry.LocalMachine
    End Function
    Private Function RegistryKeyName(ByVal RegPath As String) As String
        Return Mid(RegPath, InStr(RegPath, "\") + 1, InStrRev(RegPath, "\") - InStr(RegPath, "\") - 1)
    End Function
    Private Function RegistryValueName(ByVal RegPath As String) As String
        Return Mid(RegPath, InStrRev(RegPath, "\") + 1)
    End Function
    '======================================================================================
    Public Function IsCertificateRevoked(ByVal CertBytes As Byte(), ByVal TestEndCertOnly As Boolean, _
                                         ByRef IsRevoked As Boolean, ByRef StatusUnknown As Boolean, _
                                         ByRef isExpired As Boolean, ByRef InvalidSignature As Boolean) As Boolean
        Dim Chain As New X509Chain()
        Chain.ChainPolicy.RevocationMode = X509RevocationMode.Online
        ' TestEndCertOnly limits the revocation check to the certificate itself instead of every
        ' certificate in its chain.
        Chain.ChainPolicy.RevocationFlag = If(TestEndCertOnly, X509RevocationFlag.EndCertificateOnly, X509RevocationFlag.EntireChain)
        ' The Boolean from Build is ignored and only the status entries decide the flags. Flags
        ' are only ever set to True, so callers must pass them in as False.
        Chain.Build(New X509Certificate2(CertBytes))
        For Each Status As X509ChainStatus In Chain.ChainStatus
            Select Case Status.Status
                Case X509ChainStatusFlags.Revoked
                    IsRevoked = True
                ' A revocation check that cannot be completed, for example because the revocation
                ' list is unreachable, sets StatusUnknown rather than IsRevoked.
                Case X509ChainStatusFlags.RevocationStatusUnknown, X509ChainStatusFlags.OfflineRevocation
                    StatusUnknown = True
                Case X509ChainStatusFlags.NotTimeValid
                    isExpired = True
                Case X509ChainStatusFlags.NotSignatureValid
                    InvalidSignature = True
            End Select
        Next
        ' The return value mirrors IsRevoked, including a True that the caller passed in.
        Return IsRevoked
    End Function
    '======================================================================================
    Public Function Date_SecondsSTR(ByVal Value As Date) As String
        ' Uses a 24-hour clock with no fractional seconds or time zone, so the text sorts in time
        ' order.
        Return Format(Value, "yyyy-MM-dd HH:mm:ss")
    End Function
End Module
