''' <summary>
''' One script file: its global variables, their initializers and its procedures. Parse reads
''' the text, handles what belongs to the module (procedure headers and ends, module-level Dim,
''' End If, labels, comments, line continuation) and hands every other statement to
''' ProcedureInfo.ParseStatement.
''' </summary>
Public Class ModuleInfo
    ''' <summary>
    ''' The kind of an open block, kept on the stack that ParseStatement receives.
    ''' </summary>
    Friend Enum BlockMode
        [If]
        [Do]
        DoWhile
        [For]
    End Enum

    Private myFilePath As String = String.Empty
    Private myGlobalVariables As New List(Of String)
    Private myGlobalInitializers As New List(Of ProcedureInfo)
    ''' <summary>Procedure names are case-sensitive.</summary>
    Private myProcedures As New Dictionary(Of String, ProcedureInfo)

    ''' <summary>
    ''' Longer operators come first so that they are matched before their prefixes.
    ''' </summary>
    Private Shared ReadOnly operatorTokens() As String = { _
        ">>=", "<<=", "<<", ">>", "<=", ">=", "<>", "*=", "/=", "%=", "+=", "-=", _
        "+", "-", "*", "/", "%", "=", "<", ">", "(", ")", ",", ":"}

    ''' <summary>
    ''' An empty module.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The path the module was parsed from; global names start with it.
    ''' </summary>
    Public ReadOnly Property FilePath() As String
        Get
            Return Me.myFilePath
        End Get
    End Property

    ''' <summary>
    ''' Full names of the globals (FilePath, separator, name), in declaration order.
    ''' </summary>
    Public Function GetGlobalVariables() As String()
        Return Me.myGlobalVariables.ToArray()
    End Function

    Friend Function GetGlobalInitializers() As ProcedureInfo()
        Return Me.myGlobalInitializers.ToArray()
    End Function

    Friend Function GetProcedures() As Dictionary(Of String, ProcedureInfo)
        Return Me.myProcedures
    End Function

    ''' <summary>
    ''' Gives, for each keyword, the index of its first token (compared ignoring case), or -1.
    ''' </summary>
    Friend Shared Function GetIndexes(ByVal tokens As List(Of String), ByVal ParamArray keywords() As String) As Integer()
        Dim indexes(keywords.Length - 1) As Integer

        For k As Integer = 0 To keywords.Length - 1
            indexes(k) = -1
            For j As Integer = 0 To tokens.Count - 1
                If Util.CaseInsensitiveEquals(tokens(j), keywords(k)) Then
                    indexes(k) = j
                    Exit For
                End If
            Next
        Next

        Return indexes
    End Function

    ''' <summary>
    ''' Reads and compiles a module. The stream is asked for by the full path of filePath.
    ''' </summary>
    Public Shared Function Parse(ByVal callback As GetStreamCallback, ByVal filePath As String, ByVal encoding As System.Text.Encoding) As ModuleInfo
        Dim m As New ModuleInfo()
        m.myFilePath = filePath

        ' 文字列リテラルは " と番号に置き換えられ、ここに集められる。
        Dim strs As New List(Of String)
        Dim lines As New List(Of List(Of String))
        Dim lineNumbers As New List(Of Integer)
        Dim lineNumber As Integer = 0

        Try
            Using reader As New System.IO.StreamReader(callback(System.IO.Path.GetFullPath(filePath)), encoding)
                Dim tokens As New List(Of String)
                Dim text As String = reader.ReadLine()

                While text IsNot Nothing
                    lineNumber += 1
                    Tokenize(text, tokens, strs)

                    ' A trailing " _" joins the next line to this statement.
                    If tokens.Count > 0 AndAlso tokens(tokens.Count - 1) = "_" Then
                        tokens.RemoveAt(tokens.Count - 1)
                    ElseIf tokens.Count > 0 Then
                        lines.Add(tokens)
                        lineNumbers.Add(lineNumber)
                        tokens = New List(Of String)
                    End If

                    text = reader.ReadLine()
                End While
            End Using

            ' Globals are declared first, so a procedure above a Dim still finds it.
            Dim inProcedure As Boolean = False
            For i As Integer = 0 To lines.Count - 1
                lineNumber = lineNumbers(i)
                If IsProcedureHeader(lines(i)) Then
                    inProcedure = True
                ElseIf IsEnd(lines(i), "Sub") OrElse IsEnd(lines(i), "Function") Then
                    inProcedure = False
                ElseIf Not inProcedure AndAlso Util.CaseInsensitiveEquals(lines(i)(0), "Dim") Then
                    m.myGlobalVariables.Add(filePath & System.IO.Path.DirectorySeparatorChar & lines(i)(1))
                End If
            Next

            Dim proc As ProcedureInfo = Nothing
            Dim mode As Stack(Of BlockMode) = Nothing
            Dim lblIf As Stack(Of String) = Nothing
            Dim lblDo As List(Of String) = Nothing
            Dim lblFor As List(Of String) = Nothing
            Dim varFor As List(Of String) = Nothing

            For i As Integer = 0 To lines.Count - 1
                Dim tokens As List(Of String) = lines(i)
                lineNumber = lineNumbers(i)

                If proc Is Nothing Then
                    If IsProcedureHeader(tokens) Then
                        ' Sub Name(a, ByVal b As T) or Function Name(...) As T
                        Dim args As New List(Of String)
                        If tokens.Count > 2 AndAlso tokens(2) = "(" Then
                            Dim first As Boolean = True
                            For j As Integer = 3 To tokens.Count - 1
                                If tokens(j) = ")" Then Exit For
                                If tokens(j) = "," Then
                                    first = True
                                ElseIf first AndAlso Not Util.CaseInsensitiveEquals(tokens(j), "ByVal") AndAlso Not Util.CaseInsensitiveEquals(tokens(j), "ByRef") Then
                                    args.Add(tokens(j))
                                    first = False
                                End If
                            Next
                        End If

                        proc = New ProcedureInfo(m, tokens(1), args.ToArray())
                        mode = New Stack(Of BlockMode)
                        lblIf = New Stack(Of String)
                        lblDo = New List(Of String)
                        lblFor = New List(Of String)
                        varFor = New List(Of String)
                    ElseIf Util.CaseInsensitiveEquals(tokens(0), "Dim") Then
                        ' Dim name = expression becomes the initializer !init<n>!.
                        If tokens.Count > 3 AndAlso tokens(2) = "=" Then
                            Dim init As New ProcedureInfo(m, "!" & "init" & m.myGlobalInitializers.Count & "!", New String() {})
                            init.ParseStatement(tokens.GetRange(1, tokens.Count - 1), New Stack(Of BlockMode), New Stack(Of String), _
                                New List(Of String), New List(Of String), New List(Of String))
                            init.ParseExpression(New List(Of String)(New String() {"Return"}), Nothing, Nothing)
                            init.RestoreStrings(strs)
                            m.myGlobalInitializers.Add(init)
                        End If
                    Else
                        Throw New Exception("構文エラー")
                    End If
                ElseIf IsEnd(tokens, "Sub") OrElse IsEnd(tokens, "Function") Then
                    ' The end returns an empty value like a bare Return.
                    proc.ParseExpression(New List(Of String)(New String() {"Return"}), lblDo, lblFor)
                    proc.RestoreStrings(strs)
                    m.myProcedures.Add(proc.Name, proc)
                    proc = Nothing
                ElseIf IsEnd(tokens, "If") Then
                    ' ParseStatement leaves Nothing under the labels of an If block; every label
                    ' above it is marked here.
                    If mode.Pop() <> BlockMode.If Then Throw New Exception("構文エラー")
                    Dim lbl As String = lblIf.Pop()
                    While lbl IsNot Nothing
                        proc.MarkLabel(lbl)
                        lbl = lblIf.Pop()
                    End While
                Else
                    ' A label is a name followed by a colon, optionally with a statement after it.
                    If tokens.Count > 1 AndAlso tokens(1) = ":" Then
                        proc.MarkLabel(tokens(0))
                        tokens.RemoveRange(0, 2)
                    End If

                    If tokens.Count > 0 Then
                        proc.ParseStatement(tokens, mode, lblIf, lblDo, lblFor, varFor)
                    End If
                End If
            Next

            If proc IsNot Nothing Then Throw New Exception(String.Format("{0} が閉じられていません。", proc.Name))
        Catch ex As Exception
            Throw New Exception(String.Format("{0}({1}): {2}", filePath, lineNumber, ex.Message), ex)
        End Try

        Return m
    End Function

    Private Shared Function IsProcedureHeader(ByVal tokens As List(Of String)) As Boolean
        Return Util.CaseInsensitiveEquals(tokens(0), "Sub") OrElse Util.CaseInsensitiveEquals(tokens(0), "Function")
    End Function

    Private Shared Function IsEnd(ByVal tokens As List(Of String), ByVal keyword As String) As Boolean
        Return tokens.Count > 1 AndAlso Util.CaseInsensitiveEquals(tokens(0), "End") AndAlso Util.CaseInsensitiveEquals(tokens(1), keyword)
    End Function

    ''' <summary>
    ''' Appends the tokens of one line. A string literal becomes a quote followed by its index in
    ''' strs; numbers (with "0x" hex) and names (dotted names stay one token) are kept as written.
    ''' </summary>
    Private Shared Sub Tokenize(ByVal text As String, ByVal tokens As List(Of String), ByVal strs As List(Of String))
        Dim i As Integer = 0

        While i < text.Length
            Dim c As Char = text(i)
            Dim start As Integer = i

            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "'"c Then
                ' コメントは行末まで。
                Exit While
            ElseIf c = """"c Then
                ' "" は文字列中の " を表す。
                Dim sb As New System.Text.StringBuilder()
                i += 1
                Do
                    If i >= text.Length Then Throw New Exception("文字列が閉じられていません。")
                    If text(i) = """"c Then
                        If i + 1 < text.Length AndAlso text(i + 1) = """"c Then
                            sb.Append(""""c)
                            i += 2
                        Else
                            i += 1
                            Exit Do
                        End If
                    Else
                        sb.Append(text(i))
                        i += 1
                    End If
                Loop
                tokens.Add("""" & strs.Count.ToString())
                strs.Add(sb.ToString())
            ElseIf Char.IsDigit(c) Then
                If c = "0"c AndAlso i + 1 < text.Length AndAlso text(i + 1) = "x"c Then
                    i += 2
                    While i < text.Length AndAlso Uri.IsHexDigit(text(i))
                        i += 1
                    End While
                Else
                    While i < text.Length AndAlso (Char.IsDigit(text(i)) OrElse text(i) = "."c)
                        i += 1
                    End While
                End If
                tokens.Add(text.Substring(start, i - start))
            ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                While i < text.Length AndAlso (Char.IsLetterOrDigit(text(i)) OrElse text(i) = "_"c OrElse text(i) = "."c)
                    i += 1
                End While
                tokens.Add(text.Substring(start, i - start))
            Else
                Dim op As String = Nothing
                For Each candidate As String In operatorTokens
                    If String.CompareOrdinal(text, i, candidate, 0, candidate.Length) = 0 Then
                        op = candidate
                        Exit For
                    End If
                Next
                If op Is Nothing Then Throw New Exception(String.Format("不正な文字 {0} があります。", c))
                tokens.Add(op)
                i += op.Length
            End If
        End While
    End Sub
End Class
