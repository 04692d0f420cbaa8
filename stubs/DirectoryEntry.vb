'Stand-in for Active Directory: an entry of the directory that Store.vb keeps, bound by an LDAP path
'(LDAP://host/DN, LDAP://host/RootDSE, LDAP://RootDSE) for the host localhost. Any account binds.
Imports System.Runtime.InteropServices

Namespace System.DirectoryServices
    ''' <summary>
    ''' Only some members of the library's AuthenticationTypes are defined in this stub, though the
    ''' ones present carry the library's values.
    ''' </summary>
    <Flags>
    Public Enum AuthenticationTypes
        None = 0
        Secure = 1
        Anonymous = 16
        FastBind = 32
        Delegation = 256
    End Enum

    'What InvokeGet gives for uSNChanged, as IADsLargeInteger has it.
    Public Class LargeInteger
        Public ReadOnly Property HighPart As Integer
        Public ReadOnly Property LowPart As Integer
        Friend Sub New(ByVal Value As Long)
            HighPart = CInt(Value >> 32)
            LowPart = BitConverter.ToInt32(BitConverter.GetBytes(Value), 0)
        End Sub
    End Class

    Public Class DirectoryEntry
        Private ReadOnly _host As String = ""
        Private ReadOnly _dn As String
        Private _class As String = Nothing
        Private _security As ActiveDirectorySecurity = Nothing
        Private ReadOnly _changes As New Dictionary(Of String, Object())(StringComparer.OrdinalIgnoreCase)

        Public Property AuthenticationType As AuthenticationTypes = AuthenticationTypes.Secure

        Public Sub New(ByVal Path As String)
            _dn = Path
            If _dn.StartsWith("LDAP://", StringComparison.OrdinalIgnoreCase) Then _dn = _dn.Substring(7)
            If InStr(_dn, "/") > 0 Then
                _host = Left(_dn, InStr(_dn, "/") - 1)
                _dn = Mid(_dn, InStr(_dn, "/") + 1)
            End If
        End Sub
        ''' <summary>
        ''' This stub ignores the user name and password, so any account binds. The library's
        ''' DirectoryEntry uses them to bind to the server.
        ''' </summary>
        Public Sub New(ByVal Path As String, ByVal Username As String, ByVal Password As String)
            Me.New(Path)
        End Sub
        Public Sub New(ByVal Path As String, ByVal Username As String, ByVal Password As String, ByVal AuthenticationType As AuthenticationTypes)
            Me.New(Path)
            Me.AuthenticationType = AuthenticationType
        End Sub

        Private ReadOnly Property IsRootDSE As Boolean
            Get
                Return String.Equals(_dn, "RootDSE", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        'The stored entry; Nothing for the RootDSE and for a child not yet committed.
        Private Function Bind() As XElement
            If Not (_host = "" Or String.Equals(_host, "localhost", StringComparison.OrdinalIgnoreCase)) Then
                Throw New COMException("The server is not operational.", &H8007203A)
            End If
            If IsRootDSE Or Not _class Is Nothing Then Return Nothing
            Dim Entry As XElement = Store.Find(Store.Load(), _dn)
            If Entry Is Nothing Then Throw Store.NoSuchObject()
            Return Entry
        End Function

        Public ReadOnly Property Name As String
            Get
                Bind()
                Return Trim(Split(_dn, ",")(0))
            End Get
        End Property

        Friend Function GetValues(ByVal PropertyName As String) As Object()
            Dim Entry As XElement = Bind()
            If _changes.ContainsKey(PropertyName) Then Return _changes(PropertyName)
            If IsRootDSE Then
                Select Case LCase(PropertyName)
                    Case "defaultnamingcontext" : Return {Store.Domain}
                    Case "dnshostname" : Return {"localhost"}
                    Case "schemanamingcontext" : Return {Store.Schema}
                End Select
            End If
            If Entry Is Nothing Then Return {}
            Return Entry.Elements("p").Where(Function(p) String.Equals(p.@n, PropertyName, StringComparison.OrdinalIgnoreCase)).Select(AddressOf Store.FromElement).ToArray()
        End Function

        Friend Sub SetValues(ByVal PropertyName As String, ByVal Values As Object())
            _changes(PropertyName) = Values
        End Sub

        Public ReadOnly Property Properties As PropertyCollection
            Get
                Return New PropertyCollection(Me)
            End Get
        End Property

        Public ReadOnly Property Children As DirectoryEntries
            Get
                Return New DirectoryEntries(Me)
            End Get
        End Property

        Friend ReadOnly Property Dn As String
            Get
                Return _dn
            End Get
        End Property

        Friend Function NewChild(ByVal RelativeName As String, ByVal SchemaClassName As String) As DirectoryEntry
            Dim Child As New DirectoryEntry("LDAP://" & _host & "/" & RelativeName & "," & _dn)
            Child._class = SchemaClassName
            Return Child
        End Function

        Public Function InvokeGet(ByVal PropertyName As String) As Object
            Dim Values As Object() = GetValues(PropertyName)
            If Values.Length = 0 Then Throw New COMException("The directory property cannot be found in the cache.", &H8000500D)
            ' In this stub, any property whose name starts with uSN returns this LargeInteger
            ' class. The library returns an IADsLargeInteger COM object only for large-integer
            ' attributes.
            If PropertyName.StartsWith("uSN", StringComparison.OrdinalIgnoreCase) Then Return New LargeInteger(CLng(Values(0)))
            If Values.Length = 1 Then Return Values(0)
            Return Values
        End Function

        Public Sub InvokeSet(ByVal PropertyName As String, ByVal ParamArray Args As Object())
            SetValues(PropertyName, Args)
        End Sub

        Public ReadOnly Property ObjectSecurity As ActiveDirectorySecurity
            Get
                If _security Is Nothing Then
                    _security = New ActiveDirectorySecurity()
                    Dim Entry As XElement = Bind()
                    If Not Entry Is Nothing Then
                        For Each Rule As XElement In Entry.Elements("rule")
                            _security.Rules.Add(ActiveDirectoryAccessRule.FromElement(Rule))
                        Next
                    End If
                End If
                Return _security
            End Get
        End Property

        'The first commit of a child from Children.Add creates it; later ones write what was set since.
        Public Sub CommitChanges()
            Bind()
            If IsRootDSE Then
                _changes.Clear()
                Return
            End If
            Dim Root As XElement = Store.Load()
            Dim Entry As XElement = Store.Find(Root, _dn)
            Dim Usn As Long = CLng(Root.@usn) + 1
            If Not _class Is Nothing Then
                If Not Entry Is Nothing Then Throw New COMException("The object already exists.", &H80071392)
                If Store.Find(Root, Mid(_dn, InStr(_dn, ",") + 1)) Is Nothing Then Throw Store.NoSuchObject()
                Entry = New XElement("entry", New XAttribute("dn", _dn), Store.ToElement("objectClass", _class), Store.ToElement("uSNCreated", Usn))
                Root.Add(Entry)
                _class = Nothing
            ElseIf _changes.Count = 0 And (_security Is Nothing OrElse Not _security.Modified) Then
                Return
            End If
            _changes("uSNChanged") = {Usn}
            _changes("whenChanged") = {New Date(Date.UtcNow.Ticks - Date.UtcNow.Ticks Mod TimeSpan.TicksPerSecond, DateTimeKind.Utc)}
            For Each Change As KeyValuePair(Of String, Object()) In _changes
                Entry.Elements("p").Where(Function(p) String.Equals(p.@n, Change.Key, StringComparison.OrdinalIgnoreCase)).Remove()
                For Each Value As Object In Change.Value
                    Entry.Add(Store.ToElement(Change.Key, Value))
                Next
            Next
            If Not _security Is Nothing Then
                Entry.Elements("rule").Remove()
                Entry.Add(_security.Rules.Select(Function(r) r.ToElement()))
                _security.Modified = False
            End If
            Root.@usn = Usn.ToString()
            Store.Save(Root)
            _changes.Clear()
        End Sub

        'Nothing is held open: the entry binds again when it is next used, as ADSI does.
        Public Sub Close()
        End Sub
    End Class

    Public Class DirectoryEntries
        Private ReadOnly _parent As DirectoryEntry
        Friend Sub New(ByVal Parent As DirectoryEntry)
            _parent = Parent
        End Sub
        Public Function Add(ByVal Name As String, ByVal SchemaClassName As String) As DirectoryEntry
            Return _parent.NewChild(Name, SchemaClassName)
        End Function
        Public Sub Remove(ByVal Entry As DirectoryEntry)
            Dim Root As XElement = Store.Load()
            Dim Stored As XElement = Store.Find(Root, Entry.Dn)
            If Stored Is Nothing Then Throw Store.NoSuchObject()
            Stored.Remove()
            Store.Save(Root)
        End Sub
    End Class

    Public Class PropertyCollection
        Private ReadOnly _entry As DirectoryEntry
        Friend Sub New(ByVal Entry As DirectoryEntry)
            _entry = Entry
        End Sub
        Default Public ReadOnly Property Item(ByVal PropertyName As String) As PropertyValueCollection
            Get
                _entry.GetValues(PropertyName)
                Return New PropertyValueCollection(_entry, PropertyName)
            End Get
        End Property
    End Class

    Public Class PropertyValueCollection
        Private ReadOnly _entry As DirectoryEntry
        Private ReadOnly _name As String
        Friend Sub New(ByVal Entry As DirectoryEntry, ByVal PropertyName As String)
            _entry = Entry
            _name = PropertyName
        End Sub
        Public Property Value As Object
            Get
                Dim Values As Object() = _entry.GetValues(_name)
                If Values.Length = 0 Then Return Nothing
                If Values.Length = 1 Then Return Values(0)
                Return Values
            End Get
            Set(ByVal NewValue As Object)
                _entry.SetValues(_name, {NewValue})
            End Set
        End Property
        Public Sub Add(ByVal NewValue As Object)
            AddRange({NewValue})
        End Sub
        Public Sub AddRange(ByVal NewValues As Object())
            _entry.SetValues(_name, _entry.GetValues(_name).Concat(NewValues).ToArray())
        End Sub
    End Class
End Namespace
