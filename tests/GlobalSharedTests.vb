Imports System.Reflection
Imports System.Windows.Forms
Imports AutocompleteManager.AutocompleteManagerShared
Imports ElnetoShared
Imports Microsoft.Office.Interop
Imports Xunit

Public Class GlobalSharedTests
  Implements IDisposable

  Private ReadOnly _app As String = CYSUtil.YSUtil_GetAppTitle()
  ''' <summary>
  ''' The name is random for each instance, so tests that run side by side never share a list or an
  ''' inbox.
  ''' </summary>
  Private ReadOnly _profile As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
  Private ReadOnly _list As String = IO.Path.Combine(_profile, "nicknames.txt")
  ''' <summary>
  ''' Every test shares this log and nothing here deletes it, so the WriteToLog test writes a fresh
  ''' GUID and checks only the last line.
  ''' </summary>
  Private ReadOnly _log As String = IO.Path.Combine(IO.Path.GetTempPath(), m_section & ".log")

  Public Sub Dispose() Implements IDisposable.Dispose
    IO.Directory.Delete(_profile, True)
  End Sub

  ' The session as FindOutBouncedEmails makes it.
  Private Function Session() As Redemption.RDOSession
    Dim rdo = CType(CreateObject("SSOutlook.SSRDOSession"), Redemption.RDOSession)
    ' The session's MAPIOBJECT becomes the profile folder, so GetNicknames with no path reads
    ' _profile/nicknames.txt.
    rdo.MAPIOBJECT = New Outlook.Application(_profile).GetNamespace("MAPI").MAPIOBJECT
    Return rdo
  End Function

  ' A nickname line: the part before "@" as the name, then the address.
  Private Shared Function Entry(address As String) As String
    Return address.Split("@"c)(0) & vbTab & address
  End Function

  Private Function Entries(ParamArray addresses As String()) As String()
    Return addresses.Select(AddressOf Entry).ToArray()
  End Function

  ' Runs a job while a timer closes each message box it shows; gives each box as "caption: text".
  Private Shared Function Boxes(job As Action) As List(Of String)
    Dim shown As New List(Of String)
    ' A Windows Forms timer ticks only while a message loop runs on this thread, and a modal
    ' message box supplies one; so every 100 ms each open box is recorded and closed, and job can
    ' return.
    Using timer As New Timer With {.Interval = 100}
      AddHandler timer.Tick,
        Sub()
          For Each box In Application.OpenForms.Cast(Of Form)().ToList()
            ' The box text is read by reflection from a non-public field, because a Form exposes
            ' only its caption.
            shown.Add(box.Text & ": " & CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
            box.Close()
          Next
        End Sub
      timer.Start()
      job()
    End Using
    Return shown
  End Function

  Private Sub Clean(scheduleWanted As Boolean, onlyExternal As Boolean, domains As String)
    ' These are written before the call because CleanAutoCompleteList takes its options from the
    ' stored preferences.
    SaveSetting(_app, m_section, m_prefScheduleWanted, CStr(scheduleWanted))
    SaveSetting(_app, m_section, m_prefOnlyCleanExternalAddressesWanted, CStr(onlyExternal))
    SaveSetting(_app, m_section, m_prefAllowableDomains, domains)
    CleanAutoCompleteList(Session())
  End Sub

  <Fact>
  Public Sub FetchDomainGivesWhatFollowsTheAt()
    Assert.Equal("ours.com", FetchDomain("ann@ours.com"))
    Assert.Equal("", FetchDomain("nobody"))
  End Sub

  <Fact>
  Public Sub WriteToLogAppendsTheLineToTheLog()
    Dim message = Guid.NewGuid().ToString()
    WriteToLog("Test", message)
    Assert.EndsWith(" Test: " & message, IO.File.ReadAllLines(_log).Last())
  End Sub

  <Fact>
  Public Sub ImportAddsEntriesWithAnAddressAndClearsThePath()
    Dim file = IO.Path.Combine(_profile, "import.txt")
    ' NoAddress has no tab, so its entry gets an empty address and GetAddressEntry returns
    ' Nothing; the import logs that entry and skips it.
    IO.File.WriteAllLines(file, Entries("ann@ours.com", "bob@ext.com").Append("NoAddress"))
    IO.File.WriteAllLines(_list, Entries("cy@ours.com"))
    SaveSetting(_app, m_section, m_prefFilePath, file)
    SaveSetting(_app, m_section, "ListImportedConfirmationPrompt", "Imported.")
    Dim shown = Boxes(Sub() ImportNkFile(Session()))
    ' Imported entries are appended after the existing one, in file order.
    Assert.Equal(Entries("cy@ours.com", "ann@ours.com", "bob@ext.com"), IO.File.ReadAllLines(_list))
    Assert.Contains("Could not obtain AddressEntry for NoAddress <> - it will be skipped", IO.File.ReadAllText(_log))
    ' A successful import stores an empty path; the default "unset" shows the setting still
    ' exists.
    Assert.Equal("", GetSetting(_app, m_section, m_prefFilePath, "unset"))
    Assert.Equal({m_friendlyName & ": Imported."}, shown)
  End Sub

  <Fact>
  Public Sub ImportOfAMissingFileShowsTheErrorAndKeepsListAndPath()
    Dim file = IO.Path.Combine(_profile, "missing.txt")
    IO.File.WriteAllLines(_list, Entries("cy@ours.com"))
    SaveSetting(_app, m_section, m_prefFilePath, file)
    Dim shown = Boxes(Sub() ImportNkFile(Session()))
    Assert.Equal(Entries("cy@ours.com"), IO.File.ReadAllLines(_list))
    Assert.Equal(file, GetSetting(_app, m_section, m_prefFilePath, "unset"))
    ' The caption is the routine name and the text begins with "Error occurred."; the list and the
    ' stored path stay unchanged.
    Assert.StartsWith("AutocompleteManager.ImportNkFile: Error occurred.", Assert.Single(shown))
  End Sub

  <Fact>
  Public Sub CleanRemovesNothingUnlessScheduledThenEverything()
    IO.File.WriteAllLines(_list, Entries("ann@ours.com", "bob@ext.com"))
    ' With scheduling off nothing is removed; with it on and external-only off, every entry goes.
    Clean(False, False, "")
    Assert.Equal(Entries("ann@ours.com", "bob@ext.com"), IO.File.ReadAllLines(_list))
    Clean(True, False, "")
    Assert.Empty(IO.File.ReadAllLines(_list))
  End Sub

  <Fact>
  Public Sub CleanOfExternalAddressesKeepsOnlyTheAllowableDomains()
    IO.File.WriteAllLines(_list, Entries("a@ext.com", "b@ext.com", "c@ours.com", "d@Partner.org", "e@other.net").Append("x.ours.com" & vbTab))
    Clean(True, True, "ours.com; partner.org")
    Assert.Equal(Entries("c@ours.com", "d@Partner.org").Append("x.ours.com" & vbTab), IO.File.ReadAllLines(_list))
  End Sub

  <Fact>
  Public Sub FindOutBouncedEmailsRemovesTheBouncedAddresses()
    Dim inbox = IO.Directory.CreateDirectory(IO.Path.Combine(_profile, "Inbox")).FullName
    IO.File.WriteAllText(IO.Path.Combine(inbox, "1"), "From: MAILER-DAEMON@ours.com" & vbLf & "Message-Class: IPM.Note" & vbLf & vbLf & "Delivery to gone@ext.com failed.")
    IO.File.WriteAllText(IO.Path.Combine(inbox, "2"), "Message-Class: REPORT.IPM.Note.NDR" & vbLf & vbLf & "Undeliverable: lost@ext.com")
    IO.File.WriteAllText(IO.Path.Combine(inbox, "3"), "From: friend@ours.com" & vbLf & "Message-Class: IPM.Note" & vbLf & vbLf & "Write to kept@ext.com")
    IO.File.WriteAllLines(_list, Entries("gone@ext.com", "lost@ext.com", "kept@ext.com", "friend@ours.com").Append("lost@ext.com" & vbTab))
    FindOutBouncedEmails(New Outlook.Application(_profile))
    Assert.Equal(Entries("kept@ext.com", "friend@ours.com"), IO.File.ReadAllLines(_list))
  End Sub
End Class
