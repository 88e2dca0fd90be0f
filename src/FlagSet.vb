''' <summary>
''' Reads one comma-separated row of nine cells, an integer counter and eight Boolean flags, and
''' answers queries by position: GetFlag takes 1 to 8 and GetCounter takes a FlagIndex. Parse must
''' run before the getters mean anything; until then the counter is 0 and every flag False. The row
''' needs at least nine cells, and extra ones are ignored.
''' </summary>
Public Class FlagSet

    Private _counter As Integer
    Private _flagA As Boolean
    Private _flagB As Boolean
    Private _flagC As Boolean
    Private _flagD As Boolean
    Private _flagE As Boolean
    Private _flagF As Boolean
    Private _flagG As Boolean
    Private _flagH As Boolean

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Counter = 1 matches the counter's 1-based cell position.
    ''' </summary>
    Public Enum FlagIndex As Integer
        Counter = 1

    End Enum

    Public Sub Parse(ByVal str As String)

        Dim cellAry() As String

        ' Building id, then one flag for each tile type 1 to 8.
        cellAry = str.Split(","c)
        _counter = cellAry(0)
        ' CBool on a string takes True or False text, or a number where nonzero gives True; any
        ' other text throws InvalidCastException.
        _flagA = CBool(cellAry(1))
        _flagB = CBool(cellAry(2))
        _flagC = CBool(cellAry(3))
        _flagD = CBool(cellAry(4))
        _flagE = CBool(cellAry(5))
        _flagF = CBool(cellAry(6))
        _flagG = CBool(cellAry(7))
        _flagH = CBool(cellAry(8))
    End Sub

    ''' <summary>
    ''' knd 1 to 8 picks FlagA to FlagH, the flags from cells 1 to 8; any other number returns
    ''' False, so an out-of-range kind can't be told from a cleared flag.
    ''' </summary>
    Public Function GetFlag(ByVal knd As Integer) As Boolean
        Dim b As Boolean = False
        Select Case knd
            Case 1 : b = FlagA
            Case 2 : b = FlagB
            Case 3 : b = FlagC
            Case 4 : b = FlagD
            Case 5 : b = FlagE
            Case 6 : b = FlagF
            Case 7 : b = FlagG
            Case 8 : b = FlagH
        End Select
        Return b
    End Function

    Public ReadOnly Property Counter As Integer
        Get
            Return _counter
        End Get
    End Property

    Public ReadOnly Property FlagA As Boolean
        Get
            Return _flagA
        End Get
    End Property

    Public ReadOnly Property FlagB As Boolean
        Get
            Return _flagB
        End Get
    End Property
    Public ReadOnly Property FlagC As Boolean
        Get
            Return _flagC
        End Get
    End Property
    Public ReadOnly Property FlagD As Boolean
        Get
            Return _flagD
        End Get
    End Property
    Public ReadOnly Property FlagE As Boolean
        Get
            Return _flagE
        End Get
    End Property

    Public ReadOnly Property FlagF As Boolean
        Get
            Return _flagF
        End Get
    End Property

    Public ReadOnly Property FlagG As Boolean
        Get
            Return _flagG
        End Get
    End Property

    Public ReadOnly Property FlagH As Boolean
        Get
            Return _flagH
        End Get
    End Property

    ''' <summary>
    ''' Only FlagIndex.Counter has a case; any other value returns 0.
    ''' </summary>
    Public Function GetCounter(ByVal knd As FlagIndex) As Integer
        Dim g As Integer = 0
        Select Case knd
            Case FlagIndex.Counter : g = _counter
        End Select
        Return g
    End Function

End Class
