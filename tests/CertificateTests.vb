Imports ADSIEdit
Imports Xunit
Public Class CertificateTests
    Inherits Fresh

    'The test CAs go into Mono's trusted store and the first CA's CRL into its CA store, as certmgr puts them.
    Shared Sub New()
        For Each Args As String In {"-add -c Trust certs/ca.cer", "-add -c Trust certs/ca2.cer", "-add -crl CA certs/ca.crl"}
            Process.Start(New ProcessStartInfo("certmgr", Args) With {.UseShellExecute = False, .RedirectStandardOutput = True}).WaitForExit()
        Next
    End Sub

    'Flags in the order of IsCertificateRevoked's ByRef parameters: revoked, unknown, expired, bad signature.
    <Theory>
    <InlineData("good.cer", -1)>
    <InlineData("revoked.cer", 0)>
    <InlineData("unknown.cer", 1)>
    <InlineData("expired.cer", 2)>
    <InlineData("badsig.cer", 3)>
    Public Sub EachCertificateSetsItsOwnFlag(ByVal CertFile As String, ByVal OwnFlag As Integer)
        Dim Flags(3) As Boolean
        Dim Result As Boolean = New ADSIEditor("u", "p").IsCertificateRevoked(System.IO.File.ReadAllBytes("certs/" & CertFile), True, Flags(0), Flags(1), Flags(2), Flags(3))
        If OwnFlag < 0 Then
            Assert.Equal({False, False, False, False}, Flags)
        Else
            Assert.True(Flags(OwnFlag))
        End If
        Assert.Equal(OwnFlag = 0, Flags(0))
        Assert.Equal(Flags(0), Result)
    End Sub
End Class
