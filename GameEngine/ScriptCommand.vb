''' <summary>
''' Holds one script instruction, an opcode plus up to two untyped arguments; every constructor
''' chains to the three-argument one, and all three values stay writable afterwards.
''' </summary>
Friend Class ScriptCommand

#Region "Private variables"
    ''' <summary>
    ''' Nothing yields the enum's default value, but every constructor overwrites it.
    ''' </summary>
    Private myOpcode As Opcodes = Nothing
    Private myArgument1 As Object = Nothing
    Private myArgument2 As Object = Nothing
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Builds a NOP command with no arguments.
    ''' </summary>
    Public Sub New()
        Me.New(Opcodes.NOP, Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Shorter overloads fill missing arguments with Nothing.
    ''' </summary>
    Public Sub New(ByVal opcode As Opcodes)
        Me.New(opcode, Nothing, Nothing)
    End Sub
    Public Sub New(ByVal opcode As Opcodes, ByVal arg1 As Object)
        Me.New(opcode, arg1, Nothing)
    End Sub
    Public Sub New(ByVal opcode As Opcodes, ByVal arg1 As Object, ByVal arg2 As Object)
        Me.myOpcode = opcode
        Me.myArgument1 = arg1
        Me.myArgument2 = arg2
    End Sub
#End Region

#Region "Properties"
    Public Property Opcode() As Opcodes
        Get
            Return Me.myOpcode
        End Get
        Set(ByVal value As Opcodes)
            Me.myOpcode = value
        End Set
    End Property
    ''' <summary>
    ''' Arguments are untyped and unchecked here, so readers must cast them to suit the opcode.
    ''' </summary>
    Public Property Argument1() As Object
        Get
            Return Me.myArgument1
        End Get
        Set(ByVal value As Object)
            Me.myArgument1 = value
        End Set
    End Property
    Public Property Argument2() As Object
        Get
            Return Me.myArgument2
        End Get
        Set(ByVal value As Object)
            Me.myArgument2 = value
        End Set
    End Property
#End Region

End Class
