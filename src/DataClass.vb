''' <summary>
''' Turns comma-separated text lines into typed records: each class's Parse splits a line on commas,
''' converts each column in order into a private field, and exposes the fields through read-only
''' properties. In the classes with a lookup function, the enum values equal the 1-based positions
''' of the integer columns, apart from Slot10 in the two counter classes. A Select Case lookup
''' returns the chosen column, or 0 for a text column or an unmatched value. SessionRecord and
''' LimitedSession also keep a mutable counter in a Helpers.LongValueCodec that is created at the
''' end of Parse, so Parse must run before their counter members. Their Serialize joins id, counter
''' reading and flag with semicolons, and the last two pieces are what Restore takes back. No Parse
''' checks its input, so a short line or unconvertible text raises the conversion or index exception
''' from inside Parse.
''' </summary>
Public Class ModeSettings
    ''' <summary>
    ''' Only Parse sets these fields; until it runs, the integers read 0 and the flags False, the
    ''' defaults of their types.
    ''' </summary>
    Private _width As Integer, _height As Integer, _depth As Integer, _isEnabled As Boolean, _isVisible As Boolean, _isLocked As Boolean, _isActive As Boolean
    Public Enum ScanMode
        Slot1 = 1
        Slot2 = 2
        Slot3 = 3
    End Enum
    ''' <summary>
    ''' Expects at least seven columns, three integers then four Booleans, and ignores any beyond
    ''' the seventh. CInt rounds fractional text to the nearest even integer, so "2.5" stores 2.
    ''' CBool accepts "True"/"False" or numeric text, where "0" gives False and "1" gives True. A
    ''' missing column throws IndexOutOfRangeException and unconvertible text throws
    ''' InvalidCastException, with the earlier fields already overwritten.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        With line
            Dim parts() As String, separators() As Char = {","c}
            ' Split does no quote handling, so a comma inside a value shifts every later column
            ' one place.
            parts = .Split(separators)
            _width = CInt(parts(0))
            _height = CInt(parts(1))
            _depth = CInt(parts(2))
            _isEnabled = CBool(parts(3))
            _isVisible = CBool(parts(4))
            _isLocked = CBool(parts(5))
            _isActive = CBool(parts(6))
        End With
    End Sub
    Public ReadOnly Property Width() As Integer
        Get
            Return _width
        End Get
    End Property
    Public ReadOnly Property Height() As Integer
        Get
            Return _height
        End Get
    End Property
    Public ReadOnly Property Depth() As Integer
        Get
            Return _depth
        End Get
    End Property
    Public ReadOnly Property IsEnabled() As Boolean
        Get
            Return _isEnabled
        End Get
    End Property
    Public ReadOnly Property IsVisible() As Boolean
        Get
            Return _isVisible
        End Get
    End Property
    Public ReadOnly Property IsLocked() As Boolean
        Get
            Return _isLocked
        End Get
    End Property
    Public ReadOnly Property IsActive() As Boolean
        Get
            Return _isActive
        End Get
    End Property
End Class
''' <summary>
''' Seven integer columns, with MetricField.Slot1 to Slot7 mapping one-to-one onto them in column
''' order.
''' </summary>
Public Class MetricRecord
    Private _alpha As Integer, _beta As Integer, _gamma As Integer, _delta As Integer, _epsilon As Integer, _zeta As Integer, _eta As Integer
    Public Enum MetricField
        Slot1 = 1
        Slot2 = 2
        Slot3 = 3
        Slot4 = 4
        Slot5 = 5
        Slot6 = 6
        Slot7 = 7
    End Enum
    ''' <summary>
    ''' Needs at least seven columns, all read with CInt, and has the same rounding, exception and
    ''' partial-overwrite behaviour as ModeSettings.Parse.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        With line
            Dim parts() As String, separators() As Char = {","c}
            parts = .Split(separators)
            _alpha = CInt(parts(0))
            _beta = CInt(parts(1))
            _gamma = CInt(parts(2))
            _delta = CInt(parts(3))
            _epsilon = CInt(parts(4))
            _zeta = CInt(parts(5))
            _eta = CInt(parts(6))
        End With
    End Sub
    Public ReadOnly Property Alpha() As Integer
        Get
            Return _alpha
        End Get
    End Property
    Public ReadOnly Property Beta() As Integer
        Get
            Return _beta
        End Get
    End Property
    Public ReadOnly Property Gamma() As Integer
        Get
            Return _gamma
        End Get
    End Property
    Public ReadOnly Property Delta() As Integer
        Get
            Return _delta
        End Get
    End Property
    Public ReadOnly Property Epsilon() As Integer
        Get
            Return _epsilon
        End Get
    End Property
    Public ReadOnly Property Zeta() As Integer
        Get
            Return _zeta
        End Get
    End Property
    Public ReadOnly Property Eta() As Integer
        Get
            Return _eta
        End Get
    End Property
    ''' <summary>
    ''' Returns the field whose column position equals the enum value, so Slot4 gives the fourth
    ''' column, _delta. Any Integer can be cast to the enum, and a value outside 1 to 7 matches no
    ''' Case and returns 0.
    ''' </summary>
    Public Function GetField(ByVal field As MetricField) As Integer
        Dim result As Integer = 0
        Select Case field
            Case MetricField.Slot1 : result = _alpha
            Case MetricField.Slot2 : result = _beta
            Case MetricField.Slot3 : result = _gamma
            Case MetricField.Slot4 : result = _delta
            Case MetricField.Slot5 : result = _epsilon
            Case MetricField.Slot6 : result = _zeta
            Case MetricField.Slot7 : result = _eta
        End Select
        Return result
    End Function
End Class
Public Class SessionRecord
    ''' <summary>
    ''' _token is the only text column, and Parse also passes it to the counter codec's constructor.
    ''' </summary>
    Private _code As Integer, _level As Integer, _token As String, _timeout As Integer, _retries As Integer, _delay As Integer, _limit As Integer, _maxItems As Integer, _version As Integer
    ''' <summary>
    ''' The values follow the integer columns' positions. Slot3 is absent because column 3 is the
    ''' text _token, and Slot10 matches no column but selects the counter.
    ''' </summary>
    Public Enum SessionStatus
        Slot1 = 1
        Slot2 = 2
        Slot4 = 4
        Slot5 = 5
        Slot6 = 6
        Slot7 = 7
        Slot8 = 8
        Slot9 = 9
        Slot10 = 10
    End Enum
    ''' <summary>
    ''' Only the last step of Parse assigns _counter, so Restore, Serialize, Advance, Retreat, Close
    ''' and the Slot10 lookup all depend on Parse having run first.
    ''' </summary>
    Private _isOpen As Boolean, _counter As Helpers.LongValueCodec
    ''' <summary>
    ''' Takes the counter and the flag as two separate strings, which match the second and third
    ''' semicolon pieces of Serialize; the caller splits the text and drops the leading code. If
    ''' CLng throws on non-numeric text, _isOpen keeps its old value because it is assigned
    ''' afterwards.
    ''' </summary>
    Public Sub Restore(ByVal storedValue As String, ByVal storedFlag As String)
        _counter.WriteValue(CLng(storedValue))
        _isOpen = CBool(storedFlag)
    End Sub
    Public Function Serialize() As String
        ' With code 7, a counter reading of 3 and an open session, this yields "7;3;True", because
        ' & renders the Boolean as True or False.
        Return _code & ";" & _counter.ReadValue() & ";" & _isOpen
    End Function
    ''' <summary>
    ''' The setter changes only the flag and leaves the counter as it is, whereas Close also writes
    ''' 0 to the counter.
    ''' </summary>
    Public Property IsOpen() As Boolean
        Get
            Return _isOpen
        End Get
        Set(ByVal value As Boolean)
            _isOpen = value
        End Set
    End Property
    Public Sub Advance()
        ' Retreat passes the same 1L but to AdjustValue, so the two methods differ only in which
        ' codec method they call.
        _counter.AddValue(1L)
    End Sub
    Public Sub Retreat()
        _counter.AdjustValue(1L)
    End Sub
    ''' <summary>
    ''' Clears the flag and writes 0 to the counter; the parsed columns keep their values.
    ''' </summary>
    Public Sub Close()
        _isOpen = False
        _counter.WriteValue(0L)
    End Sub
    ''' <summary>
    ''' Needs at least nine columns, the third kept as raw text. Its last step replaces _counter
    ''' with a new codec built from 100, the token, 0 and an empty string, so calling Parse again
    ''' discards the previous codec and whatever it held.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        With line
            Dim parts() As String, separators() As Char = {","c}
            parts = .Split(separators)
            _code = CInt(parts(0))
            _level = CInt(parts(1))
            _token = CStr(parts(2))
            _timeout = CInt(parts(3))
            _retries = CInt(parts(4))
            _delay = CInt(parts(5))
            _limit = CInt(parts(6))
            _maxItems = CInt(parts(7))
            _version = CInt(parts(8))
            _counter = New Helpers.LongValueCodec(100, _token, 0L, "")
        End With
    End Sub
    Public ReadOnly Property Code() As Integer
        Get
            Return _code
        End Get
    End Property
    Public ReadOnly Property Level() As Integer
        Get
            Return _level
        End Get
    End Property
    Public ReadOnly Property Token() As String
        Get
            Return _token
        End Get
    End Property
    Public ReadOnly Property Timeout() As Integer
        Get
            Return _timeout
        End Get
    End Property
    Public ReadOnly Property Retries() As Integer
        Get
            Return _retries
        End Get
    End Property
    Public ReadOnly Property Delay() As Integer
        Get
            Return _delay
        End Get
    End Property
    Public ReadOnly Property Limit() As Integer
        Get
            Return _limit
        End Get
    End Property
    Public ReadOnly Property MaxItems() As Integer
        Get
            Return _maxItems
        End Get
    End Property
    Public ReadOnly Property Version() As Integer
        Get
            Return _version
        End Get
    End Property
    ''' <summary>
    ''' No Slot3 member exists, so the token cannot be read here, and an undefined value returns 0.
    ''' The Slot10 case narrows the codec's Long with CInt, which throws OverflowException for a
    ''' reading outside the Integer range.
    ''' </summary>
    Public Function GetStatusValue(ByVal status As SessionStatus) As Integer
        Dim result As Integer = 0
        Select Case status
            Case SessionStatus.Slot1 : result = _code
            Case SessionStatus.Slot2 : result = _level
            Case SessionStatus.Slot4 : result = _timeout
            Case SessionStatus.Slot5 : result = _retries
            Case SessionStatus.Slot6 : result = _delay
            Case SessionStatus.Slot7 : result = _limit
            Case SessionStatus.Slot8 : result = _maxItems
            Case SessionStatus.Slot9 : result = _version
            Case SessionStatus.Slot10 : result = CInt(_counter.ReadValue())
        End Select
        Return result
    End Function
End Class
Public Class NamedRecord
    ''' <summary>
    ''' Eight columns; the second, _label, stays text and the rest are integers.
    ''' </summary>
    Private _kind As Integer, _label As String, _weight As Integer, _height As Integer, _cost As Integer, _rank As Integer, _level As Integer, _score As Integer
    ''' <summary>
    ''' Slot2 is missing because column 2 is the text label; every other member equals its column
    ''' position.
    ''' </summary>
    Public Enum NamedField
        Slot1 = 1
        Slot3 = 3
        Slot4 = 4
        Slot5 = 5
        Slot6 = 6
        Slot7 = 7
        Slot8 = 8
    End Enum
    ''' <summary>
    ''' Needs at least eight columns. A short line throws IndexOutOfRangeException after the fields
    ''' before the missing column have already been overwritten.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        With line
            Dim parts() As String, separators() As Char = {","c}
            parts = .Split(separators)
            _kind = CInt(parts(0))
            _label = CStr(parts(1))
            _weight = CInt(parts(2))
            _height = CInt(parts(3))
            _cost = CInt(parts(4))
            _rank = CInt(parts(5))
            _level = CInt(parts(6))
            _score = CInt(parts(7))
        End With
    End Sub
    Public ReadOnly Property Kind() As Integer
        Get
            Return _kind
        End Get
    End Property
    Public ReadOnly Property Label() As String
        Get
            Return _label
        End Get
    End Property
    Public ReadOnly Property Weight() As Integer
        Get
            Return _weight
        End Get
    End Property
    Public ReadOnly Property Height() As Integer
        Get
            Return _height
        End Get
    End Property
    Public ReadOnly Property Cost() As Integer
        Get
            Return _cost
        End Get
    End Property
    Public ReadOnly Property Rank() As Integer
        Get
            Return _rank
        End Get
    End Property
    Public ReadOnly Property Level() As Integer
        Get
            Return _level
        End Get
    End Property
    Public ReadOnly Property Score() As Integer
        Get
            Return _score
        End Get
    End Property
    ''' <summary>
    ''' Slot6 returns the sixth column, _rank. A value such as 2 that has no Case returns 0, and a
    ''' caller cannot tell that apart from a stored 0.
    ''' </summary>
    Public Function GetValue(ByVal field As NamedField) As Integer
        Dim result As Integer = 0
        Select Case field
            Case NamedField.Slot1 : result = _kind
            Case NamedField.Slot3 : result = _weight
            Case NamedField.Slot4 : result = _height
            Case NamedField.Slot5 : result = _cost
            Case NamedField.Slot6 : result = _rank
            Case NamedField.Slot7 : result = _level
            Case NamedField.Slot8 : result = _score
        End Select
        Return result
    End Function
End Class
Public Class LabeledRecord
    ''' <summary>
    ''' Ten columns: an integer index, a text title, then eight integers.
    ''' </summary>
    Private _index As Integer, _title As String, _startX As Integer, _startY As Integer, _endX As Integer, _endY As Integer, _padding As Integer, _spacing As Integer, _offset As Integer, _margin As Integer
    ''' <summary>
    ''' The values follow column positions 1 and 3 to 10, skipping the title column.
    ''' </summary>
    Public Enum LabeledField
        Slot1 = 1
        Slot3 = 3
        Slot4 = 4
        Slot5 = 5
        Slot6 = 6
        Slot7 = 7
        Slot8 = 8
        Slot9 = 9
        Slot10 = 10
    End Enum
    ''' <summary>
    ''' Needs at least ten columns; columns 3 to 10 are converted with CInt in the order they are
    ''' declared.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        With line
            Dim parts() As String, separators() As Char = {","c}
            parts = .Split(separators)
            _index = CInt(parts(0))
            _title = CStr(parts(1))
            _startX = CInt(parts(2))
            _startY = CInt(parts(3))
            _endX = CInt(parts(4))
            _endY = CInt(parts(5))
            _padding = CInt(parts(6))
            _spacing = CInt(parts(7))
            _offset = CInt(parts(8))
            _margin = CInt(parts(9))
        End With
    End Sub
    Public ReadOnly Property Index() As Integer
        Get
            Return _index
        End Get
    End Property
    Public ReadOnly Property Title() As String
        Get
            Return _title
        End Get
    End Property
    Public ReadOnly Property StartX() As Integer
        Get
            Return _startX
        End Get
    End Property
    Public ReadOnly Property StartY() As Integer
        Get
            Return _startY
        End Get
    End Property
    Public ReadOnly Property EndX() As Integer
        Get
            Return _endX
        End Get
    End Property
    Public ReadOnly Property EndY() As Integer
        Get
            Return _endY
        End Get
    End Property
    Public ReadOnly Property Padding() As Integer
        Get
            Return _padding
        End Get
    End Property
    Public ReadOnly Property Spacing() As Integer
        Get
            Return _spacing
        End Get
    End Property
    Public ReadOnly Property Offset() As Integer
        Get
            Return _offset
        End Get
    End Property
    Public ReadOnly Property Margin() As Integer
        Get
            Return _margin
        End Get
    End Property
    ''' <summary>
    ''' LabeledField.Slot5 returns the fifth column, _endX; any value without a Case returns 0.
    ''' </summary>
    Public Function GetFieldValue(ByVal field As LabeledField) As Integer
        Dim result As Integer = 0
        Select Case field
            Case LabeledField.Slot1 : result = _index
            Case LabeledField.Slot3 : result = _startX
            Case LabeledField.Slot4 : result = _startY
            Case LabeledField.Slot5 : result = _endX
            Case LabeledField.Slot6 : result = _endY
            Case LabeledField.Slot7 : result = _padding
            Case LabeledField.Slot8 : result = _spacing
            Case LabeledField.Slot9 : result = _offset
            Case LabeledField.Slot10 : result = _margin
        End Select
        Return result
    End Function
End Class
''' <summary>
''' Nine parsed columns, plus a progress codec and an exhaustion flag that together track
''' consumption against _maxCount.
''' </summary>
Public Class LimitedSession
    Private _id As Integer, _name As String, _maxCount As Integer, _minCount As Integer, _bonus As Integer, _isLocked As Boolean, _isHidden As Boolean, _priority As Integer, _weight As Integer
    ''' <summary>
    ''' Covers the integer columns 1, 3, 4, 5, 8 and 9 and skips the name and the two Boolean
    ''' columns 6 and 7. Slot10 reads the progress value.
    ''' </summary>
    Public Enum LimitedField
        Slot1 = 1
        Slot3 = 3
        Slot4 = 4
        Slot5 = 5
        Slot8 = 8
        Slot9 = 9
        Slot10 = 10
    End Enum
    Private _progress As Helpers.LongValueCodec
    Private _isExhausted As Boolean
    ''' <summary>
    ''' Reset and Restore are the only members that can set _isExhausted back to False, because
    ''' TryConsume never clears it.
    ''' </summary>
    Public Sub Reset()
        _progress.WriteValue(0L)
        _isExhausted = False
    End Sub
    Public Function Serialize() As String
        ' Same layout as SessionRecord.Serialize: id, progress reading and flag joined by
        ' semicolons, where the last two pieces are what Restore accepts.
        Return _id & ";" & _progress.ReadValue() & ";" & _isExhausted
    End Function
    ''' <summary>
    ''' Restores the flag exactly as given without comparing progress to _maxCount, so a stored
    ''' progress below the maximum paired with "True" still reports exhausted.
    ''' </summary>
    Public Sub Restore(ByVal storedValue As String, ByVal storedFlag As String)
        _progress.WriteValue(CLng(storedValue))
        _isExhausted = CBool(storedFlag)
    End Sub
    Public ReadOnly Property IsExhausted() As Boolean
        Get
            Return _isExhausted
        End Get
    End Property
    ''' <summary>
    ''' After the add, a reading at or above _maxCount is written back as _maxCount and marks the
    ''' session exhausted. With _maxCount 10, readings of 10 or 12 both leave 10 stored and return
    ''' True, while a reading of 9 returns False and leaves the flag unchanged. Because the test is
    ''' &gt;=, later calls keep returning True for as long as the reading stays at or above the
    ''' maximum.
    ''' </summary>
    Public Function TryConsume(ByVal amount As Integer) As Boolean
        Dim reached As Boolean = False
        _progress.AddValue(amount)
        If _progress.ReadValue() >= _maxCount Then
            _progress.WriteValue(_maxCount)
            _isExhausted = True
            reached = True
        End If
        Return reached
    End Function
    ''' <summary>
    ''' Needs nine columns: the second is text, the sixth and seventh are read with CBool, and the
    ''' rest with CInt. The progress codec is then rebuilt from the name, 0, and the name behind a
    ''' fixed prefix, so re-parsing drops the old codec. _isExhausted is not touched here and can
    ''' stay True across a re-parse.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        With line
            Dim parts() As String, separators() As Char = {","c}
            parts = .Split(separators)
            _id = CInt(parts(0))
            _name = CStr(parts(1))
            _maxCount = CInt(parts(2))
            _minCount = CInt(parts(3))
            _bonus = CInt(parts(4))
            _isLocked = CBool(parts(5))
            _isHidden = CBool(parts(6))
            _priority = CInt(parts(7))
            _weight = CInt(parts(8))
            _progress = New Helpers.LongValueCodec(_name, 0L, "技術" & _name)
        End With
    End Sub
    Public ReadOnly Property Id() As Integer
        Get
            Return _id
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property
    Public ReadOnly Property MaxCount() As Integer
        Get
            Return _maxCount
        End Get
    End Property
    Public ReadOnly Property MinCount() As Integer
        Get
            Return _minCount
        End Get
    End Property
    Public ReadOnly Property Bonus() As Integer
        Get
            Return _bonus
        End Get
    End Property
    Public ReadOnly Property IsLocked() As Boolean
        Get
            Return _isLocked
        End Get
    End Property
    Public ReadOnly Property IsHidden() As Boolean
        Get
            Return _isHidden
        End Get
    End Property
    Public ReadOnly Property Priority() As Integer
        Get
            Return _priority
        End Get
    End Property
    Public ReadOnly Property Weight() As Integer
        Get
            Return _weight
        End Get
    End Property
    Public Function GetValue(ByVal field As LimitedField) As Integer
        Dim result As Integer = 0
        Select Case field
            Case LimitedField.Slot1 : result = _id
            Case LimitedField.Slot3 : result = _maxCount
            Case LimitedField.Slot4 : result = _minCount
            Case LimitedField.Slot5 : result = _bonus
            Case LimitedField.Slot8 : result = _priority
            Case LimitedField.Slot9 : result = _weight
            ' As in SessionRecord, CInt throws OverflowException if the Long reading lies outside
            ' the Integer range.
            Case LimitedField.Slot10 : result = CInt(_progress.ReadValue())
        End Select
        Return result
    End Function
End Class
Public Class PairRecord
    ''' <summary>
    ''' Three columns: two integers, then a text caption.
    ''' </summary>
    Private _count As Integer, _total As Integer, _caption As String
    ''' <summary>
    ''' Values 1 and 2 line up with the two integer columns in order.
    ''' </summary>
    Public Enum PairField
        Slot1 = 1
        Slot2 = 2
    End Enum
    ''' <summary>
    ''' A line with fewer than three columns throws IndexOutOfRangeException. A caption that
    ''' contains a comma is cut at that comma, and the rest lands in columns that are ignored.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        With line
            Dim parts() As String, separators() As Char = {","c}
            parts = .Split(separators)
            _count = CInt(parts(0))
            _total = CInt(parts(1))
            _caption = CStr(parts(2))
        End With
    End Sub
    Public ReadOnly Property Count() As Integer
        Get
            Return _count
        End Get
    End Property
    Public ReadOnly Property Total() As Integer
        Get
            Return _total
        End Get
    End Property
    Public ReadOnly Property Caption() As String
        Get
            Return _caption
        End Get
    End Property
End Class
Public Class TextRecord
    ''' <summary>
    ''' Here the text name comes first, whereas every other record in this file starts with an
    ''' integer column.
    ''' </summary>
    Private _name As String, _x As Integer, _y As Integer, _z As Integer
    ''' <summary>
    ''' Starts at 2 because column 1 is the text name; Slot2 to Slot4 map to X, Y and Z.
    ''' </summary>
    Public Enum TextField
        Slot2 = 2
        Slot3 = 3
        Slot4 = 4
    End Enum
    ''' <summary>
    ''' Needs at least four columns. The first is kept as text and the next three go through CInt,
    ''' so a fractional value is rounded and non-numeric text throws.
    ''' </summary>
    Public Sub Parse(ByVal line As String)
        With line
            Dim parts() As String, separators() As Char = {","c}
            parts = .Split(separators)
            _name = CStr(parts(0))
            _x = CInt(parts(1))
            _y = CInt(parts(2))
            _z = CInt(parts(3))
        End With
    End Sub
    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property
    Public ReadOnly Property X() As Integer
        Get
            Return _x
        End Get
    End Property
    Public ReadOnly Property Y() As Integer
        Get
            Return _y
        End Get
    End Property
    Public ReadOnly Property Z() As Integer
        Get
            Return _z
        End Get
    End Property
    ''' <summary>
    ''' Slot3 returns Y; a value of 1, or anything outside 2 to 4, returns 0.
    ''' </summary>
    Public Function GetValue(ByVal field As TextField) As Integer
        Dim result As Integer = 0
        Select Case field
            Case TextField.Slot2 : result = _x
            Case TextField.Slot3 : result = _y
            Case TextField.Slot4 : result = _z
        End Select
        Return result
    End Function
End Class
