Imports System.IO

''' <summary>
''' Reads and writes the KEY=VALUE lines of the [SECTION]s of an ini file, such as begins.ini.
''' </summary>
Public Class INIFiles

    Private _FileName As String
    ' Like the Windows profile calls, a read or write is done whole before the next one starts.
    Private Shared Lock As New Object

    Public Sub New(ByVal fileName As String)
        _FileName = fileName
    End Sub

    Public ReadOnly Property FileName As String
        Get
            Return _FileName
        End Get
    End Property

    ''' <summary>
    ''' Returns the value of the key in the section, or sDefault when the file, section or key is missing.
    ''' </summary>
    Public Function GetString(ByVal section As String, ByVal key As String, ByVal sDefault As String) As String
        SyncLock Lock
            If Not File.Exists(_FileName) Then
                Return sDefault
            End If
            Dim lines As List(Of String) = New List(Of String)(File.ReadAllLines(_FileName))
            Dim index As Integer = Me.FindKey(lines, section, key)
            If index < 0 Then
                Return sDefault
            End If
            Return lines(index).Substring(lines(index).IndexOf("=") + 1).Trim()
        End SyncLock
    End Function

    ''' <summary>
    ''' Sets the key in the section, adding the section, the key or the file when missing.
    ''' </summary>
    Public Sub WriteString(ByVal section As String, ByVal key As String, ByVal value As String)
        SyncLock Lock
            Dim lines As New List(Of String)
            If File.Exists(_FileName) Then
                lines.AddRange(File.ReadAllLines(_FileName))
            End If
            Dim index As Integer = Me.FindKey(lines, section, key)
            Dim last As Integer = Me.FindSection(lines, section)
            If index >= 0 Then
                lines(index) = key & "=" & value
            ElseIf last < 0 Then
                lines.Add("[" & section & "]")
                lines.Add(key & "=" & value)
            Else
                ' The key goes after the last line of the section that is not blank.
                For i As Integer = last + 1 To lines.Count - 1
                    If Me.IsSection(lines(i)) Then Exit For
                    If lines(i).Trim() <> "" Then last = i
                Next
                lines.Insert(last + 1, key & "=" & value)
            End If
            File.WriteAllLines(_FileName, lines.ToArray())
        End SyncLock
    End Sub

    Private Function IsSection(ByVal line As String) As Boolean
        Return line.Trim().StartsWith("[") And line.Trim().EndsWith("]")
    End Function

    Private Function FindSection(ByVal lines As List(Of String), ByVal section As String) As Integer
        For i As Integer = 0 To lines.Count - 1
            If String.Equals(lines(i).Trim(), "[" & section & "]", StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Private Function FindKey(ByVal lines As List(Of String), ByVal section As String, ByVal key As String) As Integer
        Dim start As Integer = Me.FindSection(lines, section)
        If start < 0 Then
            Return -1
        End If
        For i As Integer = start + 1 To lines.Count - 1
            If Me.IsSection(lines(i)) Then Exit For
            Dim equal As Integer = lines(i).IndexOf("=")
            If equal > 0 AndAlso String.Equals(lines(i).Substring(0, equal).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function

End Class
