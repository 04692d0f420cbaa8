'Stand-in for Active Directory: no domain controller can be had here, and Mono's System.DirectoryServices
'can't carry ADSIEdit's jobs. The directory is one XML file, named by the environment variable
'AD_STANDIN_STORE (else a file in the temp folder), read when an entry is bound or read and written on each
'commit. A new store holds the domain DC=example,DC=test, its CN=Configuration and CN=Schema under that.
Imports System.Globalization
Imports System.Runtime.InteropServices

Namespace System.DirectoryServices
    Friend Module Store
        Friend Const Domain As String = "DC=example,DC=test"
        Friend Const Schema As String = "CN=Schema,CN=Configuration," & Domain

        Private Function FileName() As String
            Dim Name As String = Environment.GetEnvironmentVariable("AD_STANDIN_STORE")
            If String.IsNullOrEmpty(Name) Then Name = IO.Path.Combine(IO.Path.GetTempPath(), "ad-standin.xml")
            Return Name
        End Function

        Friend Function Load() As XElement
            If IO.File.Exists(FileName()) Then Return XElement.Load(FileName())
            Dim Root As New XElement("directory", New XAttribute("usn", 0))
            For Each Dn As String In {Domain, "CN=Configuration," & Domain, Schema}
                Root.Add(New XElement("entry", New XAttribute("dn", Dn)))
            Next
            Return Root
        End Function

        Friend Sub Save(ByVal Root As XElement)
            Root.Save(FileName())
        End Sub

        Friend Function Find(ByVal Root As XElement, ByVal Dn As String) As XElement
            Return Root.Elements("entry").FirstOrDefault(Function(e) String.Equals(e.@dn, Dn, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Function NoSuchObject() As COMException
            Return New COMException("There is no such object on the server.", &H80072030)
        End Function

        'A value as it is kept in the file: its type, and its text.
        Friend Function ToElement(ByVal Name As String, ByVal Value As Object) As XElement
            Dim Text As String
            If TypeOf Value Is Byte() Then
                Text = Convert.ToBase64String(DirectCast(Value, Byte()))
            ElseIf TypeOf Value Is Date Then
                Text = CDate(Value).Ticks.ToString()
            Else
                Text = Convert.ToString(Value, CultureInfo.InvariantCulture)
            End If
            Return New XElement("p", New XAttribute("n", Name), New XAttribute("t", Value.GetType().FullName), Text)
        End Function

        Friend Function FromElement(ByVal Element As XElement) As Object
            Select Case Element.@t
                Case GetType(Byte()).FullName
                    Return Convert.FromBase64String(Element.Value)
                Case GetType(Date).FullName
                    Return New Date(CLng(Element.Value), DateTimeKind.Utc)
                Case Else
                    Return Convert.ChangeType(Element.Value, Type.GetType(Element.@t), CultureInfo.InvariantCulture)
            End Select
        End Function
    End Module
End Namespace
