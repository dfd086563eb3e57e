''' <summary>
''' 関数の情報。
''' </summary>
Friend Class ProcedureInfo
    ''' <summary>
    ''' 所属するモジュール。
    ''' </summary>
    Private myModule As ModuleInfo = Nothing

    ''' <summary>
    ''' 関数の名前。
    ''' </summary>
    Private myName As String = Nothing

    ''' <summary>
    ''' 引数リスト。
    ''' </summary>
    Private myArgumentNames() As String = Nothing

    ''' <summary>
    ''' ラベルの辞書。
    ''' </summary>
    Private myLabels As Dictionary(Of String, Integer) = CollectionUtil.CreateCaseInsensitiveDictionary(Of Integer)(16)

    ''' <summary>
    ''' ローカル データ名のリスト。
    ''' </summary>
    Private myLocalDataNames As New List(Of String)

    ''' <summary>
    ''' 関数を構成する命令の配列。
    ''' </summary>
    Private myLines As New List(Of ScriptCommand)(128)
    ''' <summary>
    ''' Returns the live list itself, so anything a caller adds or replaces here shifts the
    ''' positions that labels and RestoreStrings rely on.
    ''' </summary>
    Friend ReadOnly Property Lines() As List(Of ScriptCommand)
        Get
            Return Me.myLines
        End Get
    End Property

    Private myInnerLabelCount As Integer = 0

    ''' <summary>演算子の定義。</summary>
    Private Shared operators As List(Of Dictionary(Of String, String)) = Nothing

    ''' <summary>
    ''' インスタンスを初期化します。
    ''' </summary>
    ''' <param name="space">追加先。</param>
    ''' <param name="name">関数の名前。</param>
    ''' <param name="args">引数の配列。</param>
    Public Sub New(ByVal space As ModuleInfo, ByVal name As String, ByVal args() As String)
        ' The argument array is kept as given. An argument's offset is its index in this array,
        ' and EmitLoad and EmitStore read its Length whenever a name is not a local.
        Me.myModule = space
        Me.myName = name
        Me.myArgumentNames = args
    End Sub

    ''' <summary>
    ''' 命令の引数に文字列と数値を復元し、ジャンプ先を確定します。
    ''' </summary>
    ''' <param name="strs">文字列の配列。</param>
    Public Sub RestoreStrings(ByVal strs As List(Of String))
        ' First pass: arguments still hold the text the emitters stored. Text beginning with a
        ' double quote is a string-table reference whose digits after the quote index strs, so a
        ' quote followed by 3 becomes strs(3).
        Dim i As Integer = 0

        While i < Me.myLines.Count
            Dim cmd As ScriptCommand = Me.myLines(i)
            Dim text As String = CStr(cmd.Argument1)

            If text IsNot Nothing AndAlso text.Length > 0 Then
                If text(0) = """"c Then
                    cmd.Argument1 = strs(Util.ParseInt32(text.Substring(1)))
                ElseIf cmd.Opcode = Opcodes.LDI AndAlso Char.IsDigit(text(0)) Then
                    ' Only LDI texts starting with a digit are numeric; texts such as "0x1"
                    ' emitted by this class take this path too. When the very next command is NEG
                    ' the sign is folded in, so LDI "5" followed by NEG becomes a single LDI
                    ' holding -5.
                    If Me.myLines(i + 1).Opcode <> Opcodes.NEG Then
                        ' A text without a dot becomes an Integer and one with a dot a Double; the
                        ' second pass relies on that type to decide whether a bit operation may
                        ' take the immediate.
                        If Not text.Contains(".") Then
                            cmd.Argument1 = Util.ParseInt32(text)
                        Else
                            cmd.Argument1 = Util.ParseDouble(text)
                        End If
                    Else
                        ' 直後の符号反転は即値に含める。
                        Dim negated As String = "-" & text

                        If Not text.Contains(".") Then
                            cmd.Argument1 = Util.ParseInt32(negated)
                        Else
                            cmd.Argument1 = Util.ParseDouble(negated)
                        End If

                        ' The NEG slot is overwritten with a default command rather than removed,
                        ' so every later command keeps its index and the positions stored in
                        ' myLabels stay valid.
                        Me.myLines(i + 1) = New ScriptCommand()
                    End If
                End If
            End If

            i += 1
        End While

        ' 直前のロード命令を演算命令にまとめる。
        i = 1

        ' Second pass: a load directly followed by a binary operator becomes one fused command.
        ' The fused opcode is the operator's value plus 1 for a local, 2 for an argument, 3 for a
        ' global and 4 for an immediate, so the Opcodes enum must list each of these operators
        ' followed by its four fused forms in that order; ADD preceded by LDL becomes the opcode
        ' one past ADD, carrying the local's offset.
        While i < Me.myLines.Count
            Dim previous As ScriptCommand = Me.myLines(i - 1)
            Dim current As ScriptCommand = Me.myLines(i)
            ' Captured as Integer so the fixed offsets can be added before casting back to
            ' Opcodes.
            Dim opcodeValue As Integer = current.Opcode

            ' A jump that lands on this line skips the load before it, so the two stay apart.
            Select Case If(Me.myLabels.ContainsValue(i), Opcodes.NOP, current.Opcode)
                Case Opcodes.ADD, Opcodes.SUB, Opcodes.MUL, Opcodes.DIV, Opcodes.[REM], Opcodes.SAL, Opcodes.SAR, _
                     Opcodes.EQ, Opcodes.NE, Opcodes.LT, Opcodes.GT, Opcodes.LE, Opcodes.GE
                    Select Case previous.Opcode
                        Case Opcodes.LDL
                            Me.myLines(i) = New ScriptCommand(CType(opcodeValue + 1, Opcodes), previous.Argument1)
                            ' The consumed load is replaced by a default command in place, keeping
                            ' indices intact for labels and for the third pass.
                            Me.myLines(i - 1) = New ScriptCommand()
                        Case Opcodes.LDA
                            Me.myLines(i) = New ScriptCommand(CType(opcodeValue + 2, Opcodes), previous.Argument1)
                            Me.myLines(i - 1) = New ScriptCommand()
                        Case Opcodes.LDG
                            Me.myLines(i) = New ScriptCommand(CType(opcodeValue + 3, Opcodes), previous.Argument1)
                            Me.myLines(i - 1) = New ScriptCommand()
                        Case Opcodes.LDI
                            ' For arithmetic and comparison operators the immediate goes into
                            ' Argument2 with Argument1 left Nothing, the same layout the third
                            ' pass gives to standalone LDI commands.
                            Me.myLines(i) = New ScriptCommand(CType(opcodeValue + 4, Opcodes), Nothing, previous.Argument1)
                            Me.myLines(i - 1) = New ScriptCommand()
                    End Select
                ' Bit operations fuse the same way, except that an immediate stays in Argument1.
                Case Opcodes.[AND], Opcodes.[OR], Opcodes.[XOR]
                    Select Case previous.Opcode
                        Case Opcodes.LDL
                            Me.myLines(i) = New ScriptCommand(CType(opcodeValue + 1, Opcodes), previous.Argument1)
                            Me.myLines(i - 1) = New ScriptCommand()
                        Case Opcodes.LDA
                            Me.myLines(i) = New ScriptCommand(CType(opcodeValue + 2, Opcodes), previous.Argument1)
                            Me.myLines(i - 1) = New ScriptCommand()
                        Case Opcodes.LDG
                            Me.myLines(i) = New ScriptCommand(CType(opcodeValue + 3, Opcodes), previous.Argument1)
                            Me.myLines(i - 1) = New ScriptCommand()
                        Case Opcodes.LDI
                            ' Only an Integer immediate may fuse. A Double from a dotted literal,
                            ' a restored string, or a name text left by EmitLoad makes the restore
                            ' throw.
                            If TypeOf previous.Argument1 Is Integer Then
                                Me.myLines(i) = New ScriptCommand(CType(opcodeValue + 4, Opcodes), previous.Argument1)
                                Me.myLines(i - 1) = New ScriptCommand()
                            Else
                                Throw New Exception("ビット演算が整数以外に適用されています。")
                            End If
                    End Select
            End Select

            i += 1
        End While

        ' ジャンプ先のラベルを命令の位置に置き換える。
        For j As Integer = 0 To Me.myLines.Count - 1
            ' Third pass, which must follow the second: jumps still carry label names and become
            ' command indices, and each remaining LDI moves its value into Argument2. Running it
            ' earlier would hide the LDI values that fusion reads from Argument1.
            Select Case Me.myLines(j).Opcode
                Case Opcodes.JMP, Opcodes.JZ, Opcodes.JNZ
                    ' GetLabelIndex yields -1 both for an unknown name and for a label that was
                    ' declared but never marked.
                    Me.myLines(j).Argument1 = GetLabelIndex(CStr(Me.myLines(j).Argument1))
                Case Opcodes.LDI
                    Me.myLines(j).Argument2 = Me.myLines(j).Argument1
                    Me.myLines(j).Argument1 = Nothing
            End Select
        Next
    End Sub

    ''' <summary>
    ''' 所属するモジュールを取得します。
    ''' </summary>
    Public ReadOnly Property [Module]() As ModuleInfo
        Get
            Return Me.myModule
        End Get
    End Property

    ''' <summary>
    ''' 関数の名前を取得します。
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return Me.myName
        End Get
    End Property

    ''' <summary>
    ''' 引数の名前の配列を取得します。
    ''' </summary>
    ''' <returns>引数の名前の配列。</returns>
    Public Function GetArgumentNames() As String()
        ' Returns the stored array itself, whereas GetLocalDataNames builds a fresh copy on each
        ' call.
        Return Me.myArgumentNames
    End Function

''' <summary>
''' 内部ラベルを定義します。
''' </summary>
''' <param name="mark">位置を設定するならば <see cref="True"/>、そうでなければ <see cref="False"/> を渡します。</param>
''' <returns>生成された内部ラベル。</returns>
    Public Function DefineLabel(ByVal mark As Boolean) As String
        ' Generated names start with "@"; the label dictionary ignores case, and the counter goes
        ' up whether or not the label is marked.
        Dim label As String = "@" & Me.myInnerLabelCount.ToString()

        Me.myInnerLabelCount += 1

        ' Marking records myLines.Count, which is the index the next emitted command will receive:
        ' with five commands already emitted, the label points at index 5. Unmarked labels hold -1
        ' until MarkLabel sets them.
        If mark Then
            ' 次に発行される命令が位置となる。
            Me.myLabels.Add(label, Me.myLines.Count)
        Else
            ' 位置は後に設定される。
            Me.myLabels.Add(label, -1)
        End If

        Return label
    End Function

''' <summary>
''' ラベルを定義します。
''' </summary>
''' <param name="name">ラベルの名前。</param>
''' <param name="mark">ラベルの位置を設定するならば <see cref="True"/>、そうでなければ <see cref="False"/> を渡します。</param>
    Public Sub DefineLabel(ByVal name As String, ByVal mark As Boolean)
        ' A name that already exists is left untouched. A second definition therefore neither
        ' moves a marked label nor marks a pending one; MarkLabel is the way to set its position
        ' later.
        If Not Me.myLabels.ContainsKey(name) Then
            If mark Then
                ' 次に発行される命令が位置となる。
                Me.myLabels.Add(name, Me.myLines.Count)
            Else
                ' 位置は後に設定される。
                Me.myLabels.Add(name, -1)
            End If
        End If
    End Sub

''' <summary>
''' ラベルの位置を定義します。
''' </summary>
''' <param name="name">
    ''' 位置を設定するラベルの名前。
    ''' </param>
    Public Sub MarkLabel(ByVal name As String)
        ' The indexer adds the name when it is missing and overwrites it otherwise. Marking
        ' therefore also works for labels never defined, and moving a label simply replaces its
        ' position.
        Me.myLabels(name) = Me.myLines.Count
    End Sub

''' <summary>
''' ローカルを定義します。
''' </summary>
''' <param name="name">定義するローカルの名前。</param>
    Public Sub DeclareLocal(ByVal name As String)
        ' A local's offset is its position in this list. Duplicates are skipped, so an offset
        ' never changes once given, and nothing here removes a local.
        If Not Me.myLocalDataNames.Contains(name) Then
            Me.myLocalDataNames.Add(name)
        End If
    End Sub

''' <summary>
''' この関数で定義されているローカル データの名前を取得します。
''' </summary>
''' <returns>この関数で定義されているローカル データの名前の配列。</returns>
    Public Function GetLocalDataNames() As String()
        ' ToArray hands the caller a copy, so changing it does not affect the declared locals.
        Return Me.myLocalDataNames.ToArray()
    End Function

''' <summary>
''' コマンド呼び出し命令を生成します。
''' </summary>
''' <param name="commandName">呼び出すコマンドの名前。</param>
''' <param name="argumentCount">指定する引数の数。</param>
    Public Sub EmitCall(ByVal commandName As String, ByVal argumentCount As Integer)
        ' The command name goes in the first argument and the number of pushed values in the
        ' second; a call with two arguments gets 2.
        Me.myLines.Add(New ScriptCommand(Opcodes.CALL, commandName, argumentCount))
    End Sub

''' <summary>
''' ロード命令を生成します。
''' </summary>
''' <param name="argument">引数もしくは値。</param>
    Public Sub EmitLoad(ByVal argument As String)
        ' A leading quote or digit marks a literal, which is stored as text for RestoreStrings to
        ' resolve. The argument must be non-empty, because its first character is read. Other
        ' names are matched case-insensitively, first against locals, then arguments, then
        ' globals, so a local hides an argument or global with the same name.
        If argument(0) = """"c OrElse Char.IsDigit(argument(0)) Then
            Me.myLines.Add(New ScriptCommand(Opcodes.LDI, argument))
        Else
            ' ローカル データとして存在するならそのオフセットを取得する。
            For j As Integer = 0 To Me.myLocalDataNames.Count - 1
                If Util.CaseInsensitiveEquals(Me.myLocalDataNames(j), argument) Then
                    Me.myLines.Add(New ScriptCommand(Opcodes.LDL, j))
                    Return
                End If
            Next

            ' 仮引数ならそのオフセットを取得する。
            For j As Integer = 0 To Me.myArgumentNames.Length - 1
                If Util.CaseInsensitiveEquals(Me.myArgumentNames(j), argument) Then
                    Me.myLines.Add(New ScriptCommand(Opcodes.LDA, j))
                    Return
                End If
            Next

            ' グローバル変数ならばフル ネームを作成し、そのオフセットを取得する。
            Dim fullName As String = Me.myModule.FilePath & System.IO.Path.DirectorySeparatorChar & argument
            ' A global is matched by its full name, built from the module's FilePath, the
            ' directory separator and the name. Its index in that array is the LDG offset. An
            ' unmatched name falls through to an LDI whose text RestoreStrings keeps as a String,
            ' since it starts with neither a quote nor a digit.
            Dim globalVariables() As String = Me.myModule.GetGlobalVariables()

            For j As Integer = 0 To globalVariables.Length - 1
                If Util.CaseInsensitiveEquals(globalVariables(j), fullName) Then
                    Me.myLines.Add(New ScriptCommand(Opcodes.LDG, j))
                    Return
                End If
            Next

            ' ローカル データでも引数でも変数でもないのならそのまま命令を生成する。
            Me.myLines.Add(New ScriptCommand(Opcodes.LDI, argument))
        End If
    End Sub

''' <summary>
''' ストア命令を生成します。
''' </summary>
''' <param name="argument">保存先を表す名前。</param>
    Public Sub EmitStore(ByVal argument As String)
        ' ローカル データとして存在するならそのオフセットを取得する。
        For j As Integer = 0 To Me.myLocalDataNames.Count - 1
            ' Lookup order mirrors EmitLoad, locals before arguments before globals, with the same
            ' case-insensitive match.
            If Util.CaseInsensitiveEquals(Me.myLocalDataNames(j), argument) Then
                Me.myLines.Add(New ScriptCommand(Opcodes.STL, j))
                Return
            End If
        Next

        ' 仮引数ならそのオフセットを取得する。
        For j As Integer = 0 To Me.myArgumentNames.Length - 1
            If Util.CaseInsensitiveEquals(Me.myArgumentNames(j), argument) Then
                Me.myLines.Add(New ScriptCommand(Opcodes.STA, j))
                Return
            End If
        Next

        ' グローバル変数ならばフル ネームを作成し、そのオフセットを取得する。
        Dim fullName As String = Me.myModule.FilePath & System.IO.Path.DirectorySeparatorChar & argument
        ' Globals are matched by the same FilePath-based full name as in EmitLoad.
        Dim globalVariables() As String = Me.myModule.GetGlobalVariables()

        For j As Integer = 0 To globalVariables.Length - 1
            If Util.CaseInsensitiveEquals(globalVariables(j), fullName) Then
                Me.myLines.Add(New ScriptCommand(Opcodes.STG, j))
                Return
            End If
        Next

        ' Unlike EmitLoad there is no immediate fallback: storing to an unknown name throws.
        Throw New Exception(String.Format("{0} は変数として宣言されていません。", argument))
    End Sub

''' <summary>
''' 命令を生成します。
''' </summary>
''' <param name="opcode">発行する命令のコード。</param>
''' <param name="argument">発行する命令の引数。</param>
    Public Sub Emit(ByVal opcode As Opcodes, ByVal argument As Object)
        ' The argument is stored unchanged as Argument1; label names passed with jump opcodes stay
        ' names until RestoreStrings replaces them.
        Me.myLines.Add(New ScriptCommand(opcode, argument))
    End Sub

''' <summary>
''' 命令を生成します。
''' </summary>
''' <param name="opcode">発行する命令のコード。</param>
    Public Sub Emit(ByVal opcode As Opcodes)
        Me.myLines.Add(New ScriptCommand(opcode))
    End Sub

''' <summary>
''' ラベルが参照する命令の位置を取得します。
''' </summary>
''' <param name="name">位置が設定されているラベルの名前。</param>
''' <returns>ラベルが参照している命令の位置。ラベルが存在しないか命令が発行されていない場合は -1 を返します。</returns>
    Public Function GetLabelIndex(ByVal name As String) As Integer
        Dim index As Integer = -1
        ' TryGetValue sets index to 0 when the name is missing, so -1 has to be reassigned to keep
        ' the documented result.
        If Not Me.myLabels.TryGetValue(name, index) Then index = -1
        Return index
    End Function

''' <summary>
''' 指定した位置にある命令を取得します。
''' </summary>
''' <param name="index">命令の位置。</param>
''' <returns>指定した位置にある命令。</returns>
    Public Function GetCommand(ByVal index As Integer) As ScriptCommand
        ' An index outside the emitted commands throws, as List indexing does.
        Return Me.myLines(index)
    End Function

    ''' <summary>
    ''' 関数コマンドを評価します。
    ''' </summary>
    ''' <param name="tokens">コマンドのトークン。</param>
    Public Sub ParseFunc(ByVal tokens As List(Of String))
        ' The tokens are the prefix form built by OpToFunc, such as ADD ( b , a ) for a + b.
        ' Scanning from the right loads the last argument of a call first, so a + b emits the load
        ' of a, then the load of b, then ADD. Each handled call collapses to a single Nothing
        ' token, which marks a value already pushed.
        Dim andAlsoEnds As New Stack(Of String)
        Dim i As Integer = tokens.Count - 1

        ' Pending end labels for nested AndAlso and OrElse. Each &2 or |2 pushes one and the
        ' matching &1 or |1 pops it; the left operand's marker sits to the right and is reached
        ' first, so the pairs match.
        Dim orElseEnds As New Stack(Of String)

        While i >= 0
            ' Work starts at a "(". The token after it, the first argument, is loaded unless the
            ' call has no arguments or that argument is already on the stack. The token before it
            ' is the name being called.
            If tokens(i) = "(" Then
                ' ( が見つかった場合は直前のインデックスを保持する。
                If tokens(i + 1) IsNot Nothing AndAlso tokens(i + 1) <> ")" Then
                    EmitLoad(tokens(i + 1))
                    tokens(i + 1) = Nothing
                End If
                Dim opIndex As Integer = i - 1

                ' 中身があれば引数を処理し、 ) が見つかったらコマンドを実行する。
                ' 対応する ) が見つからない場合は例外となる。
                While i < tokens.Count
                    ' On the matching ")" the whole call, from its name through ")", is replaced
                    ' by one Nothing; for f ( x , y ) that range holds 6 tokens.
                    If tokens(i) = ")" Then
                        Dim args As List(Of String) = tokens.GetRange(opIndex, i - opIndex + 1)
                        tokens.RemoveRange(opIndex, args.Count)
                        tokens.Insert(opIndex, Nothing)

                        ' For ST the target was the first argument, so it was the last thing
                        ' loaded. That load is rewritten into the matching store, and the value
                        ' pushed earlier is what gets stored. A target that did not become a
                        ' local, argument or global load throws.
                        If Util.CaseInsensitiveEquals(args(0), "ST") Then
                            Dim index As Integer = CInt(myLines(myLines.Count - 1).Argument1)

                            Select Case myLines(myLines.Count - 1).Opcode
                                Case Opcodes.LDL
                                    myLines(myLines.Count - 1) = New ScriptCommand(Opcodes.STL, index)
                                Case Opcodes.LDA
                                    myLines(myLines.Count - 1) = New ScriptCommand(Opcodes.STA, index)
                                Case Opcodes.LDG
                                    myLines(myLines.Count - 1) = New ScriptCommand(Opcodes.STG, index)
                                Case Else
                                    Throw New Exception("変数以外への代入はできません。")
                            End Select
                        Else
                            ' &2 follows the left operand of AndAlso. A nonzero left value jumps
                            ' on to the right operand's code. Otherwise 0x0 is loaded and control
                            ' jumps to the shared end, skipping the right operand. &1 follows the
                            ' right operand and marks that end, and the outer && emits nothing.
                            If args(0) = "&2" Then
                                Dim lblNext As String = DefineLabel(False)
                                andAlsoEnds.Push(DefineLabel(False))

                                Emit(Opcodes.JNZ, lblNext)
                                Emit(Opcodes.LDI, "0x0")
                                Emit(Opcodes.JMP, andAlsoEnds.Peek())
                                MarkLabel(lblNext)
                            ElseIf args(0) = "&1" Then
                                MarkLabel(andAlsoEnds.Pop())
                            ElseIf args(0) = "&&" Then
                            ElseIf args(0) = "|2" Then
                                ' |2 mirrors &2 for OrElse: a zero left value goes on to the right
                                ' operand, and any other value loads 0xFFFFFFFF and jumps to the
                                ' end.
                                Dim lblNext As String = DefineLabel(False)
                                orElseEnds.Push(DefineLabel(False))

                                Emit(Opcodes.JZ, lblNext)
                                Emit(Opcodes.LDI, "0xFFFFFFFF")
                                Emit(Opcodes.JMP, orElseEnds.Peek())
                                MarkLabel(lblNext)
                            ElseIf args(0) = "|1" Then
                                MarkLabel(orElseEnds.Pop())
                            ElseIf args(0) = "||" Then
                            ElseIf [Enum].IsDefined(GetType(Opcodes), args(0)) Then
                                ' Enum.IsDefined matches opcode names case-sensitively. A name
                                ' spelled exactly like an opcode, such as ADD, emits that opcode,
                                ' and any other name becomes a CALL.
                                Emit(CType([Enum].Parse(GetType(Opcodes), args(0)), Opcodes))
                            Else
                                ' The range holds the name, "(", one token per argument with
                                ' commas between them, and ")", so Count \ 2 - 1 is the argument
                                ' count: f ( ) gives 3 \ 2 - 1 = 0, f ( x ) gives 1, and f ( x , y
                                ' ) gives 2.
                                EmitCall(args(0), (args.Count \ 2) - 1)
                            End If
                        End If

                        ' opIndex から閉じ括弧までの調査が済んだため i を次のトークンに設定する。
                        i = opIndex
                        ' i returns to opIndex, and the outer decrement moves the scan to the
                        ' token before the call's name.
                        Exit While
                    End If

                    i += 1
                    ' Running off the end means the "(" had no matching ")".
                    If i = tokens.Count Then Throw New Exception("内部コンパイラ エラー 0x01 が発生しました。")
                End While
            ElseIf tokens(i) = "," AndAlso tokens(i + 1) IsNot Nothing Then
                ' , が見つかった場合は次のインデックスの値を即値としてロードする。
                EmitLoad(tokens(i + 1))
                ' After a "," the next token is the following argument. It is loaded and blanked
                ' so the "(" branch will not load it again.
                tokens(i + 1) = Nothing
            End If

            i -= 1
        End While

        ' What remains is either a lone Nothing after a full collapse, or a single operand that
        ' had no call around it, as in Return x; such an operand is loaded here.
        If tokens.Count > 0 AndAlso tokens(0) IsNot Nothing Then
            EmitLoad(tokens(0))
            tokens(0) = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Operator tables are kept in precedence order, highest first. Each table's String.Empty entry
    ''' is an arity marker: one space means unary, handled by Op1ToFunc, and two spaces mean binary,
    ''' handled by Op2ToFunc. OpToFunc treats the last table, assignment, separately. Because every
    ''' table has that key, IsOperator(String.Empty) returns True.
    ''' </summary>
    Shared Sub New()
        operators = New List(Of Dictionary(Of String, String))()

        Dim op As Dictionary(Of String, String) = Nothing

        ' 単項算術演算子
        op = New Dictionary(Of String, String)()
        op.Add(String.Empty, " ")
        ' Unary minus shares "-" with the additive table. This table runs first, but Op1ToFunc
        ' only converts a "-" at the start, after "(" or ",", or after another operator, so a - b
        ' still reaches SUB.
        op.Add("-", "NEG")                            ' 符号を反転する。
        operators.Add(op)

        ' 2項算術演算子
        op = New Dictionary(Of String, String)()
        op.Add(String.Empty, "  ")
        op.Add("*", "MUL")
        op.Add("/", "DIV")
        op.Add("%", "REM")
        operators.Add(op)
        op = New Dictionary(Of String, String)()
        op.Add(String.Empty, "  ")
        op.Add("+", "ADD")
        op.Add("-", "SUB")
        operators.Add(op)
        op = New Dictionary(Of String, String)()
        op.Add(String.Empty, "  ")
        op.Add("<<", "SAL")
        op.Add(">>", "SAR")
        operators.Add(op)

        ' 比較演算子
        op = New Dictionary(Of String, String)()
        op.Add(String.Empty, "  ")
        op.Add("=", "EQ")
        op.Add("<>", "NE")
        op.Add("<", "LT")
        op.Add(">", "GT")
        op.Add("<=", "LE")
        op.Add(">=", "GE")
        operators.Add(op)

        ' 論理否定
        op = New Dictionary(Of String, String)()
        op.Add(String.Empty, " ")
        ' Not comes after the comparisons, so in a condition Not a = b becomes NOT applied to the
        ' already converted EQ ( b , a ) call.
        op.Add("Not", "NOT")
        operators.Add(op)

        ' 論理積
        op = New Dictionary(Of String, String)()
        op.Add(String.Empty, "  ")
        op.Add("And", "AND")            ' 論理積
        ' The mapped name is not used for AndAlso: Op2ToFunc recognises the token itself and
        ' builds the short-circuit form.
        op.Add("AndAlso", "AND")        ' 短絡論理積
        operators.Add(op)

        ' 論理和
        op = New Dictionary(Of String, String)()
        op.Add(String.Empty, "  ")
        op.Add("Or", "OR")          ' 論理和
        ' Likewise, OrElse gets the short-circuit form rather than OR.
        op.Add("OrElse", "OR")      ' 短絡論理和
        operators.Add(op)

        ' 排他的論理和
        op = New Dictionary(Of String, String)()
        op.Add(String.Empty, "  ")
        op.Add("Xor", "XOR")
        operators.Add(op)

        ' 単項代入演算子
        op = New Dictionary(Of String, String)()
        op.Add(String.Empty, "  ")
        ' "=" also appears among the comparisons; in statement context Op2ToFunc hides the first
        ' top-level "=" from that table so that it arrives here. Every entry maps to ST, and
        ' OpToFunc picks the arithmetic for a compound form from its first character.
        op.Add("=", "ST")
        op.Add("*=", "ST")
        op.Add("/=", "ST")
        op.Add("%=", "ST")
        op.Add("+=", "ST")
        op.Add("-=", "ST")
        op.Add(">>=", "ST")
        op.Add("<<=", "ST")
        operators.Add(op)
    End Sub

    ''' <summary>
    ''' 文字列が演算子かどうかを判断します。
    ''' </summary>
    Public Shared Function IsOperator(ByVal token As String) As Boolean
        ' A linear scan over all tables. Keys compare case-sensitively, so "And" is an operator
        ' but "and" is not.
        For Each op As Dictionary(Of String, String) In operators
            If op.ContainsKey(token) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' 演算子の右オペランドを一部に含むトークンの配列を取得します。
    ''' </summary>
    ''' <param name="tokens">トークンの配列。</param>
    ''' <param name="opIndex">演算子の位置。</param>
    ''' <returns>必要とされたトークンの配列。</returns>
    Private Shared Function GetRightOperand(ByVal tokens As List(Of String), ByVal opIndex As Integer) As List(Of String)
        ' The right operand is either one token, a parenthesised group up to its matching ")", or
        ' a name directly followed by "(" together with that call. For - f ( x ) + 1 with the
        ' operator at 0, idx reaches 4 and tokens 1 to 4, f ( x ), are returned. Without a
        ' matching ")", idx ends at tokens.Count and GetRange throws.
        Dim idx As Integer = opIndex + 1

        If idx <= tokens.Count - 1 Then
            ' 直後が開き丸括弧ならばそのネストが閉じられるまでをひとまとめとする。
            Dim depth As Integer = 0

            If tokens(idx) = "(" Then
                idx += 1
                depth = 1
            ElseIf idx < tokens.Count - 1 AndAlso tokens(idx + 1) = "(" Then
                idx += 2
                depth = 1
            End If

            If depth > 0 Then
                While idx < tokens.Count
                    If tokens(idx) = ")" Then
                        depth -= 1
                        If depth = 0 Then
                            Exit While
                        End If
                    ElseIf tokens(idx) = "(" Then
                        depth += 1
                    End If

                    idx += 1
                End While
            End If
        Else
            ' An operator as the last token has no right operand.
            Throw New Exception("右オペランドがありません。")
        End If

        Return tokens.GetRange(opIndex + 1, idx - opIndex)
    End Function

    ''' <summary>
    ''' 演算子の左オペランドを一部に含むトークンの配列を取得します。
    ''' </summary>
    ''' <param name="tokens">トークンの配列。</param>
    ''' <param name="opIndex">演算子の位置。</param>
    ''' <returns>必要とされたトークンの配列。</returns>
    Private Shared Function GetLeftOperand(ByVal tokens As List(Of String), ByVal opIndex As Integer) As List(Of String)
        ' The mirror image of GetRightOperand. It takes one token, or a group running back from
        ' the ")" just before the operator to its "(". The call name in front of that "(" is
        ' included when that token is not "(", ",", or an operator. For f ( x ) * 2 with the
        ' operator at 4, tokens 0 to 3 are returned.
        Dim idx As Integer = opIndex - 1

        If idx >= 0 Then
            ' 直前が閉じ丸括弧ならばそのネストが開かれるまでをひとまとめとする。
            If tokens(idx) = ")" Then
                Dim depth As Integer = 1

                idx -= 1

                While idx >= 0
                    If tokens(idx) = "(" Then
                        depth -= 1
                        If depth = 0 Then
                            Exit While
                        End If
                    ElseIf tokens(idx) = ")" Then
                        depth += 1
                    End If

                    idx -= 1
                End While

                ' 関数コマンドならそのコマンド名を含める。
                If idx > 0 AndAlso tokens(idx - 1) <> "(" AndAlso tokens(idx - 1) <> "," AndAlso Not IsOperator(tokens(idx - 1)) Then
                    ' Including the name keeps a call produced by an earlier pass, such as MUL ( c
                    ' , b ), whole as one operand.
                    idx -= 1
                End If
            End If
        Else
            ' An operator in first position has no left operand.
            Throw New Exception("左オペランドがありません。")
        End If

        Return tokens.GetRange(idx, opIndex - idx)
    End Function


    ''' <summary>
    ''' トークン内で見つかった単項演算子の全てを関数コマンド形式に変換します。
    ''' </summary>
    ''' <param name="tokens">変換するトークンの配列。</param>
    ''' <param name="op">演算子と関数コマンドの名前を対応させる辞書。</param>
    Private Shared Sub Op1ToFunc(ByVal tokens As List(Of String), ByVal op As Dictionary(Of String, String))
        ' Rewrites each unary operator as a call: a * - b becomes a * NEG ( b ). After each
        ' rewrite the scan restarts because positions have shifted. The mapped name differs from
        ' the operator key, so the same spot is not converted twice.
        Dim i As Integer = 0

        While i < tokens.Count
            If op.ContainsKey(tokens(i)) Then
                ' 単項演算子として扱える位置にある場合。
                If i = 0 OrElse tokens(i - 1) = "," OrElse tokens(i - 1) = "(" OrElse IsOperator(tokens(i - 1)) Then
                    ' 右オペランドを関数コマンドのパラメーターとする。
                    Dim rightOperand As List(Of String) = GetRightOperand(tokens, i)
                    ' The original length is kept before any outer parentheses are stripped, so
                    ' the removal below covers the whole span in the list.
                    Dim rightOperandLength As Integer = rightOperand.Count

                    ' A group's own parentheses are dropped because the call adds its own pair, so
                    ' - ( a ) gives NEG ( a ) rather than NEG ( ( a ) ).
                    If rightOperand(0) = "(" Then
                        rightOperand.RemoveAt(rightOperand.Count - 1)
                        rightOperand.RemoveAt(0)
                    End If

                    Dim newTokens As New List(Of String)(rightOperand.Count + 3)

                    newTokens.Add(op(tokens(i)))
                    newTokens.Add("(")
                    newTokens.AddRange(rightOperand)
                    newTokens.Add(")")

                    tokens.RemoveRange(i, rightOperandLength + 1)
                    tokens.InsertRange(i, newTokens)
                    i = 0
                End If
            End If

            i += 1
        End While
    End Sub

    ''' <summary>
    ''' トークン内で見つかった二項演算子の全てを関数コマンド形式に変換します。
    ''' </summary>
    ''' <param name="tokens">変換するトークンの配列。</param>
    ''' <param name="cond">
    ''' この関数がトークンを条件として処理するならば <see cref="True"/>、
    ''' トークンの実行時の値を計算するならば <see cref="False"/> を渡します。
    ''' </param>
    ''' <param name="op">演算子と関数コマンドの名前を対応させる辞書。</param>
    ''' <remarks>
    ''' <paramref name="cond"/> が <see cref="True"/> の場合は比較演算子を処理します。
    ''' <paramref name="cond"/> が <see cref="False"/> の場合は代入演算子を処理します。
    ''' </remarks>
    Private Shared Sub Op2ToFunc(ByVal cond As Boolean, ByVal tokens As List(Of String), ByVal op As Dictionary(Of String, String))
        ' Only the comparison table contains "<>". In statement context the first "=" outside
        ' parentheses is renamed ":=" so that this pass leaves it as the assignment: x = a = b
        ' becomes x := EQ ( b , a ), and then x = EQ ( b , a ) again at the end. In conditions
        ' every "=" is a comparison.
        If Not cond AndAlso op.ContainsKey("<>") Then
            ' 代入の場合は曖昧な比較演算子 = を := に置き換える。
            Dim depth As Integer = 0

            For j As Integer = 0 To tokens.Count - 1
                If tokens(j) = "(" Then
                    depth += 1
                ElseIf tokens(j) = ")" Then
                    depth -= 1
                ElseIf tokens(j) = "=" AndAlso depth = 0 Then
                    tokens(j) = ":="
                    Exit For
                End If
            Next
        End If

        Dim i As Integer = 0

        ' Operators are taken leftmost first, and the scan restarts after each rewrite, so chains
        ' associate to the left: a - b - c becomes SUB ( b , a ) - c and then SUB ( c , SUB ( b ,
        ' a ) ).
        While i < tokens.Count
            If op.ContainsKey(tokens(i)) Then
                ' オペランドを切り出す。
                Dim leftOperand As List(Of String) = GetLeftOperand(tokens, i)
                Dim leftOperandLength As Integer = leftOperand.Count

                If leftOperand(0) = "(" Then
                    leftOperand.RemoveAt(leftOperand.Count - 1)
                    leftOperand.RemoveAt(0)
                End If

                Dim rightOperand As List(Of String) = GetRightOperand(tokens, i)
                Dim rightOperandLength As Integer = rightOperand.Count

                If rightOperand(0) = "(" Then
                    rightOperand.RemoveAt(rightOperand.Count - 1)
                    rightOperand.RemoveAt(0)
                End If

                Dim newTokens As New List(Of String)(leftOperand.Count + rightOperand.Count + 4)

                ' 演算子の実行。
                If Util.CaseInsensitiveEquals(tokens(i), "AndAlso") Then
                    newTokens.AddRange({"&&", "(", "&1", "("})
                    newTokens.AddRange(rightOperand)
                    newTokens.AddRange({")", ",", "&2", "("})
                    newTokens.AddRange(leftOperand)
                    newTokens.AddRange({")", ")"})
                ElseIf Util.CaseInsensitiveEquals(tokens(i), "OrElse") Then
                    newTokens.AddRange({"||", "(", "|1", "("})
                    newTokens.AddRange(rightOperand)
                    newTokens.AddRange({")", ",", "|2", "("})
                    newTokens.AddRange(leftOperand)
                    newTokens.AddRange({")", ")"})
                ElseIf op.ContainsKey("+=") Then
                    newTokens.Add(op(tokens(i)))
                    newTokens.Add("(")
                    newTokens.AddRange(leftOperand)
                    newTokens.Add(",")
                    newTokens.AddRange(rightOperand)
                    newTokens.Add(")")
                Else
                    ' The right operand comes first and the left one last. ParseFunc loads the
                    ' last argument first, so a - b emits the loads of a and then b before SUB.
                    newTokens.Add(op(tokens(i)))
                    newTokens.Add("(")
                    newTokens.AddRange(rightOperand)
                    newTokens.Add(",")
                    newTokens.AddRange(leftOperand)
                    newTokens.Add(")")
                End If

                ' The replaced span starts where the left operand begins and covers the left
                ' operand, the operator and the right operand.
                tokens.RemoveRange(i - leftOperandLength, rightOperandLength + leftOperandLength + 1)
                tokens.InsertRange(i - leftOperandLength, newTokens)
                ' The scan restarts because every index after the rewrite has shifted.
                i = 0
            End If

            i += 1
        End While

        ' 生成された := 演算子を = に置き換える。
        For j As Integer = 0 To tokens.Count - 1
            If tokens(j) = ":=" Then
                tokens(j) = "="
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' トークン内で見つかった全ての演算子を関数コマンド形式に変換します。
    ''' </summary>
    ''' <param name="mustReturnValue">値を返す必要があるならば <see cref="True"/>、代入が可能ならば <see cref="False"/> を渡します。</param>
    ''' <param name="tokens">変換するトークンの配列。</param>
    Private Shared Sub OpToFunc(ByVal mustReturnValue As Boolean, ByVal tokens As List(Of String))
        ' Every table except the last is applied in precedence order, so a + b * c first becomes a
        ' + MUL ( c , b ) and then ADD ( MUL ( c , b ) , a ). The marker length decides whether
        ' the binary or the unary rewrite applies.
        For i As Integer = 0 To operators.Count - 2
            If operators(i)(String.Empty).Length = 2 Then
                ' 二項演算子、単項代入演算子は優先度の高いものから関数コマンドに変換する。
                Op2ToFunc(mustReturnValue, tokens, operators(i))
            Else
                ' 単項演算子は優先度の高いものから関数コマンドに変換する。
                Op1ToFunc(tokens, operators(i))
            End If
        Next

        ' 代入演算子が見つかった場合は一度だけ評価する。
        If Not mustReturnValue Then
            ' In statement context the assignment table is applied once. By now any "=" inside
            ' parentheses has become an EQ call, and the hidden top-level one is back to "=".
            Dim op As Dictionary(Of String, String) = operators(operators.Count - 1)

            For i As Integer = 0 To tokens.Count - 1
                ' The String.Empty check is needed because every table holds that key as its
                ' marker.
                If tokens(i) <> String.Empty AndAlso op.ContainsKey(tokens(i)) Then
                    ' Everything after the operator is the value and everything before it is the
                    ' target. By this point x = y + 1 has become x = ADD ( 1 , y ), and it turns
                    ' into ST ( x , ADD ( 1 , y ) ).
                    Dim rightOperand As List(Of String) = tokens.GetRange(i + 1, tokens.Count - i - 1)
                    Dim leftOperand As List(Of String) = tokens.GetRange(0, i)
                    Dim newTokens As New List(Of String)(tokens.Count * 2)

                    newTokens.Add("ST")
                    newTokens.Add("(")
                    newTokens.AddRange(leftOperand)
                    newTokens.Add(",")

                    ' A compound operator takes its operation from its first character and repeats
                    ' the target as the left operand, so x -= 2 becomes ST ( x , SUB ( 2 , x ) ).
                    ' "<<=" and ">>=" give SAL and SAR.
                    If tokens(i).Length = 1 Then
                        newTokens.AddRange(rightOperand)
                    Else
                        Select Case tokens(i)(0)
                            Case "+"c
                                newTokens.Add("ADD")
                            Case "-"c
                                newTokens.Add("SUB")
                            Case "*"c
                                newTokens.Add("MUL")
                            Case "/"c
                                newTokens.Add("DIV")
                            Case "%"c
                                newTokens.Add("REM")
                            Case "<"c
                                newTokens.Add("SAL")
                            Case ">"c
                                newTokens.Add("SAR")
                        End Select

                        newTokens.Add("(")
                        newTokens.AddRange(rightOperand)
                        newTokens.Add(",")
                        newTokens.AddRange(leftOperand)
                        newTokens.Add(")")
                    End If

                    newTokens.Add(")")

                    ' The list is refilled in place because the caller keeps using the same list
                    ' object for ParseFunc.
                    tokens.Clear()
                    tokens.AddRange(newTokens)

                    Exit For
                End If
            Next

            ' 代入演算子が残っていたら失敗とする。
            For i As Integer = 0 To tokens.Count - 1
                ' Only one assignment is converted. Any assignment operator left over, as in x +=
                ' y += 1, throws.
                If tokens(i) <> String.Empty AndAlso op.ContainsKey(tokens(i)) Then
                    Throw New Exception("不正な代入です。")
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Compiles a statement that is not a block keyword. Return with an expression leaves its value
    ''' for RET, and a bare Return loads an empty-string immediate. Exit jumps to the last label of
    ''' the innermost Do or For, which is its end label. Continue jumps to the second-last label:
    ''' the top for Do While, the label before the Loop condition for a plain Do, and the increment
    ''' for For. Exit or Continue with nothing after it emits nothing.
    ''' </summary>
    Friend Sub ParseExpression(ByVal tokens As List(Of String), ByVal lblDo As List(Of String), ByVal lblFor As List(Of String))
        If Util.CaseInsensitiveEquals(tokens(0), "Return") Then
            tokens.RemoveAt(0)

            If tokens.Count > 0 Then
                OpToFunc(True, tokens)
                ParseFunc(tokens)
                Emit(Opcodes.RET, 1)
            Else
                Emit(Opcodes.LDI, String.Empty)
                Emit(Opcodes.RET, 1)
            End If
        ElseIf Util.CaseInsensitiveEquals(tokens(0), "Exit") Then
            If tokens.Count > 1 Then
                If Util.CaseInsensitiveEquals(tokens(1), "Do") Then
                    Emit(Opcodes.JMP, lblDo(lblDo.Count - 1))
                ElseIf Util.CaseInsensitiveEquals(tokens(1), "For") Then
                    Emit(Opcodes.JMP, lblFor(lblFor.Count - 1))
                Else
                    Throw New Exception("構文エラー")
                End If
            End If
        ElseIf Util.CaseInsensitiveEquals(tokens(0), "Continue") Then
            If tokens.Count > 1 Then
                If Util.CaseInsensitiveEquals(tokens(1), "Do") Then
                    Emit(Opcodes.JMP, lblDo(lblDo.Count - 2))
                ElseIf Util.CaseInsensitiveEquals(tokens(1), "For") Then
                    Emit(Opcodes.JMP, lblFor(lblFor.Count - 2))
                Else
                    Throw New Exception("構文エラー")
                End If
            End If
        ElseIf Util.CaseInsensitiveEquals(tokens(0), "GoTo") Then
            ' The label name is stored as it is and resolved by RestoreStrings; a name that is
            ' never marked gives a jump to -1.
            Emit(Opcodes.JMP, tokens(1))
        Else
            ' This is statement context, so a top-level "=" is an assignment.
            OpToFunc(False, tokens)
            ParseFunc(tokens)

            ' StackOwnedCommand ならば Pop を出力する。
            If myLines(myLines.Count - 1).Opcode < Opcodes.STL OrElse Opcodes.STG < myLines(myLines.Count - 1).Opcode Then
                Emit(Opcodes.POP)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Value context: "=" compares, nothing is assigned, and the result is left for the following
    ''' jump or store.
    ''' </summary>
    Friend Sub ParseCondition(ByVal tokens As List(Of String))
        OpToFunc(True, tokens)
        ParseFunc(tokens)
    End Sub

    ''' <summary>
    ''' Compiles one statement line. Block statements keep their state in the shared stacks and
    ''' lists passed in, so lines must arrive in source order. mode records the open block kinds and
    ''' lblIf the pending If labels. lblDo holds two or three labels per open Do, lblFor three
    ''' labels per open For, and varFor three names per open For.
    ''' </summary>
    Public Sub ParseStatement( _
        ByVal tokens As List(Of String), _
        ByVal mode As Stack(Of ModuleInfo.BlockMode), _
        ByVal lblIf As Stack(Of String), _
        ByVal lblDo As List(Of String), _
        ByVal lblFor As List(Of String), _
        ByVal varFor As List(Of String))

        If Util.CaseInsensitiveEquals(tokens(0), "If") Then
            ' GetIndexes yields the positions of Then and Else, or -1 where a word is missing.
            Dim indexes() As Integer = ModuleInfo.GetIndexes(tokens, "Then", "Else")

            If indexes(0) <> -1 Then
                If indexes(1) <> -1 Then
                    ' Then も Else もある。
                    Dim lblElse As String = DefineLabel(False)
                    Dim lblEnd As String = DefineLabel(False)

                    ' GetRange copies the tokens, which matters because OpToFunc and ParseFunc
                    ' rewrite the list they receive.
                    ParseCondition(tokens.GetRange(1, indexes(0) - 1))
                    ' A zero condition jumps to the Else part; the Then part ends by jumping over
                    ' it.
                    Emit(Opcodes.JZ, lblElse)
                    ParseExpression(tokens.GetRange(indexes(0) + 1, indexes(1) - indexes(0) - 1), lblDo, lblFor)
                    Emit(Opcodes.JMP, lblEnd)
                    MarkLabel(lblElse)
                    ParseExpression(tokens.GetRange(indexes(1) + 1, tokens.Count - indexes(1) - 1), lblDo, lblFor)
                    MarkLabel(lblEnd)
                Else
                    ' Text after Then makes a one-line If whose statement is skipped when the
                    ' condition is zero.
                    If indexes(0) < tokens.Count - 1 Then
                        ' Then だけでインライン式。
                        Dim lblEnd As String = DefineLabel(False)

                        ParseCondition(tokens.GetRange(1, indexes(0) - 1))
                        Emit(Opcodes.JZ, lblEnd)
                        ParseExpression(tokens.GetRange(indexes(0) + 1, tokens.Count - indexes(0) - 1), lblDo, lblFor)
                        MarkLabel(lblEnd)
                    Else
                        ' Then だけでブロック式。
                        Dim lblElse As String = DefineLabel(False)
                        Dim lblEnd As String = DefineLabel(False)

                        ParseCondition(tokens.GetRange(1, indexes(0) - 1))
                        ' The jump goes to the label in lblEnd, which is pushed on top of lblIf as
                        ' the place where the pending false branch lands. lblElse, below it,
                        ' becomes the exit target for finished branches, and Nothing is pushed
                        ' underneath both.
                        Emit(Opcodes.JZ, lblEnd)
                        lblIf.Push(Nothing)
                        lblIf.Push(lblElse)
                        lblIf.Push(lblEnd)
                        mode.Push(ModuleInfo.BlockMode.If)
                    End If
                End If
            Else
                Throw New Exception("構文エラー")
            End If
        ElseIf Util.CaseInsensitiveEquals(tokens(0), "ElseIf") Then
            If mode.Peek() = ModuleInfo.BlockMode.If Then
                Dim indexes() As Integer = ModuleInfo.GetIndexes(tokens, "Then")
                If indexes(0) <> -1 Then
                    ' The top label is where the previous condition's false jump lands. The branch
                    ' above first jumps to the exit label beneath it, then that false label is
                    ' marked so the new condition is tested there, and a new false label replaces
                    ' it on top.
                    Dim lblPrev As String = lblIf.Pop()
                    Dim lblElse As String = DefineLabel(False)

                    Emit(Opcodes.JMP, lblIf.Peek())
                    MarkLabel(lblPrev)
                    ParseCondition(tokens.GetRange(1, indexes(0) - 1))
                    Emit(Opcodes.JZ, lblElse)
                    lblIf.Push(lblElse)
                Else
                    Throw New Exception("構文エラー")
                End If
            Else
                Throw New Exception("構文エラー")
            End If
        ElseIf Util.CaseInsensitiveEquals(tokens(0), "Else") Then
            ' Else ends the current branch with a jump to the exit label and marks the pending
            ' false label, so the Else part runs when the last condition is false.
            If mode.Peek() = ModuleInfo.BlockMode.If Then
                Dim lblPrev As String = lblIf.Pop()
                Emit(Opcodes.JMP, lblIf.Peek())
                MarkLabel(lblPrev)
            Else
                Throw New Exception("構文エラー")
            End If
        ElseIf Util.CaseInsensitiveEquals(tokens(0), "Do") Then
            ' Do 文。
            If tokens.Count > 1 Then
                ' The top label is marked before the condition, so the backward jump at Loop tests
                ' it again.
                Dim lblTop As String = DefineLabel(True)
                Dim lblEnd As String = DefineLabel(False)

                ' Only While may follow Do on the same line.
                If Util.CaseInsensitiveEquals(tokens(1), "While") Then
                    ParseCondition(tokens.GetRange(2, tokens.Count - 2))
                    Emit(Opcodes.JZ, lblEnd)
                Else
                    Throw New Exception("構文エラー")
                End If

                ' A Do While block owns two entries: its top and its end.
                lblDo.Add(lblTop)
                lblDo.Add(lblEnd)

                mode.Push(ModuleInfo.BlockMode.DoWhile)
            Else
                ' A plain Do owns three entries: the top, marked here; the label that Loop marks
                ' before its optional condition; and the end.
                lblDo.Add(DefineLabel(True))
                lblDo.Add(DefineLabel(False))
                lblDo.Add(DefineLabel(False))

                mode.Push(ModuleInfo.BlockMode.Do)
            End If
        ElseIf Util.CaseInsensitiveEquals(tokens(0), "Loop") Then
            ' Loop 文。
            If mode.Peek() = ModuleInfo.BlockMode.DoWhile Then
                ' For Do While, the code jumps back to the top, which tests the condition again,
                ' then marks the end that a failed test jumps to.
                Emit(Opcodes.JMP, lblDo(lblDo.Count - 2))
                MarkLabel(lblDo(lblDo.Count - 1))

                lblDo.RemoveRange(lblDo.Count - 2, 2)
                mode.Pop()
            ElseIf mode.Peek() = ModuleInfo.BlockMode.Do Then
                ' Continue Do lands here, before the Loop While test.
                MarkLabel(lblDo(lblDo.Count - 2))

                If tokens.Count > 1 Then
                    If Util.CaseInsensitiveEquals(tokens(1), "While") Then
                        ParseCondition(tokens.GetRange(2, tokens.Count - 2))
                        ' A nonzero condition jumps back to the top, and a zero one falls through
                        ' to the end.
                        Emit(Opcodes.JNZ, lblDo(lblDo.Count - 3))
                    Else
                        Throw New Exception("構文エラー")
                    End If
                Else
                    ' A bare Loop repeats unconditionally.
                    Emit(Opcodes.JMP, lblDo(lblDo.Count - 3))
                End If

                MarkLabel(lblDo(lblDo.Count - 1))

                ' Removes exactly the three entries that the matching Do added.
                lblDo.RemoveRange(lblDo.Count - 3, 3)
                mode.Pop()
            Else
                Throw New Exception("構文エラー")
            End If
        ElseIf Util.CaseInsensitiveEquals(tokens(0), "For") Then
            ' For 文。
            mode.Push(ModuleInfo.BlockMode.For)

            ' The line needs at least For, the name, =, a start value, To, and an end value.
            If tokens.Count > 5 Then
                varFor.Add(tokens(1))
                ' The loop variable becomes a local; DeclareLocal keeps a single slot even when
                ' several loops use the same name.
                DeclareLocal(varFor(varFor.Count - 1))

                If Util.CaseInsensitiveEquals(tokens(2), "=") Then
                    Dim indexes() As Integer = ModuleInfo.GetIndexes(tokens, "To", "Step")

                    ' To must come at index 4 or later, which leaves at least one start token
                    ' after "=".
                    If indexes(0) >= 4 Then
                        ' 終了値と Step を保持する変数を宣言する。
                        varFor.Add("@" & "F" & varFor.Count.ToString())
                        ' The hidden locals are named "@F" plus the current varFor count. The
                        ' first For, with its variable already added, gets "@F1" and "@F2", and a
                        ' For nested inside it gets "@F4" and "@F5". Later loops at the same depth
                        ' reuse these slots, since DeclareLocal skips duplicates.
                        DeclareLocal(varFor(varFor.Count - 1))
                        varFor.Add("@" & "F" & varFor.Count.ToString())
                        DeclareLocal(varFor(varFor.Count - 1))

                        ' 範囲チェックと初期化を行う。

                        If indexes(1) <> -1 Then
                            ' To と Step で範囲チェックをキャッシュする必要がある。
                            ParseCondition(tokens.GetRange(indexes(0) + 1, indexes(1) - indexes(0)))
                            ' The end value is evaluated first and cached in the first hidden
                            ' local, so changes inside the body to the variables it uses do not
                            ' move the bound.
                            EmitStore(varFor(varFor.Count - 2))
                            ParseCondition(tokens.GetRange(indexes(1) + 1, tokens.Count - indexes(1) - 1))
                            ' The step is evaluated next and cached in the second hidden local.
                            EmitStore(varFor(varFor.Count - 1))
                        Else
                            ' To が右辺の末尾と一致する場合。
                            ParseCondition(tokens.GetRange(indexes(0) + 1, tokens.Count - indexes(0) - 1))
                            EmitStore(varFor(varFor.Count - 2))
                            ' Without Step the step is the literal 1, kept as text for
                            ' RestoreStrings to resolve.
                            Emit(Opcodes.LDI, "0x1")
                            EmitStore(varFor(varFor.Count - 1))
                        End If

                        ' ループ変数の初期化と範囲チェック時に保持している値を代入する。
                        ParseCondition(tokens.GetRange(3, indexes(0) - 3))
                        ' The start value is evaluated last, after the end and the step, and
                        ' stored into the loop variable.
                        EmitStore(varFor(varFor.Count - 3))

                        ' The labels are top, increment and end. The top is marked here, so the
                        ' range test below runs on entry and again after every increment.
                        lblFor.Add(DefineLabel(True))
                        lblFor.Add(DefineLabel(False))
                        lblFor.Add(DefineLabel(False))

                        If indexes(1) <> -1 Then
                            ' Step の符号に応じて比較の向きを反転する。
                            EmitLoad(varFor(varFor.Count - 1))
                            ' For a negative step the comparison is reversed without a branch.
                            ' Shifting the step right by 31 gives 0 for a non-negative value and
                            ' -1 for a negative one, assuming an arithmetic shift of a 32-bit
                            ' value, and XOR with -1 flips every bit, which reverses the order.
                            ' With step -1, variable 3 and end 1, NOT 3 = -4 and NOT 1 = -2, so -4
                            ' <= -2 holds and the loop runs. At variable 0, -1 <= -2 fails.
                            Emit(Opcodes.LDI, "0x0000001F")
                            Emit(Opcodes.SAR)
                            EmitLoad(varFor(varFor.Count - 3))
                            Emit(Opcodes.XOR)
                            EmitLoad(varFor(varFor.Count - 1))
                            Emit(Opcodes.LDI, "0x0000001F")
                            Emit(Opcodes.SAR)
                            EmitLoad(varFor(varFor.Count - 2))
                            Emit(Opcodes.XOR)
                        Else
                            ' Without Step the step is 1, so the variable is compared directly
                            ' against the end.
                            EmitLoad(varFor(varFor.Count - 3))
                            EmitLoad(varFor(varFor.Count - 2))
                        End If

                        ' 範囲チェックの比較とスキップ命令。
                        Emit(Opcodes.LE)
                        ' A failed test jumps to the end label, past the body and the Next code.
                        Emit(Opcodes.JZ, lblFor(lblFor.Count - 1))
                    Else
                        Throw New Exception("構文エラー")
                    End If
                Else
                    Throw New Exception("構文エラー")
                End If
            Else
                Throw New Exception("構文エラー")
            End If
        ElseIf Util.CaseInsensitiveEquals(tokens(0), "Next") Then
            ' Next 文。
            If mode.Pop() = ModuleInfo.BlockMode.For Then
                ' ループ変数に Step を加える。
                MarkLabel(lblFor(lblFor.Count - 2))

                ' Continue For lands on the label marked just above, so it runs this increment
                ' before returning to the test.
                EmitLoad(varFor(varFor.Count - 3))
                EmitLoad(varFor(varFor.Count - 1))
                Emit(Opcodes.ADD)
                EmitStore(varFor(varFor.Count - 3))

                ' ループの先頭に戻る。
                Emit(Opcodes.JMP, lblFor(lblFor.Count - 3))
                ' The end label sits after the back jump; Exit For and a failed range test land
                ' here.
                MarkLabel(lblFor(lblFor.Count - 1))

                ' Both lists lose exactly the three entries this For added, while the loop's
                ' locals stay declared in the procedure.
                lblFor.RemoveRange(lblFor.Count - 3, 3)
                varFor.RemoveRange(varFor.Count - 3, 3)
            Else
                Throw New Exception("構文エラー")
            End If
        ElseIf Util.CaseInsensitiveEquals(tokens(0), "Dim") Then
            If tokens.Count > 1 Then
                ' With "=", at least one token must follow it, and a bare "=" throws. Any other
                ' token after the name is ignored, and the name is only declared.
                If tokens.Count > 2 AndAlso Util.CaseInsensitiveEquals(tokens(2), "=") Then
                    If tokens.Count > 3 Then
                        ' The initializer is compiled before the name is declared, so a use of the
                        ' name inside it resolves as it did before this Dim, not to the new local.
                        ParseCondition(tokens.GetRange(3, tokens.Count - 3))
                        DeclareLocal(tokens(1))
                        EmitStore(tokens(1))
                    Else
                        Throw New Exception("構文エラー")
                    End If
                Else
                    DeclareLocal(tokens(1))
                End If
            Else
                Throw New Exception("構文エラー")
            End If
        Else
            ' GetRange copies the tokens, so the caller's list is not rewritten by OpToFunc and
            ' ParseFunc.
            ParseExpression(tokens.GetRange(0, tokens.Count), lblDo, lblFor)
        End If
    End Sub
End Class
