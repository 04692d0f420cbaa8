''' <summary>
''' Declares two editor members: a certificate revocation check whose optional ByRef flags report
''' why a certificate failed, and saving an account's user name and password with an optional third
''' string.
''' </summary>
Public Interface iADSIEditor
    Function IsCertificateRevoked(ByVal CertBytes As Byte(), _
                                  Optional ByVal TestEndCertOnly As Boolean = False, _
                                  Optional ByRef IsRevoked As Boolean = Nothing, _
                                  Optional ByRef StatusUnknown As Boolean = Nothing, _
                                  Optional ByRef isExpired As Boolean = Nothing, _
                                  Optional ByRef InvalidSignature As Boolean = Nothing) As Boolean
    Sub SaveUserNameAndPassword(ByVal sUsername As String, ByVal sPassword As String, Optional ByVal EncPassWord As String = "")
End Interface
