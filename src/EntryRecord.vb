''' <summary>
''' Holds one comma-separated row of seven cells: an integer id, a name, then five integers, filled
''' by Parse and read through read-only properties or GetAttribute. Parse needs at least seven
''' cells; fewer throw IndexOutOfRangeException, extra cells are ignored, and a non-numeric integer
''' cell fails in the implicit conversion to Integer. Until Parse runs every integer reads 0.
''' </summary>
Public Class EntryRecord

    Private _id As Integer
    Private _name As String
    Private _width As Integer
    Private _height As Integer
    Private _depth As Integer
    Private _offsetX As Integer
    Private _offsetY As Integer


    Public Sub New()
    End Sub

    Public Sub Parse(ByVal str As String)

        Dim s As String
        Dim cellAry() As String

        s = str
        ' Split has no quoting, so a name that contains a comma shifts every later cell by one.
        cellAry = s.Split(","c)
        _id = cellAry(0)
        _name = cellAry(1)
        _width = cellAry(2)
        _height = cellAry(3)
        _depth = cellAry(4)
        _offsetX = cellAry(5)
        _offsetY = cellAry(6)

    End Sub

    Public ReadOnly Property Id As Integer
        Get
            Return _id
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property
    Public ReadOnly Property Width As Integer
        Get
            Return _width
        End Get
    End Property

    Public ReadOnly Property Height As Integer
        Get
            Return _height
        End Get
    End Property

    Public ReadOnly Property Depth As Integer
        Get
            Return _depth
        End Get
    End Property

    Public ReadOnly Property OffsetX As Integer
        Get
            Return _offsetX
        End Get
    End Property

    Public ReadOnly Property OffsetY As Integer
        Get
            Return _offsetY
        End Get
    End Property

    ''' <summary>
    ''' Returns the integer field picked by tp; a value with no matching Case, such as 2 or one
    ''' outside the enum, gives 0.
    ''' </summary>
    Public Function GetAttribute(tp As EntryAttribute) As Integer
        Dim es As Integer = 0
        Select Case tp
            Case EntryAttribute.Id
                es = _id
            Case EntryAttribute.Width
                es = _width
            Case EntryAttribute.Height
                es = _height
            Case EntryAttribute.Depth
                es = _depth
            Case EntryAttribute.OffsetX
                es = _offsetX
            Case EntryAttribute.OffsetY
                es = _offsetY
        End Select
        Return es
    End Function

    ''' <summary>
    ''' Each value is the 1-based position of its cell in the parsed row; 2 is left out because that
    ''' cell is the string Name.
    ''' </summary>
    Public Enum EntryAttribute As Integer
        Id = 1
        Width = 3
        Height = 4
        Depth = 5
        OffsetX = 6
        OffsetY = 7
    End Enum

End Class
