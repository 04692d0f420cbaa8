'Stand-in for Active Directory: an entry's security as a plain list of access rules (identity, rights,
'type, inheritance), kept with the entry in the store on the next CommitChanges.
Imports System.Security.AccessControl
Imports System.Security.Principal

Namespace System.DirectoryServices
    ''' <summary>
    ''' Only GenericAll is defined in this stub, with the library's value. The library's enum has
    ''' many more rights.
    ''' </summary>
    Public Enum ActiveDirectoryRights
        GenericAll = &HF01FF
    End Enum

    Public Enum ActiveDirectorySecurityInheritance
        All = 1
    End Enum

    Public Class ActiveDirectoryAccessRule
        Private ReadOnly _identity As String
        Private ReadOnly _rights As ActiveDirectoryRights
        Private ReadOnly _type As AccessControlType
        Private ReadOnly _inheritance As ActiveDirectorySecurityInheritance

        Public Sub New(ByVal Identity As IdentityReference, ByVal AdRights As ActiveDirectoryRights, ByVal Type As AccessControlType, ByVal InheritanceType As ActiveDirectorySecurityInheritance)
            _identity = Identity.Value
            _rights = AdRights
            _type = Type
            _inheritance = InheritanceType
        End Sub

        Friend Function SameAs(ByVal Other As ActiveDirectoryAccessRule) As Boolean
            Return String.Equals(_identity, Other._identity, StringComparison.OrdinalIgnoreCase) And _rights = Other._rights _
                And _type = Other._type And _inheritance = Other._inheritance
        End Function

        Friend Function ToElement() As XElement
            Return <rule identity=<%= _identity %> rights=<%= CInt(_rights) %> type=<%= CInt(_type) %> inheritance=<%= CInt(_inheritance) %>/>
        End Function

        Friend Shared Function FromElement(ByVal Element As XElement) As ActiveDirectoryAccessRule
            Return New ActiveDirectoryAccessRule(New NTAccount(Element.@identity), CInt(Element.@rights), CInt(Element.@type), CInt(Element.@inheritance))
        End Function
    End Class

    Public Class ActiveDirectorySecurity
        Friend ReadOnly Rules As New List(Of ActiveDirectoryAccessRule)
        Friend Modified As Boolean = False

        Public Sub AddAccessRule(ByVal Rule As ActiveDirectoryAccessRule)
            If Not Rules.Exists(Function(r) r.SameAs(Rule)) Then
                Rules.Add(Rule)
                Modified = True
            End If
        End Sub

        Public Function RemoveAccessRule(ByVal Rule As ActiveDirectoryAccessRule) As Boolean
            RemoveAccessRule = Rules.RemoveAll(Function(r) r.SameAs(Rule)) > 0
            Modified = Modified Or RemoveAccessRule
        End Function
    End Class
End Namespace
