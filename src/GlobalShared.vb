' Maintains the Outlook autocomplete (nickname) list through Redemption RDO objects, with settings
' read from stored preferences under m_section. ImportNkFile merges a nickname file into the
' profile's list. CleanAutoCompleteList either prunes entries that match no allowed entry or
' empties the list. FindOutBouncedEmails scans the Inbox for non-delivery reports, pulls the first
' address out of each body with ExtractEmailAddressesFromString, and hands it to
' RemoveBouncedEmailFromList. Every public routine traps errors with On Error GoTo and reports
' them in a message box, and the nickname routines save the list only after their edits.
Imports ElnetoShared
Imports Microsoft.Office.Interop

Public Module GlobalShared
  ''' <summary>
  ''' Every GetSetting/SaveSetting call in this module uses this section, and WriteToLog passes it
  ''' to CLog as the log's section.
  ''' </summary>
  Public Const m_section = "AutocompleteManager"
  Public Const m_friendlyName = "Autocomplete Manager"

  ''' <summary>
  ''' Preference key names; within this module only ScheduleWanted,
  ''' OnlyCleanExternalAddressesWanted, AllowableDomains and FilePath are read.
  ''' </summary>
  Public Const m_prefInitializeWanted = "InitializeWanted"
  Public Const m_prefAllowableDomains = "AllowableDomains"
  Public Const m_prefScheduleWanted = "ScheduleWanted"
  Public Const m_prefOnlyCleanExternalAddressesWanted = "OnlyCleanExternalAddressesWanted"
  Public Const m_prefCleanEveryN = "CleanEveryN"
  Public Const m_prefAutomaticallyRemoveBouncesWanted = "AutomaticallyRemoveBouncesWanted"
  Public Const m_prefFilePath = "FilePath"

  ''' <summary>
  ''' Copies each entry from the nickname file at the stored FilePath into the profile's own list,
  ''' saves once, then blanks FilePath so a later call needs a new path before importing again; an
  ''' error before Save leaves the profile's list unsaved.
  ''' </summary>
  Public Sub ImportNkFile(myRDOSession As Redemption.RDOSession)
    On Error GoTo EH
    Dim filePath As String, masterNicknames As Redemption.RDONicknames, importedNicknames As Redemption.RDONicknames
    Dim nickItem As Redemption.RDONickName
    Dim addr As Redemption.RDOAddressEntry
    Dim i As Integer
    filePath = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, m_prefFilePath, "")

    masterNicknames = myRDOSession.GetNicknames()
    ' Without an argument GetNicknames returns the profile's list; with filePath it opens the list
    ' held in that file.
    importedNicknames = myRDOSession.GetNicknames(filePath)
    ' Nickname collections are indexed from 1 to Count.
    For i = 1 To importedNicknames.Count
      nickItem = importedNicknames.Item(i)
      addr = nickItem.GetAddressEntry()
      ' An entry whose address entry can't be resolved is logged and left out rather than aborting
      ' the whole import.
      If (addr IsNot Nothing) Then
        masterNicknames.Add(addr)
      Else
        WriteToLog("ImportNKFile", "Warning: Could not obtain AddressEntry for " & nickItem.Name & " <" & nickItem.SMTPAddress & "> - it will be skipped")
      End If

      addr = Nothing
      nickItem = Nothing
    Next i
    masterNicknames.Save()
    ' FilePath is cleared only after a successful Save, so a failed import keeps the path for
    ' another try.
    SaveSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, m_prefFilePath, "")

    importedNicknames = Nothing
    masterNicknames = Nothing
    ' The confirmation text can be overridden through a stored setting; otherwise the built-in
    ' default is shown.
    Dim confirmPromptText As String = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "ListImportedConfirmationPrompt", "List has been imported successfully.")
    MsgBox(confirmPromptText, MsgBoxStyle.OkOnly, m_friendlyName)
    Exit Sub

EH:
    CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AutocompleteManager.ImportNkFile")
  End Sub

  ''' <summary>
  ''' Does nothing unless ScheduleWanted is true; then it either keeps only entries matching
  ''' AllowableDomains (when OnlyCleanExternalAddressesWanted is true) or deletes every entry,
  ''' saving just once at the end.
  ''' </summary>
  Public Sub CleanAutoCompleteList(myRDOSession As Redemption.RDOSession)
    On Error GoTo EH
    Dim nicknames As Redemption.RDONicknames
    Dim nickname As Redemption.RDONickName
    Dim idx As Integer
    Dim j As Integer
    Dim allowableDomains As String
    Dim allowableDomain As String
    Dim domainSeen As Boolean
    Dim currentKeywordList As CKeywords
    Dim i As Integer
    Dim nicknameSMTPAddress As String
    Dim nicknameName As String
    Dim compareResult As Integer
    Dim nicknameIsAllowed As Boolean
    Dim changeMade As Boolean

    ' The stored string goes through CBool, so a missing setting means "False" and no cleaning,
    ' while a value CBool can't convert jumps to EH.
    If CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, m_prefScheduleWanted, "False")) Then
      nicknames = myRDOSession.GetNicknames()
      changeMade = False
      idx = nicknames.Count
      WriteToLog("CleanupNicknames", "Retrieved " & idx & " nicknames")

      If CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, m_prefOnlyCleanExternalAddressesWanted, "False")) Then
        '
        ' We're deleting nicknames by domain
        '
        Dim prevDomain As String
        Dim currentDomain As String

        prevDomain = ""
        currentDomain = ""
        allowableDomains = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, m_prefAllowableDomains, "")
        currentKeywordList = New CKeywords
        currentKeywordList.KeywordListDelimiter = "; "
        ' AllowableDomains is one stored string with "; " between entries, split by CKeywords into
        ' phrases read by index.
        currentKeywordList.KeywordList = allowableDomains

        idx = nicknames.Count
        ' Walks from Count down to 1 because Delete removes the item, and going backwards keeps
        ' the indexes still to visit pointing at the same entries.
        For i = idx To 1 Step -1
          nickname = nicknames.Item(i)
          nicknameSMTPAddress = nickname.SMTPAddress

          ' Every entry is checked, whether or not its domain is the previous entry's
          domainSeen = True
          ' prevDomain and currentDomain are only tracked here; the keep-or-remove decision below
          ' compares the whole address or name against each allowed entry, not the extracted
          ' domain.
          If (prevDomain <> "") Then
            If (nicknameSMTPAddress <> "") Then
              ' The entry has an SMTPAddress - we can store the domain
              currentDomain = FetchDomain(nicknameSMTPAddress)
              currentDomain = currentDomain.ToLower
            End If
          Else
            currentDomain = FetchDomain(nicknameSMTPAddress)
          End If

          If domainSeen Then
            ' Save the nickname if it matches one of our allowable domains.
            prevDomain = currentDomain

            nicknameIsAllowed = False
            ' Every allowed entry is tried without stopping at the first match, so one nickname
            ' can log several "Allowing" lines. The address is compared when present, otherwise
            ' the display name; an entry with neither never matches and is removed.
            For j = 0 To currentKeywordList.PhraseCount - 1
              allowableDomain = currentKeywordList.PhraseItem(j)
              If (nicknameSMTPAddress <> "") Then
                compareResult = CYSUtil.YSUtil_Compare(nicknameSMTPAddress, allowableDomain)
                If (compareResult) Then
                  WriteToLog("CleanupNicknames", "Allowing " & nickname.Name & " <" & nickname.SMTPAddress & "> (based on address)")
                  nicknameIsAllowed = True
                End If
              Else
                nicknameName = nickname.Name
                If (nicknameName <> "") Then
                  compareResult = CYSUtil.YSUtil_Compare(nicknameName, allowableDomain)
                  If (compareResult) Then
                    WriteToLog("CleanupNicknames", "Allowing " & nickname.Name & " <" & nickname.SMTPAddress & "> (based on name); allowableDomain: " & allowableDomain)
                    nicknameIsAllowed = True
                  End If
                End If
              End If
            Next j

            ' Any nickname matching none of the allowed entries is deleted; an empty
            ' AllowableDomains leaves the loop with no phrases, so every entry is removed.
            If (nicknameIsAllowed = False) Then
              '
              ' Not allowed - so get rid of it
              '
              WriteToLog("CleanupNicknames", "Removing " & nickname.Name & " <" & nickname.SMTPAddress & ">")
              nickname.Delete()
              changeMade = True
            End If
          End If
          nickname = Nothing
        Next i
        currentKeywordList = Nothing
      Else
        '
        ' We're deleting all autocomplete entries
        '
        WriteToLog("CleanupNicknames", "Removing all nicknames from the cache")
        ' Same backwards walk as above, deleting every entry unconditionally.
        For i = idx To 1 Step -1
          nickname = nicknames.Item(i)
          WriteToLog("CleanupNicknames", "Removing " & nickname.Name & " <" & nickname.SMTPAddress & ">")
          nickname.Delete()
          changeMade = True
          nickname = Nothing
        Next i
      End If

      ' Save is skipped when nothing was deleted, so an unchanged list is not rewritten.
      If changeMade Then
        WriteToLog("CleanupNicknames", "Saving the auto complete list")
        nicknames.Save()
      End If
    End If

    nicknames = Nothing
    nickname = Nothing
    Exit Sub

EH:
    CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AutocompleteManager.CleanAutoCompleteList")
  End Sub

  Private Function ExtractEmailAddressesFromString(source As String) As Collection
    On Error GoTo EH
    Dim emailAddresses As New Collection

    Dim matches As System.Text.RegularExpressions.MatchCollection

    matches = System.Text.RegularExpressions.Regex.Matches(source, "([a-zA-Z0-9_\-\.]+)@([a-zA-Z0-9_\-\.]+)\.([a-zA-Z]{2,5})")
    For Each m As System.Text.RegularExpressions.Match In matches
      emailAddresses.Add(m.Value)
    Next m
    Return emailAddresses
EH:
    CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AutocompleteManager.ExtractEmailAddressesFromString")
  End Function
  ''' <summary>
  ''' Deletes every nickname whose address, or name when the address is empty, compares non-zero
  ''' against mailIdToDelete, and saves only if something was deleted.
  ''' </summary>
  Private Function RemoveBouncedEmailFromList(myRDOSession As Redemption.RDOSession, mailIdToDelete As String) As Boolean
    Dim nicknames As Redemption.RDONicknames
    Dim nickname As Redemption.RDONickName
    Dim i, j As Integer
    Dim nicknameSMTPAddress As String
    Dim nicknameName As String
    Dim compareResult As Integer
    Dim changeMade As Boolean

    On Error GoTo EH

    changeMade = False
    nicknames = myRDOSession.GetNicknames()
    i = nicknames.Count
    ' Backwards for the same reason as in CleanAutoCompleteList: Delete shifts later items down.
    For j = i To 1 Step -1
      nickname = nicknames.Item(j)
      nicknameSMTPAddress = nickname.SMTPAddress
      If (nicknameSMTPAddress <> "") Then
        compareResult = CYSUtil.YSUtil_Compare(nicknameSMTPAddress, mailIdToDelete)
        If (compareResult <> 0) Then
          '
          ' Matches the bounced address - so get rid of it
          '
          nickname.Delete()
          changeMade = True
        End If
      Else
        nicknameName = nickname.Name
        If (nicknameName <> "") Then
          compareResult = CYSUtil.YSUtil_Compare(nicknameName, mailIdToDelete)
          If (compareResult <> 0) Then
            '
            ' Matches the bounced address - so get rid of it
            '
            nickname.Delete()
            changeMade = True
          End If
        End If
      End If
    Next j

    If changeMade Then
      nicknames.Save()
    End If

    nicknames = Nothing
    nickname = Nothing
    Exit Function

EH:
    CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AutocompleteManager.RemoveBouncedEmailFromList")
  End Function

  ''' <summary>
  ''' Builds an RDO session on Outlook's MAPI session, then, for each Inbox item recognised as a
  ''' bounce, removes the first address found in its body from the autocomplete list; each removal
  ''' call reopens and saves the list on its own.
  ''' </summary>
  Public Sub FindOutBouncedEmails(olApp As Outlook.Application)
    On Error GoTo EH
    Dim myNamespace As Outlook.NameSpace
    Dim myRDOSession As Redemption.RDOSession

    Dim myInbox As Outlook.MAPIFolder
    Dim myItems As Outlook.Items
    Dim myItem As Object
    Dim myMailItem As Outlook.MailItem

    Dim mySenderEmailAddress As String
    Dim myBody As String
    Dim col As Collection
    Dim itemRemoved As Boolean

    Dim i As Integer

    myNamespace = olApp.GetNamespace("MAPI")
    myRDOSession = CreateObject("SSOutlook.SSRDOSession")
    ' Handing over Outlook's MAPIOBJECT makes the RDO session use the same logged-on profile, so
    ' the nicknames edited are that profile's.
    myRDOSession.MAPIOBJECT = myNamespace.MAPIOBJECT

    myInbox = myNamespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
    myItems = myInbox.Items

    '
    ' Now loop through all the items in the Inbox.
    ' This will include appointments, meeting items, etc.
    ' (So you will have to check what type of item it is.)
    For i = 1 To myItems.Count
      myItem = myItems.Item(i)

      ' check if it is a mail item
      If TypeOf (myItem) Is Outlook.MailItem Then
        myMailItem = myItem
        mySenderEmailAddress = myMailItem.SenderEmailAddress.ToLower()
        ' And if it is from what you're interested in, say mail delivery sub system
        If mySenderEmailAddress.Contains("mailer-daemon") Or (myMailItem.MessageClass = "REPORT.IPM.Note.NDR") Then
          myBody = myMailItem.Body
          col = ExtractEmailAddressesFromString(myBody)
          ' Only the first address in the body is acted on; a body with no match removes nothing.
          If col.Count > 0 Then
            itemRemoved = RemoveBouncedEmailFromList(myRDOSession, CStr(col.Item(1)))
          End If
        End If
      Else
        ' Items that aren't MailItems are examined late-bound through Class and Body, since report
        ' items have no typed interface here.
        If (myItem.Class = Outlook.OlObjectClass.olReport) Then
          ' The Class says this is a Report object, which does not
          ' allow querying more on the type
          myBody = myItem.Body
          col = ExtractEmailAddressesFromString(myBody)
          If col.Count > 0 Then
            itemRemoved = RemoveBouncedEmailFromList(myRDOSession, CStr(col.Item(1)))
          End If
        End If
      End If
      ' References are dropped every pass so each COM item can be released before the next is
      ' fetched.
      col = Nothing
      myMailItem = Nothing
      myItem = Nothing
    Next i

    myItems = Nothing
    myInbox = Nothing
    myNamespace = Nothing
    myRDOSession = Nothing
    Exit Sub

EH:
    CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "AutocompleteManager.FindOutBouncedEmails")
  End Sub

  Public Function FetchDomain(mySMTPAddress As String) As String
    Dim myPos As Integer
    Dim myDomain As String = ""

    myPos = InStr(1, mySMTPAddress, "@", CompareMethod.Binary)
    ' With no "@" the result stays the empty string.
    If (myPos = 0) Then
    Else
      myDomain = Right(mySMTPAddress, Len(mySMTPAddress) - myPos)
    End If
    FetchDomain = myDomain
  End Function
  ''' <summary>
  ''' A new CLog is created for every message and released straight after, so no logger state is
  ''' held between calls.
  ''' </summary>
  Public Sub WriteToLog(ByVal title As String, ByVal msg As String)
    Dim myClog As CLog = New CLog
    myClog.SaveMessage(m_section, title, msg, False)
    myClog = Nothing
  End Sub
  End Module
