' Sorts import lines for generated source into plain namespace imports and aliases of the form
' "name=target", then uses both to shorten fully qualified names. Entries arrive through the
' constructors, Add or AddDefault. AsString turns them back into lines, which Add(ImportDefs)
' parses again to merge another set. UseAlias reads the aliases through a reverse lookup built on
' first use, and every change to the aliases clears that lookup so it is rebuilt.
Imports System.Text

Public Class ImportDefs

    Private imps_ As New List(Of String)
    Private aliases_ As New List(Of String)

    Public ReadOnly Property Aliases As List(Of String)
        Get
            Return Me.aliases_
        End Get
    End Property

    Public ReadOnly Property Imps As List(Of String)
        Get
            Return Me.imps_
        End Get
    End Property

    Public Sub New(Optional [Imports] As String = "", Optional AddDefault As Boolean = False)
        Me.AddMultiple([Imports])

        If AddDefault Then
            Me.AddDefault()
        End If
    End Sub

    ''' <summary>
    ''' Builds imports one level deeper by appending "." and suffix to each import of importdefs:
    ''' "System" with suffix "IO" gives "System.IO", and an empty entry gives the bare suffix.
    ''' Aliases are not carried over.
    ''' </summary>
    Public Sub New(importdefs As ImportDefs, suffix As String)
        For i = 0 To importdefs.imps_.Count - 1
            If String.IsNullOrEmpty(importdefs.imps_(i)) Then
                Me.Add(suffix)
            Else
                Me.Add(importdefs.imps_(i) & "." & suffix)
            End If
        Next
    End Sub

    Private Sub AddMultiple([Imports] As String)
        If Not String.IsNullOrEmpty([Imports]) Then
            Dim splimps = Split([Imports], vbCrLf)

            If splimps.Length > 0 Then
                For Each import In splimps
                    Me.Add(import)
                Next
            End If
        End If
    End Sub

    Public Sub Add(import As String)
        If Not String.IsNullOrEmpty(import) Then
            ' Any entry with "=" and no "[" is an alias. It is compared case-sensitively, and
            ' clearing revaliases_ makes UseAlias rebuild its lookup.
            If ImportDefs.IsAnAlias(import) Then
                If Not aliases_.Contains(import) Then
                    aliases_.Add(import)
                    revaliases_ = Nothing
                End If
            ElseIf Not Me.Imps.Exists(Function(value As String) String.Compare(value, import, True) = 0) Then
                If Not imps_.Contains(import) Then
                    imps_.Add(import)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Merges through the text form, so the empty default entry of importdefs is not copied.
    ''' </summary>
    Public Sub Add(importdefs As ImportDefs)
        Me.AddMultiple(importdefs.AsString)
        revaliases_ = Nothing
    End Sub

    Private Shared Function IsAnAlias(import As String) As Boolean
        Return InStr(import, "=") <> 0 AndAlso InStr(import, "[") = 0
    End Function

    Public Sub AddDefault()
        ' Bypasses Add, which discards empty strings. Each call adds another empty entry.
        imps_.Add("")
    End Sub

    Public Sub Clear()
        imps_.Clear()
        aliases_.Clear()
        revaliases_ = Nothing
    End Sub

    Private revaliases_ As Dictionary(Of String, String)
    Public Function UseAlias(name As String) As String
        If String.IsNullOrEmpty(name) Then
            Return name
        End If

        'First check the import lists. If name starts with x then remove
        'x from name if x isn't empty.
        Dim newname = name
        ' Among imports that match the start of name case-insensitively, the shortest remainder
        ' wins. With "System" and "System.IO" held, "System.IO.File" becomes "File". A name equal
        ' to an import leaves an empty remainder and is kept.
        For Each im In imps_
            If Not String.IsNullOrEmpty(im) AndAlso
               String.Compare(Left(name, im.Length) & ".", im & ".", True) = 0 Then
                Dim rest = Mid(name, im.Length + 2)
                If Not String.IsNullOrEmpty(rest) AndAlso rest.Length < newname.Length Then
                    newname = rest
                End If
            End If
        Next
        If newname.Length < name.Length Then
            Return newname
        End If

        'Check aliases.
        If revaliases_ Is Nothing Then
            revaliases_ = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each al In aliases_
                Dim sp = Split(al, "=")
                If UBound(sp) >= 1 And Not revaliases_.ContainsKey(sp(1)) Then
                    revaliases_.Add(sp(1), sp(0))
                End If
            Next
        End If

        ' Tries the whole name, then each shorter prefix cut at its last dot. With the alias
        ' above, "System.IO.File" misses, then "System.IO" hits, giving "IO" plus ".File". The
        ' loop ends once no dot remains.
        Dim ti = name
        Dim tp = Len(name) + 1
        Do
            ti = Left(ti, tp - 1)
            Dim val As String = Nothing
            If revaliases_.TryGetValue(ti, val) Then
                Return val & Mid(name, tp)
            End If
            tp = InStrRev(ti, ".", tp - 1)
        Loop While tp

        Return name
    End Function

    Public Overrides Function ToString() As String
        Return AsString("Imports ")
    End Function

    ''' <summary>
    ''' Imports come before aliases, one line each with prefix in front. Empty entries are left out.
    ''' </summary>
    Private Function AsString(Optional prefix As String = Nothing) As String
        Dim source As New StringBuilder()
        Dim lists = New List(Of String)() {imps_, aliases_}
        For Each list In lists
            For Each import In list
                If Not String.IsNullOrEmpty(import) Then
                    source.AppendLine(prefix & import)
                End If
            Next
        Next

        Return source.ToString()
    End Function
End Class
