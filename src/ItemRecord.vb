''' <summary>
''' Holds one comma-separated row of nine cells: an integer id, a name, five integers and a trailing
''' text tag, plus an IsEnabled flag that Parse never touches. Parse needs at least nine cells;
''' fewer throw IndexOutOfRangeException and a non-numeric integer cell fails the implicit
''' conversion. IsEnabled starts False and only changes through its setter, so it survives a later
''' Parse.
''' </summary>
Public Class ItemRecord

    Private _id As Integer
    Private _name As String
    Private _width As Integer
    Private _height As Integer
    Private _depth As Integer
    Private _offsetX As Integer
    Private _offsetY As Integer
    Private _rank As Integer
    Private _tag As String
    Private _isEnabled As Boolean

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Values are the 1-based cell positions of the integer fields; 2 (Name) and 9 (Tag) have no
    ''' entry.
    ''' </summary>
    Public Enum ItemAttribute As Integer
        Identifier = 1
        Width = 3
        Height = 4
        Depth = 5
        OffsetX = 6
        OffsetY = 7
        Rank = 8
    End Enum

    Public Sub Parse(ByVal str As String)
        Dim cellAry() As String
        Dim s As String
        s = str
        ' Split has no quoting, so a comma inside the name or tag shifts or cuts the later cells.
        cellAry = s.Split(","c)
        _id = cellAry(0)
        _name = cellAry(1)
        _width = cellAry(2)
        _height = cellAry(3)
        _depth = cellAry(4)
        _offsetX = cellAry(5)
        _offsetY = cellAry(6)
        _rank = cellAry(7)
        _tag = cellAry(8)
    End Sub

    Public Property IsEnabled As Boolean
        Get
            Return _isEnabled
        End Get
        Set(value As Boolean)
            _isEnabled = value
        End Set
    End Property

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

    Public ReadOnly Property Rank As Integer
        Get
            Return _rank
        End Get
    End Property

    Public ReadOnly Property Tag As String
        Get
            Return _tag
        End Get
    End Property

End Class
