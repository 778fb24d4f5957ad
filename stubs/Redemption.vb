' Stand-in for the Redemption library: a small working replacement with only the members the
' module calls. A nickname list is a plain text file, one entry a line, name and address split by
' a tab; a profile's autocomplete list is <profile folder>/nicknames.txt.
Imports System.Runtime.InteropServices

Namespace Redemption
  <ProgId("SSOutlook.SSRDOSession")>
  Public Class RDOSession
    ' The profile folder.
    Public Property MAPIOBJECT As Object

    ' Without a path, the profile's autocomplete list; with one, the nickname file at that path.
    Public Function GetNicknames(Optional path As String = Nothing) As RDONicknames
      If path IsNot Nothing Then Return New RDONicknames(path, IO.File.ReadAllLines(path))
      path = IO.Path.Combine(CStr(MAPIOBJECT), "nicknames.txt")
      Return New RDONicknames(path, If(IO.File.Exists(path), IO.File.ReadAllLines(path), {}))
    End Function
  End Class

  Public Class RDONicknames
    Private ReadOnly _file As String
    Friend ReadOnly Items As New List(Of RDONickName)

    Friend Sub New(file As String, lines As String())
      _file = file
      For Each line In lines.Where(Function(l) l <> "")
        Dim parts = line.Split(ControlChars.Tab)
        Items.Add(New RDONickName(Me, parts(0), If(parts.Length > 1, parts(1), "")))
      Next
    End Sub

    Public ReadOnly Property Count As Integer
      Get
        Return Items.Count
      End Get
    End Property

    Public Function Item(index As Integer) As RDONickName
      Return Items(index - 1)
    End Function

    Public Sub Add(entry As RDOAddressEntry)
      Items.Add(New RDONickName(Me, entry.Name, entry.SMTPAddress))
    End Sub

    Public Sub Save()
      IO.File.WriteAllLines(_file, Items.Select(Function(n) n.Name & ControlChars.Tab & n.SMTPAddress))
    End Sub
  End Class

  Public Class RDONickName
    Private ReadOnly _list As RDONicknames
    Public ReadOnly Property Name As String
    Public ReadOnly Property SMTPAddress As String

    Friend Sub New(list As RDONicknames, name As String, address As String)
      _list = list
      Me.Name = name
      SMTPAddress = address
    End Sub

    Public Function GetAddressEntry() As RDOAddressEntry
      If SMTPAddress = "" Then Return Nothing
      Return New RDOAddressEntry With {.Name = Name, .SMTPAddress = SMTPAddress}
    End Function

    Public Sub Delete()
      _list.Items.Remove(Me)
    End Sub
  End Class

  Public Class RDOAddressEntry
    Public Property Name As String
    Public Property SMTPAddress As String
  End Class
End Namespace
