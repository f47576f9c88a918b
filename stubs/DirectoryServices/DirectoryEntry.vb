' Stand-in for ADSI's WinNT provider behind System.DirectoryServices, which Mono lacks. It holds
' only what WNET.vb calls. The network is the file that WNET_NETWORK names, one resource a line:
' parent<TAB>remote name<TAB>class. The children of "WinNT:" are its Domain lines.

Public Class DirectoryEntry
    Implements IDisposable

    Friend ReadOnly Path As String

    Public ReadOnly Property Name As String
    Public ReadOnly Property Children As DirectoryEntries

    Public Sub New(ByVal Path As String)
        Me.Path = Path
        Name = Path
        Children = New DirectoryEntries(Me)
    End Sub

    ' It holds no handle to release.
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class DirectoryEntries
    Implements IEnumerable

    Private ReadOnly Parent As DirectoryEntry

    ' The classes to keep; empty keeps all.
    Public ReadOnly Property SchemaFilter As New List(Of String)

    Friend Sub New(ByVal Parent As DirectoryEntry)
        Me.Parent = Parent
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Dim Found As New List(Of DirectoryEntry)
        If Parent.Path = "WinNT:" Then
            For Each Line As String In IO.File.ReadAllLines(Environment.GetEnvironmentVariable("WNET_NETWORK"))
                Dim Fields() As String = Line.Split(ControlChars.Tab)
                If Fields.Length > 2 AndAlso Fields(2) = "Domain" AndAlso (SchemaFilter.Count = 0 OrElse SchemaFilter.Contains(Fields(2))) Then
                    Found.Add(New DirectoryEntry(Fields(1)))
                End If
            Next
        End If
        Return Found.GetEnumerator
    End Function
End Class
