''' <summary>
''' Holds one comma-separated row of eight cells, an integer id, a name and six integers, plus a
''' visibility flag kept apart from the parsed data. Parse fills the row fields, GetAttribute reads
''' the integers by enum, and Reset and the IsVisible setter drive the flag. The id read by Parse
''' also gates IsVisible, so parsing a new row can change what IsVisible returns without touching
''' the flag.
''' </summary>
Public Class ShotRecord

    Private _id As Integer
    Private _name As String
    Private _width As Integer
    Private _height As Integer
    Private _depth As Integer
    Private _offsetX As Integer
    Private _offsetY As Integer
    Private _rank As Integer
    Private _isVisible As Boolean

    Public Sub New()
    End Sub

    Public Sub Parse(ByVal str As String)

        Dim s As String
        Dim cellAry() As String

        s = str
        ' At least eight cells are needed; extra cells are ignored and a non-numeric integer cell
        ' fails the implicit conversion.
        cellAry = s.Split(","c)
        _id = cellAry(0)
        _name = cellAry(1)
        _width = cellAry(2)
        _height = cellAry(3)
        _depth = cellAry(4)
        _offsetX = cellAry(5)
        _offsetY = cellAry(6)
        _rank = cellAry(7)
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

    Public ReadOnly Property Rank As Integer
        Get
            Return _rank
        End Get
    End Property

    ''' <summary>
    ''' Each value is the 1-based cell position of its field; 2, the string Name, has none.
    ''' </summary>
    Public Enum ShotAttribute As Integer
        Id = 1
        Width = 3
        Height = 4
        Depth = 5
        OffsetX = 6
        OffsetY = 7
        Rank = 8
    End Enum

    Public Function GetAttribute(ByVal arg As ShotAttribute) As Integer
        Dim cnt As Integer
        Select Case arg
            Case ShotAttribute.Id : cnt = _id
            Case ShotAttribute.Width : cnt = _width
            Case ShotAttribute.Height : cnt = _height
            Case ShotAttribute.Depth : cnt = _depth
            Case ShotAttribute.OffsetX : cnt = _offsetX
            Case ShotAttribute.OffsetY : cnt = _offsetY
            Case ShotAttribute.Rank : cnt = _rank
            ' A value outside the enum gives 0.
            Case Else : cnt = 0
        End Select
        Return cnt
    End Function

    Public Sub Reset()
        _isVisible = False
    End Sub

    Public Property IsVisible() As Boolean
        Get
            ' With id 13 IsVisible always reads False, even right after it was set True; the
            ' stored flag is kept and shows again if a later Parse changes the id.
            If _id = 13 Then Return False
            Return _isVisible
        End Get
        Set(ByVal value As Boolean)
            _isVisible = value
        End Set
    End Property
End Class
