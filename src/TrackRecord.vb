''' <summary>
''' Holds one comma-separated row of six cells, an integer id, a name and four integers, plus an
''' IsActive flag that Parse never touches. Reset and the IsActive setter are the only writers of
''' that flag, which starts False.
''' </summary>
Public Class TrackRecord

    Private _id As Integer
    Private _name As String
    Private _width As Integer
    Private _height As Integer
    Private _depth As Integer
    Private _offsetX As Integer
    Private _isActive As Boolean

    Public Sub New()
    End Sub

    Public Sub Reset()
        _isActive = False
    End Sub

    ''' <summary>
    ''' Values are the 1-based cell positions of the integer fields; 2, the string Name, has none.
    ''' </summary>
    Public Enum TrackAttribute As Integer
        Id = 1
        Width = 3
        Height = 4
        Depth = 5
        OffsetX = 6
    End Enum

    Public Sub Parse(ByVal str As String)

        Dim s As String
        Dim cellAry() As String

        s = str
        ' At least six cells are needed; extra ones are ignored and a non-numeric integer cell
        ' fails the implicit conversion.
        cellAry = s.Split(","c)
        _id = cellAry(0)
        _name = cellAry(1)
        _width = cellAry(2)
        _height = cellAry(3)
        _depth = cellAry(4)
        _offsetX = cellAry(5)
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

    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            _isActive = value
        End Set
    End Property
End Class
