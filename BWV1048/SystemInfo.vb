Imports GameEngine
Imports System.Text

Partial Public NotInheritable Class SystemInfo

    ''' <summary>
    ''' The font name arrays hold one entry from the start, because SetData writes element 0 while
    ''' the file is being read, before RestoreState.
    ''' </summary>
    Private Sub New(ByVal tagName As String)
        MyBase.New(tagName)
        Me.myFontName = New String(0) {}
        Me.myMsgFontName = New String(0) {}
    End Sub

    ''' <summary>
    ''' Fills the typed fields from the values read. FontName and MsgFontName are lists, tried in
    ''' order; the colours are ARGB values, Cursor and NextPage character codes, and the text
    ''' encoding comes from the type's Encoding metadata.
    ''' </summary>
    Protected Overrides Sub RestoreState()
        Me.myFontName = GetStringArray(SystemInfo.KeyFontName)
        Me.myMsgFontName = GetStringArray(SystemInfo.KeyMsgFontName)
        Me.myScreenSize = New Size(GetInt32(SystemInfo.KeyScreenWidth), GetInt32(SystemInfo.KeyScreenHeight))
        Me.myTransparent = Color.FromArgb(GetInt32(SystemInfo.KeyTransparent))
        Me.myWindowBackground = Color.FromArgb(GetInt32(SystemInfo.KeyWindowBackground))
        Me.myTextColor = Color.FromArgb(GetInt32(SystemInfo.KeyTextColor))
        Me.myCursor = ChrW(GetInt32(SystemInfo.KeyCursor))
        Me.myNextPage = ChrW(GetInt32(SystemInfo.KeyNextPage))
        Me.myDataFileExt = GetString(SystemInfo.KeyDataFileExt)
        Me.myTextFileEncoding = Encoding.GetEncoding(Element.GetMetaData("SystemInfo", "Encoding", "utf-8").AsString())
        MyBase.RestoreState()
    End Sub
End Class
