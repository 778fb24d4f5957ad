' Stand-in for the Outlook host program. A profile is a folder; its Inbox is <profile>/Inbox, one
' file an item, in name order: "From: " and "Message-Class: " header lines, a blank line, the body.
Namespace Microsoft.Office.Interop.Outlook
  Public Enum OlDefaultFolders
    olFolderInbox = 6
  End Enum

  Public Enum OlObjectClass
    olReport = 46
  End Enum

  Public Class Application
    Private ReadOnly _profile As String

    Public Sub New(profile As String)
      _profile = profile
    End Sub

    Public Function GetNamespace(type As String) As [NameSpace]
      Return New [NameSpace] With {.MAPIOBJECT = _profile}
    End Function
  End Class

  Public Class [NameSpace]
    Public Property MAPIOBJECT As Object

    Public Function GetDefaultFolder(folder As OlDefaultFolders) As MAPIFolder
      Return New MAPIFolder With {.Items = New Items(IO.Path.Combine(CStr(MAPIOBJECT), "Inbox"))}
    End Function
  End Class

  Public Class MAPIFolder
    Public Property Items As Items
  End Class

  Public Class Items
    Private ReadOnly _files As String()

    Friend Sub New(folder As String)
      _files = IO.Directory.GetFiles(folder).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray()
    End Sub

    Public ReadOnly Property Count As Integer
      Get
        Return _files.Length
      End Get
    End Property

    ' A message class that begins with "REPORT." gives a report item, any other a MailItem.
    Public Function Item(index As Integer) As Object
      Dim lines = IO.File.ReadAllLines(_files(index - 1))
      Dim headers = lines.TakeWhile(Function(l) l <> "").ToList()
      Dim header = Function(name As String) If(headers.Where(Function(l) l.StartsWith(name & ": ")).Select(Function(l) l.Substring(name.Length + 2)).FirstOrDefault(), "")
      Dim body = String.Join(vbLf, lines.Skip(headers.Count + 1))
      If header("Message-Class").StartsWith("REPORT.") Then Return New ReportItem With {.Body = body}
      Return New MailItem With {.SenderEmailAddress = header("From"), .MessageClass = header("Message-Class"), .Body = body}
    End Function
  End Class

  Public Class MailItem
    Public Property SenderEmailAddress As String
    Public Property MessageClass As String
    Public Property Body As String
  End Class

  Public Class ReportItem
    Public ReadOnly Property [Class] As OlObjectClass = OlObjectClass.olReport
    Public Property Body As String
  End Class
End Namespace
