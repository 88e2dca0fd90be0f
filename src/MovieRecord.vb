''' <summary>
''' Built from one ten-column comma-separated row, plus an enabled flag set separately.
''' </summary>
Public Class MovieRecord

    Private _id As Integer
    Private _name As String
    Private _width As Integer
    Private _height As Integer
    Private _depth As Integer
    Private _offsetX As Integer
    Private _offsetY As Integer
    Private _score As Integer
    Private _duration As Integer
    Private _priority As Integer
    Private _isEnabled As Boolean

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Fields are assigned in column order, so a failed conversion leaves a partial update: if
    ''' column 5 is not numeric, Id, Name, Width and Height already hold the new row while Depth
    ''' onward keep their earlier values.
    ''' </summary>
    Public Sub Parse(ByVal str As String)

        Dim s As String
        Dim cellAry() As String

        s = str
        ' Needs at least 10 columns. Fewer throw an index error, extras are ignored, and
        ' non-numeric text in a number column fails conversion.
        cellAry = s.Split(","c)
        ' Each cell goes to an Integer by implicit conversion, so a decimal such as "12.6" is
        ' rounded rather than rejected.
        _id = cellAry(0)
        ' The split does not handle quoting, so a comma inside a name shifts every later column by
        ' one; surrounding spaces are kept because nothing trims the cell.
        _name = cellAry(1)
        _width = cellAry(2)
        _height = cellAry(3)
        _depth = cellAry(4)
        _offsetX = cellAry(5)
        _offsetY = cellAry(6)
        _score = cellAry(7)
        _duration = cellAry(8)
        _priority = cellAry(9)

    End Sub

    ''' <summary>
    ''' Clears only IsEnabled; parsed values stay.
    ''' </summary>
    Public Sub Reset()
        ' Parse never touches this flag, so a record that is parsed again keeps whatever enabled
        ' state it had.
        _isEnabled = False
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

    Public ReadOnly Property Score As Integer
        Get
            Return _score
        End Get
    End Property

    Public ReadOnly Property Duration As Integer
        Get
            Return _duration
        End Get
    End Property

    Public ReadOnly Property Priority As Integer
        Get
            Return _priority
        End Get
    End Property


    ''' <summary>
    ''' This is the only member that can be written from outside; all the parsed values are
    ''' read-only after Parse.
    ''' </summary>
    Public Property IsEnabled() As Boolean
        Get
            Return _isEnabled
        End Get
        Set(ByVal value As Boolean)
            _isEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Name is the one column this cannot return, because the result is always an Integer.
    ''' </summary>
    Public Function GetAttribute(ByVal tp As MovieAttribute) As Integer
        ' Values outside the enum, including 2, return 0.
        Dim r As Integer = 0
        Select Case tp
            Case MovieAttribute.Id
                r = _id
            Case MovieAttribute.Width
                r = _width
            Case MovieAttribute.Height
                r = _height
            Case MovieAttribute.Depth
                r = _depth
            Case MovieAttribute.OffsetX
                r = _offsetX
            Case MovieAttribute.OffsetY
                r = _offsetY
            Case MovieAttribute.Score
                r = _score
            Case MovieAttribute.Duration
                r = _duration
            Case MovieAttribute.Priority
                r = _priority
        End Select
        Return r
    End Function
    ''' <summary>
    ''' Numbers are the 1-based columns, so Priority = 10 reads the tenth column. 2 is the name
    ''' column.
    ''' </summary>
    Public Enum MovieAttribute As Integer
        ''' <summary>
        ''' Each value minus one is the index into the split array, so Score = 8 was read from
        ''' cellAry(7).
        ''' </summary>
        Id = 1
        Width = 3
        Height = 4
        Depth = 5
        OffsetX = 6
        OffsetY = 7
        Score = 8
        Duration = 9
        Priority = 10
    End Enum

End Class
