' Starts one job of the module the way its caller does:
'   Example PROFILE import FILE | Example PROFILE clean [DOMAINS] | Example PROFILE bounces
Imports AutocompleteManager.AutocompleteManagerShared
Imports ElnetoShared
Imports Microsoft.Office.Interop

Module Example
  Sub Main(args As String())
    Dim olApp As New Outlook.Application(args(0))
    Dim session = CType(CreateObject("SSOutlook.SSRDOSession"), Redemption.RDOSession)
    session.MAPIOBJECT = olApp.GetNamespace("MAPI").MAPIOBJECT
    Dim appTitle = CYSUtil.YSUtil_GetAppTitle()
    Select Case args(1)
      Case "import"
        SaveSetting(appTitle, m_section, m_prefFilePath, args(2))
        ImportNkFile(session)
      Case "clean"
        SaveSetting(appTitle, m_section, m_prefScheduleWanted, "True")
        SaveSetting(appTitle, m_section, m_prefOnlyCleanExternalAddressesWanted, CStr(args.Length > 2))
        SaveSetting(appTitle, m_section, m_prefAllowableDomains, If(args.Length > 2, args(2), ""))
        CleanAutoCompleteList(session)
      Case "bounces"
        FindOutBouncedEmails(olApp)
    End Select
  End Sub
End Module
