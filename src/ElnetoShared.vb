Namespace Global.ElnetoShared
  ' The maker's shared helpers, with the members this module calls.
  Public Class CYSUtil
    ' The application name under which the preferences are kept: the name of this library.
    Public Shared Function YSUtil_GetAppTitle() As String
      Return Reflection.Assembly.GetExecutingAssembly().GetName().Name
    End Function

    Public Shared Function YSUtil_MsgBox(prompt As String, buttons As MsgBoxStyle, title As String) As MsgBoxResult
      Return MsgBox(prompt, buttons, title)
    End Function

    ' The 1-based position of pattern in text, ignoring case; 0 where it is absent.
    Public Shared Function YSUtil_Compare(text As String, pattern As String) As Integer
      Return InStr(1, text, pattern, CompareMethod.Text)
    End Function
  End Class

  ' A list of phrases kept as one string, split on KeywordListDelimiter.
  Public Class CKeywords
    Public KeywordListDelimiter As String = ";"
    Public KeywordList As String = ""

    Public ReadOnly Property PhraseCount As Integer
      Get
        Return Phrases().Length
      End Get
    End Property

    Public Function PhraseItem(index As Integer) As String
      Return Phrases()(index)
    End Function

    Private Function Phrases() As String()
      Return KeywordList.Split({KeywordListDelimiter}, StringSplitOptions.RemoveEmptyEntries)
    End Function
  End Class

  Public Class CLog
    ' Appends a line to <temp folder>/<source>.log; with startNewLog the file is begun afresh.
    Public Sub SaveMessage(source As String, title As String, message As String, startNewLog As Boolean)
      Using writer As New IO.StreamWriter(IO.Path.Combine(IO.Path.GetTempPath(), source & ".log"), Not startNewLog)
        writer.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & title & ": " & message)
      End Using
    End Sub
  End Class
End Namespace
