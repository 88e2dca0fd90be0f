''' <summary>
''' Holds twelve integer status values for a block, its position and id first, that round-trip
''' through a semicolon-separated string: Serialize writes them and Deserialize reads them back in
''' the same order. GetStatus reads them by StatusField, ResetStatus clears all but the block
''' position and id, and each value also has its own property. Charge is the only property with a
''' rule: its setter caps it at the current MaxCharge, so MaxCharge must be set first. Deserialize
''' and ResetStatus write the fields directly and skip that cap.
''' </summary>
Public Class StatusRecord
    Private _blockX As Integer
    Private _blockY As Integer
    Private _blockId As Integer
    Private _armor As Integer
    Private _resourceId As Integer
    Private _adventurerId As Integer
    Private _buildingId As Integer
    Private _charge As Integer
    Private _maxCharge As Integer
    Private _timer As Integer
    Private _delay As Integer
    Private _monthsLeft As Integer

    Public Sub New()
    End Sub

    ''' <summary>
    ''' These numbers are only keys for GetStatus; the serialized order does not follow them, and
    ''' several names differ from the field they return.
    ''' </summary>
    Public Enum StatusField As Integer
        Speed = 1
        Health = 2
        Level = 3
        Shield = 4
        Energy = 5
        Ammo = 6
        Charge = 7
        MaxCharge = 8
        Timer = 9
        Delay = 10
        Cooldown = 11
        Armor = 12
    End Enum

    ''' <summary>
    ''' セミコロン区切りの文字列を返します。
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Serialize() As String
        Dim s As String
        ' The order is block id, block x, block y, armor, resource id, adventurer id, building id, charge, max charge,
        ' timer, delay, months left. It does not follow the StatusField numbers, and Deserialize
        ' reads the same order.
        s = _blockId & ";" & _blockX & ";" & _blockY & ";" & _armor & ";" & _resourceId & ";" & _adventurerId & ";" & _buildingId & ";" & _charge & ";" & _maxCharge & ";" & _timer & ";" & _delay & ";" & _monthsLeft
        Return s
    End Function

    ''' <summary>
    ''' セミコロン区切りの文字列より配列を初期化します。
    ''' </summary>
    ''' <param name="str"></param>
    ''' <remarks></remarks>
    Public Sub Deserialize(ByVal str As String)
        Dim cellAry() As String
        Dim s As String
        s = str
        ' Needs at least twelve cells; fewer throw IndexOutOfRangeException, extra ones are
        ' ignored, and a non-numeric cell fails the implicit conversion to Integer.
        cellAry = s.Split(";"c)
        _blockId = cellAry(0)
        _blockX = cellAry(1)
        _blockY = cellAry(2)
        _armor = cellAry(3)
        _resourceId = cellAry(4)
        _adventurerId = cellAry(5)
        _buildingId = cellAry(6)
        ' Charge is stored as read, not capped, so a string with a charge above its max charge
        ' loads unchanged.
        _charge = cellAry(7)
        _maxCharge = cellAry(8)
        _timer = cellAry(9)
        _delay = cellAry(10)
        _monthsLeft = cellAry(11)
    End Sub

    ''' <summary>
    ''' The mapping goes by case, not by field name: Level gives the block id, Speed and Health the
    ''' block x and y, Shield the armor, Energy the resource id, Ammo the building id, Armor the
    ''' adventurer id and Cooldown the months left. A value outside the enum gives 0.
    ''' </summary>
    Public Function GetStatus(ByVal tp As StatusField) As Integer
        Dim c As Integer
        c = 0
        Select Case tp
            Case StatusField.Level
                c = _blockId
            Case StatusField.Speed
                c = _blockX
            Case StatusField.Health
                c = _blockY
            Case StatusField.Shield
                c = _armor
            Case StatusField.Delay
                c = _delay
            Case StatusField.Ammo
                c = _buildingId
            Case StatusField.Energy
                c = _resourceId
            Case StatusField.MaxCharge
                c = _maxCharge
            Case StatusField.Timer
                c = _timer
            Case StatusField.Charge
                c = _charge
            Case StatusField.Armor
                c = _adventurerId
            Case StatusField.Cooldown
                c = _monthsLeft
        End Select
        Return c
    End Function

    ''' <summary>
    ''' BlockX, BlockY and BlockId keep their values.
    ''' </summary>
    Public Sub ResetStatus()
        _armor = 0
        _resourceId = 0
        _adventurerId = 0
        _buildingId = 0
        _delay = 0
        _charge = 0
        _maxCharge = 0
        _timer = 0
        _monthsLeft = 0
    End Sub

    Public Property MonthsLeft As Integer
        Get
            Return _monthsLeft
        End Get
        Set(value As Integer)
            _monthsLeft = value
        End Set
    End Property

    Public Property Timer As Integer
        Get
            Return _timer
        End Get
        Set(value As Integer)
            _timer = value
        End Set
    End Property

    Public Property Delay As Integer
        Get
            Return _delay
        End Get
        Set(value As Integer)
            _delay = value
        End Set
    End Property

    Public Property BlockX As Integer
        Get
            Return _blockX
        End Get
        Set(value As Integer)
            _blockX = value
        End Set
    End Property

    Public Property BlockY As Integer
        Get
            Return _blockY
        End Get
        Set(value As Integer)
            _blockY = value
        End Set
    End Property

    Public Property BlockId As Integer
        Get
            Return _blockId
        End Get
        Set(value As Integer)
            _blockId = value
        End Set
    End Property

    Public Property Armor As Integer
        Get
            Return _armor
        End Get
        Set(value As Integer)
            _armor = value
        End Set
    End Property

    Public Property ResourceId As Integer
        Get
            Return _resourceId
        End Get
        Set(value As Integer)
            _resourceId = value
        End Set
    End Property

    Public Property AdventurerId As Integer
        Get
            Return _adventurerId
        End Get
        Set(value As Integer)
            _adventurerId = value
        End Set
    End Property

    Public Property BuildingId As Integer
        Get
            Return _buildingId
        End Get
        Set(value As Integer)
            _buildingId = value
        End Set
    End Property

    Public Property Charge As Integer
        Get
            Return _charge
        End Get
        Set(value As Integer)
            _charge = value
            ' With MaxCharge 10, setting Charge to 15 stores 10. Lowering MaxCharge later does not
            ' reduce a charge already stored, and a negative value is kept.
            If _charge > _maxCharge Then _charge = _maxCharge
        End Set
    End Property

    Public Property MaxCharge As Integer
        Get
            Return _maxCharge
        End Get
        Set(value As Integer)
            _maxCharge = value
        End Set
    End Property

End Class
