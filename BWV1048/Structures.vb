' Holds game-wide settings and state records, loads them from text data files and writes save
' slots. GameInfo and SystemInfo each keep one shared global instance, loaded as the first element
' of a file and written back through private single-element array types. SaveGame updates a slot
' header, gathers the bytes of each type marked for saving, writes them in one call and reloads
' every slot header. UserDefinedElementArray keeps arrays of data-defined types by name so
' SaveGame can reach them.
Imports GameEngine
Imports System.IO
Imports System.Text

''' <summary>
''' The private constructor means instances come only from CreateInstance or Duplicate.
''' </summary>
Public NotInheritable Class GameInfo
    Inherits Element

    ''' <summary>
    ''' Global returns Nothing until SetGlobalData stores an instance.
    ''' </summary>
    Shared globalInstance As GameInfo = Nothing
    Public Shared ReadOnly Property [Global]() As GameInfo
        Get
            Return GameInfo.globalInstance
        End Get
    End Property
    Public Shared Sub SetGlobalData(ByVal data As GameInfo)
        GameInfo.globalInstance = data
    End Sub
    Private Sub New(ByVal tagName As String)
        MyBase.New(tagName)
    End Sub
    ''' <summary>
    ''' Reads with the program's encoding and keeps only the first element under the GameInfo tag.
    ''' </summary>
    Public Shared Function CreateInstance(ByVal filePath As String) As GameInfo
        Return ElementArray(Of GameInfo).Load(Of GameInfoArray)( _
            File.OpenRead(filePath), Johan_Sebastian_Bach.GetEncoding(), "GameInfo")(0)
    End Function
    Public Function GetBytes() As Byte()
        ' Wraps this instance in a one-element array to reuse the array serialiser; the encoding
        ' comes from the global SystemInfo, which must be set first.
        Return (New GameInfoArray(Me)).GetBytes(SystemInfo.Global.TextFileEncoding)
    End Function
    ''' <summary>
    ''' The copy gets the new tag; the base class copies the stored data into it.
    ''' </summary>
    Public Function Duplicate(ByVal newTag As String) As GameInfo
        Dim ret As New GameInfo(newTag)
        MyBase.CopyTo(ret)
        Return ret
    End Function

    ''' <summary>
    ''' Lets the generic loader build GameInfo through the private constructor.
    ''' </summary>
    Private Class GameInfoArray
        Inherits ElementArray(Of GameInfo)

        Public Sub New(ByVal data As GameInfo)
            MyBase.New(New GameInfo() {data})
        End Sub
        Public Sub New()
            MyBase.New(New List(Of GameInfo))
        End Sub
        Protected Overrides Function CreateElement(ByVal tagName As String) As GameInfo
            Return New GameInfo(tagName)
        End Function
    End Class
End Class

Friend Class SavedGameInfo
    Inherits Element

    Public Sub New(ByVal tagName As String)
        MyBase.New(tagName)
    End Sub
    Public Property Time() As DateTime
        Get
            Return Me.myTime
        End Get
        Set(ByVal value As DateTime)
            Me.myTime = value
        End Set
    End Property
    Private myTime As DateTime
End Class

''' <summary>
''' Array type the loader uses to build slot headers, and the one-element wrapper SaveGame
''' serialises.
''' </summary>
Friend Class SavedGameInfoArray
    Inherits ElementArray(Of SavedGameInfo)

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal data As IList(Of SavedGameInfo))
        MyBase.New(data)
    End Sub
    Protected Overrides Function CreateElement(ByVal tagName As String) As SavedGameInfo
        Return New SavedGameInfo(tagName)
    End Function
End Class

Partial Public NotInheritable Class SystemInfo
    Inherits Element

    Public Const MaxSavedGameInfo As Integer = 10

    ''' <summary>
    ''' Loads header files for slots 0 through MaxSavedGameInfo, eleven in all, so list position
    ''' equals slot number. A missing header file makes File.OpenRead throw before anything is
    ''' published.
    ''' </summary>
    Friend Shared Sub LoadSavedGameInfoHeaders()
        Dim savedGameInfos As New List(Of SavedGameInfo)(MaxSavedGameInfo + 1)
        For n As Integer = 0 To MaxSavedGameInfo
            savedGameInfos.Add(ElementArray(Of SavedGameInfo).Load(Of SavedGameInfoArray)( _
                File.OpenRead(Johan_Sebastian_Bach.MakeFilePath("Saved", String.Format("Slot{0}", n), "Header")), _
                Johan_Sebastian_Bach.GetEncoding(), "SaveDataHeader")(0))
        Next
        ElementArray(Of SavedGameInfo).SetGlobalData(New SavedGameInfoArray(savedGameInfos))
    End Sub
    Friend Function GetSavedGameInfo(ByVal slot As Integer) As SavedGameInfo
        ' Indexes the global header array by slot number, which LoadSavedGameInfoHeaders lines up
        ' with list position.
        Return ElementArray(Of SavedGameInfo).Global(slot)
    End Function
    Public Function SaveGame( _
        ByVal slot As Integer, _
        ByVal headerData As IDictionary(Of ScriptValue, ScriptValue) _
    ) As Integer
        ' Only slots 1 to 10 can be written; slot 0's header is loaded but never saved here.
        If slot < 1 OrElse SystemInfo.MaxSavedGameInfo < slot Then
            Throw New ArgumentOutOfRangeException("slot", "スロット番号が不正です。")
        End If
        If headerData Is Nothing Then
            Throw New ArgumentNullException("headerData")
        End If
        Dim dirPath As String = Util.CombinePath("Saved", "Slot" + slot.ToString())
        Dim filepaths As New List(Of String)()
        Dim filedatas As New List(Of Byte())()
        ' This header is the object in the global array, so the new values show there before the
        ' reload below.
        Dim header As SavedGameInfo = Me.GetSavedGameInfo(slot)
        ' The save time is stored as the UTC tick count in text; headerData comes afterwards, so a
        ' Time key in it replaces this value.
        header.SetData("Time", CType(DateTime.UtcNow.Ticks.ToString(), ScriptValue))
        For Each pair As KeyValuePair(Of ScriptValue, ScriptValue) In headerData
            header.SetData(pair.Key.AsString(), pair.Value)
        Next
        ' The header goes first, and both lists grow together so each path matches its bytes by
        ' position.
        filepaths.Add(Johan_Sebastian_Bach.MakeFilePath(dirPath, "Header"))
        filedatas.Add((New SavedGameInfoArray(New SavedGameInfo() {header})).GetBytes(SystemInfo.Global.TextFileEncoding))

        For Each nm As String In Element.GetDefinedTypeNames()
            ' Types with no Save metadata default to False and are skipped.
            If Element.GetMetaData(nm, "Save", False).AsBoolean() Then
                filepaths.Add(Johan_Sebastian_Bach.MakeFilePath(dirPath, nm))
                Select Case nm
                Case "SystemInfo"
                    filedatas.Add(SystemInfo.Global.GetBytes())
                Case "GameInfo"
                    filedatas.Add(GameInfo.Global.GetBytes())
                Case "Area"
                    filedatas.Add(ElementArray(Of Area).Global.GetBytes(SystemInfo.Global.TextFileEncoding))
                Case "Vehicle"
                    filedatas.Add(ElementArray(Of Vehicle).Global.GetBytes(SystemInfo.Global.TextFileEncoding))
                Case "Hero"
                    filedatas.Add(ElementArray(Of Hero).Global.GetBytes(SystemInfo.Global.TextFileEncoding))
                Case "Enemy"
                    filedatas.Add(ElementArray(Of Enemy).Global.GetBytes(SystemInfo.Global.TextFileEncoding))
                ' Its bytes were added with the header above, so dropping this path keeps the two
                ' lists the same length.
                Case "SaveDataHeader"
                    '既に追加したファイルを外す
                    filepaths.RemoveAt(filepaths.Count - 1)
                Case Else
                    ' Any other saved type must be registered with
                    ' UserDefinedElementArray.SetData; an unknown name makes the dictionary throw
                    ' KeyNotFoundException.
                    filedatas.Add(UserDefinedElementArray.GetData(nm).GetBytes(SystemInfo.Global.TextFileEncoding))
                End Select
            End If
        Next
        ' Every file goes to SafeWriteFiles in one call; rereading all slot headers then makes the
        ' global array match the files.
        Johan_Sebastian_Bach.SafeWriteFiles(filepaths.ToArray(), filedatas.ToArray(), True)
        SystemInfo.LoadSavedGameInfoHeaders()
        Return slot
    End Function

    ''' <summary>
    ''' Current settings; ResetToDefault replaces this with a copy of globalDefaultInstance.
    ''' </summary>
    Shared globalInstance As SystemInfo = Nothing
    Public Shared ReadOnly Property [Global]() As SystemInfo
        Get
            Return SystemInfo.globalInstance
        End Get
    End Property
    Public Shared Sub SetGlobalData(ByVal data As SystemInfo)
        SystemInfo.globalInstance = data
    End Sub
    Shared globalDefaultInstance As SystemInfo = Nothing
    Public Shared Sub SetGlobalDefaultData(ByVal data As SystemInfo)
        SystemInfo.globalDefaultInstance = data
    End Sub
    Public Shared Sub ResetToDefault()
        ' Both the default and the current instance must be set; the copy takes the current tag,
        ' so the tag is unchanged.
        SystemInfo.globalInstance = SystemInfo.globalDefaultInstance.Duplicate(SystemInfo.globalInstance.Tag)
    End Sub
    Public Shared Function CreateInstance(ByVal filePath As String) As SystemInfo
        Return ElementArray(Of SystemInfo).Load(Of SystemInfoArray)( _
            File.OpenRead(filePath), Johan_Sebastian_Bach.GetEncoding(), "SystemInfo")(0)
    End Function
    Friend Shared Function CreateDefaultInstance() As SystemInfo
        ' Reads SystemInfo.ini relative to the current directory, the same way CreateInstance
        ' reads a given path.
        Return ElementArray(Of SystemInfo).Load(Of SystemInfoArray)( _
            File.OpenRead("SystemInfo.ini"), Johan_Sebastian_Bach.GetEncoding(), "SystemInfo")(0)
    End Function
    Public Function GetBytes() As Byte()
        ' Serialises with the encoding of the global instance rather than this one's.
        Return (New SystemInfoArray(Me)).GetBytes(SystemInfo.Global.TextFileEncoding)
    End Function
    Public Function Duplicate(ByVal newTag As String) As SystemInfo
        Dim ret As New SystemInfo(newTag)
        CopyTo(ret)
        Return ret
    End Function

    ''' <summary>
    ''' Setting names that SetData matches without regard to case.
    ''' </summary>
    Protected Const KeyFontName As String = "FontName"
    Protected Const KeyMsgFontName As String = "MsgFontName"
    Protected Const KeyScreenWidth As String = "ScreenWidth"
    Protected Const KeyScreenHeight As String = "ScreenHeight"
    Protected Const KeyTransparent As String = "Transparent"
    Protected Const KeyWindowBackground As String = "WindowBackground"
    Protected Const KeyTextColor As String = "TextColor"
    Protected Const KeyCursor As String = "Cursor"
    Protected Const KeyNextPage As String = "NextPage"
    Protected Const KeyDataFileExt As String = "DataFileExt"
    Private myFontName() As String
    Private myMsgFontName() As String
    Private myScreenSize As Size
    Private myTransparent As Color
    Private myWindowBackground As Color
    Private myTextColor As Color
    Private myCursor As Char
    Private myNextPage As Char
    Private myTextFileEncoding As Encoding
    Private myDataFileExt As String
    ''' <summary>
    ''' Loads SystemInfo and writes it back, as a single element when called from GetBytes.
    ''' </summary>
    Private Class SystemInfoArray
        Inherits ElementArray(Of SystemInfo)

        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal data As SystemInfo)
            MyBase.New(New SystemInfo() {data})
        End Sub
        Protected Overrides Function CreateElement(ByVal tagName As String) As SystemInfo
            Return New SystemInfo(tagName)
        End Function
    End Class
    Public Function GetFontNames() As String()
        Return Me.myFontName
    End Function
    Public Function GetMsgFontNames() As String()
        Return Me.myMsgFontName
    End Function
    Public ReadOnly Property ScreenSize() As Size
        Get
            Return Me.myScreenSize
        End Get
    End Property
    Public ReadOnly Property Transparent() As Color
        Get
            Return Me.myTransparent
        End Get
    End Property
    Public Property WindowBackground() As Color
        Get
            Return Me.myWindowBackground
        End Get
        Set(ByVal value As Color)
            Me.myWindowBackground = value
        End Set
    End Property
    Public Property TextColor() As Color
        Get
            Return Me.myTextColor
        End Get
        Set(ByVal value As Color)
            Me.myTextColor = value
        End Set
    End Property
    Public Property Cursor() As Char
        Get
            Return Me.myCursor
        End Get
        Set(ByVal value As Char)
            Me.myCursor = value
        End Set
    End Property
    Public Property NextPage() As Char
        Get
            Return Me.myNextPage
        End Get
        Set(ByVal value As Char)
            Me.myNextPage = value
        End Set
    End Property
    Public ReadOnly Property TextFileEncoding() As Encoding
        Get
            Return Me.myTextFileEncoding
        End Get
    End Property
    Public ReadOnly Property DataFileExt() As String
        Get
            Return Me.myDataFileExt
        End Get
    End Property


    ''' <summary>
    ''' The font name arrays are copied, so SetData on a duplicate leaves the source's names alone.
    ''' </summary>
    Protected Overrides Sub CopyTo(ByVal dest As Element)
        MyBase.CopyTo(dest)
        Dim d As SystemInfo = CType(dest, SystemInfo)
        d.myFontName = CType(Me.myFontName.Clone(), String())
        d.myMsgFontName = CType(Me.myMsgFontName.Clone(), String())
        ' The remaining fields are value types or, for the encoding, a shared reference, so
        ' assignment is enough.
        d.myScreenSize = Me.myScreenSize
        d.myTransparent = Me.myTransparent
        d.myWindowBackground = Me.myWindowBackground
        d.myTextColor = Me.myTextColor
        d.myCursor = Me.myCursor
        d.myNextPage = Me.myNextPage
        d.myTextFileEncoding = Me.myTextFileEncoding
        d.myDataFileExt = Me.myDataFileExt
        d = Nothing
    End Sub
    Public Overrides Sub SetData(ByVal name As String, ByVal value As ScriptValue)
        ' The base class keeps the raw value first; a typed field is then updated for six of the
        ' names.
        MyBase.SetData(name, value)
        If Util.CaseInsensitiveEquals(name, SystemInfo.KeyFontName) Then
            ' Only the first entry is replaced; the other entries in the array stay as they were.
            Me.myFontName(0) = value.AsString()
        ElseIf Util.CaseInsensitiveEquals(name, SystemInfo.KeyMsgFontName) Then
            Me.myMsgFontName(0) = value.AsString()
        ElseIf Util.CaseInsensitiveEquals(name, SystemInfo.KeyWindowBackground) Then
            ' The integer is read as 32-bit ARGB; &HFF0000FF, for example, is opaque blue.
            Me.myWindowBackground = Color.FromArgb(value.AsInt32())
        ElseIf Util.CaseInsensitiveEquals(name, SystemInfo.KeyTextColor) Then
            Me.myTextColor = Color.FromArgb(value.AsInt32())
        ElseIf Util.CaseInsensitiveEquals(name, SystemInfo.KeyCursor) Then
            ' The value is a UTF-16 code unit; 65 gives A.
            Me.myCursor = ChrW(value.AsInt32())
        ElseIf Util.CaseInsensitiveEquals(name, SystemInfo.KeyNextPage) Then
            Me.myNextPage = ChrW(value.AsInt32())
        End If
    End Sub
End Class

Friend Class UserDefinedElement
    Inherits Element

    Public Sub New(ByVal tagName As String)
        MyBase.New(tagName)
    End Sub
End Class
''' <summary>
''' Generic array for types defined only in data, plus a shared registry by type name that SaveGame
''' reads.
''' </summary>
Friend Class UserDefinedElementArray
    Inherits ElementArray(Of UserDefinedElement)

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal data As IList(Of UserDefinedElement))
        MyBase.New(data)
    End Sub
    Protected Overrides Function CreateElement(ByVal tagName As String) As UserDefinedElement
        Return New UserDefinedElement(tagName)
    End Function

    ''' <summary>
    ''' Shared across all instances; maps a type name to its loaded array.
    ''' </summary>
    Private Shared myUDEDic As New Dictionary(Of String, ElementArray(Of UserDefinedElement))
    Public Shared Sub SetData(ByVal typeName As String, ByVal obj As ElementArray(Of UserDefinedElement))
        ' Registering a name again replaces the earlier array.
        myUDEDic(typeName) = obj
    End Sub
    Public Shared Function GetData(ByVal typeName As String) As ElementArray(Of UserDefinedElement)
        ' Throws KeyNotFoundException for a name never registered.
        Return myUDEDic(typeName)
    End Function
End Class
