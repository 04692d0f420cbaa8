''' <summary>
''' Writes key=value pairs into one INI file whose path is kept from construction. Each write reads
''' the whole file into a list of lines, edits that list and writes all of it back.
''' </summary>
Public Class INIDatei
    Private _Datei As String = ""
    Public Sub New(ByVal Datei As String, ByVal NurLesen As Boolean, ByVal Sortieren As Boolean, ByVal Kodierung As System.Text.Encoding)
        _Datei = Datei
    End Sub
    '======================================================================================
    'Sets Schluessel=Wert in [Sektion], adding the section or the key where missing.
    Public Sub WertSchreiben(ByVal Sektion As String, ByVal Schluessel As String, ByVal Wert As String)
        Dim Zeilen As New List(Of String)
        Dim InSektion As Boolean = False
        Dim Einfuegen As Integer = -1
        If System.IO.File.Exists(_Datei) Then
            Zeilen.AddRange(System.IO.File.ReadAllLines(_Datei))
        End If
        For Idx As Integer = 0 To Zeilen.Count - 1
            Dim Zeile As String = Trim(Zeilen(Idx))
            If Zeile.StartsWith("[") Then
                ' Section and key names are compared case-insensitively. Any trimmed line that
                ' starts with "[" opens a new section, which ends the one being searched.
                InSektion = (LCase(Zeile) = "[" & LCase(Sektion) & "]")
                If InSektion Then Einfuegen = Idx + 1
            ElseIf InSektion And InStr(Zeile, "=") > 0 Then
                If LCase(Trim(Split(Zeile, "=")(0))) = LCase(Schluessel) Then
                    Zeilen(Idx) = Schluessel & "=" & Wert
                    System.IO.File.WriteAllLines(_Datei, Zeilen)
                    Exit Sub
                End If
                ' The insertion point moves to just after the section's last key line, so a new
                ' key goes after its siblings and ahead of any blank lines that follow them.
                Einfuegen = Idx + 1
            End If
        Next
        ' If the section is not found, it is appended at the end and the key follows it. A missing
        ' or empty file therefore ends up with just these two lines.
        If Einfuegen < 0 Then
            Zeilen.Add("[" & Sektion & "]")
            Einfuegen = Zeilen.Count
        End If
        Zeilen.Insert(Einfuegen, Schluessel & "=" & Wert)
        System.IO.File.WriteAllLines(_Datei, Zeilen)
    End Sub
End Class
