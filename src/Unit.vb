''' <summary>
''' Holds one unit's stats, seven equipment slots and a morale value used only in battle, and turns
''' them into the figures the battle code needs. Each total adds a base stat to the power cell of a
''' fixed slot, and the Calc functions scale those totals by HP, morale and rank. Serialize and
''' Deserialize carry everything except morale through one semicolon-separated string, in the same
''' field order. The constructor fills every slot with zeros, so the totals can be read before any
''' equipment is set.
''' </summary>
Public Class Unit
    '
    ' キャラクター基礎
    '
    Private mId As Integer
    '   Base ID
    Private mLevel As Integer
    '   Job ID
    Private mName As String
    '   名前
    '
    ' 基本ステータス
    '
    Enum UnitStat
        ''' <summary>
        ''' TrainStat raises a base stat for each of the first six members and ignores Charge.
        ''' GetStat returns slot-adjusted totals for those six and the raw charge for Charge. Resist
        ''' has no member.
        ''' </summary>
        Strike = 1
        '   体力
        Guard = 2
        '   まりょく
        Dash = 3
        '   攻撃力
        Aim = 4
        '   魔法力
        Focus = 5
        '   素早さ
        Rally = 6
        '   運
        Charge = 7
        '   経験値
    End Enum
    ''' <summary>
    ''' TakeDamage and Heal keep this between 0 and GetMaxHp, but the Hp setter and Deserialize
    ''' store any value as given. The Calc functions read it as a fraction of 100, not of GetMaxHp.
    ''' </summary>
    Private mHp As Integer
    '   ライフポイント
    Private mAttack As Integer
    '   体力
    Private mDefense As Integer
    '   まりょく
    Private mSpeed As Integer
    '   攻撃力
    Private mAccuracy As Integer
    '   魔法力
    Private mEvasion As Integer
    '   素早さ
    Private mLuck As Integer
    '   運
    Private mResist As Integer
    '   経験値
    Private mSlots() As Helpers.SortRecord
    '   戦闘スキル
    Private mRange As Integer
    '   移動タイプ
    Private mRank As Integer
    '   戦闘タイプ
    Private mTier As Integer
    '   追加回復量決定値
    Private mCharge As Integer
    '   追加回復量
    '
    ' 戦闘
    '
    Private mMorale As Integer
    '
    Public Sub ResetMorale()
        mMorale = 100
    End Sub
    ''' <summary>
    ''' Clamps at 0, so an overkill leaves exactly 0, which ExchangeAttacks treats as out of the
    ''' fight.
    ''' </summary>
    Public Sub ReduceMorale(ByVal amount As Integer)
        mMorale -= amount
        If mMorale < 0 Then mMorale = 0
    End Sub
    Public Function GetMorale() As Integer
        GetMorale = mMorale
    End Function
    Public Function CalcStrikeDamage() As Double
        '   攻撃力計算
        Dim hpRate As Double
        hpRate = mHp / 100
        ' Rank shifts the multiplier by 0.3 per step away from rank 2: rank 1 gives 1.3 and rank 3
        ' gives 0.7. For example, a total attack of 40 with HP 80, rank 2 and morale 50 gives 40
        ' times 0.8 times 1 times 0.5, which is 16. The floor of 1 also keeps ExecuteAttack's
        ' divisor above 0.
        CalcStrikeDamage = GetTotalAttack() * hpRate * (1 + (mRank - 2) * -3 / 10)
        CalcStrikeDamage *= mMorale / 100
        If CalcStrikeDamage < 1 Then CalcStrikeDamage = 1
    End Function
    Public Function CalcGuardDamage() As Double
        '   魔法攻撃力計算
        Dim hpRate As Double
        hpRate = mHp / 100
        ' Guard uses the opposite sign, so a rank that lowers strike by 30 percent raises guard by
        ' 30 percent.
        CalcGuardDamage = GetTotalDefense() * hpRate * (1 + (mRank - 2) * 3 / 10)
        CalcGuardDamage *= mMorale / 100
        If CalcGuardDamage < 1 Then CalcGuardDamage = 1
    End Function
    ''' <summary>
    ''' Initiative falls with rank like strike, and accuracy rises with rank like guard. Neither is
    ''' scaled by HP or morale, and neither has a floor.
    ''' </summary>
    Public Function CalcInitiative() As Double
        '   隣接防御力計算
        CalcInitiative = GetTotalSpeed() * (1 + (mRank - 2) * -3 / 10)
    End Function
    Public Function CalcAccuracyScore() As Double
        '   遠隔防御力計算
        CalcAccuracyScore = GetTotalAccuracy() * (1 + (mRank - 2) * 3 / 10)
    End Function
    ''' <summary>
    ''' Writes fifteen scalar fields, then the cells of each of the seven slots, which Deserialize
    ''' reads back as four per slot. A semicolon inside the name would shift every later field when
    ''' the string is read back.
    ''' </summary>
    Public Function Serialize() As String
        '
        '   ステータスデータを文字列に変換
        '
        Serialize = mId & ";" & mLevel & ";" & mName & ";" & mHp & ";" &
            mAttack & ";" & mDefense & ";" & mSpeed & ";" & mAccuracy & ";" & mEvasion & ";" & mLuck & ";" & mResist & ";" &
            mRange & ";" & mRank & ";" & mTier & ";" & mCharge & ";" &
            mSlots(0).JoinCells(";") & ";" & mSlots(1).JoinCells(";") & ";" & mSlots(2).JoinCells(";") & ";" & mSlots(3).JoinCells(";") & ";" & mSlots(4).JoinCells(";") & ";" & mSlots(5).JoinCells(";") & ";" & mSlots(6).JoinCells(";")
    End Function
    Public Sub Deserialize(ByVal cmd As String)
        '
        '   文字列をステータスデータに変換
        '
        Dim cells() As String = cmd.Split(";"c)
        '
        mId = cells(0)
        mLevel = cells(1)
        mName = cells(2)
        mHp = cells(3)
        mAttack = cells(4)
        mDefense = cells(5)
        mSpeed = cells(6)
        mAccuracy = cells(7)
        mEvasion = cells(8)
        mLuck = cells(9)
        mResist = cells(10)
        mRange = cells(11)
        mRank = cells(12)
        mTier = cells(13)
        mCharge = cells(14)
        '
        With mSlots(0)
            .SetCell(0, cells(15))
            .SetCell(1, cells(16))
            .SetCell(2, cells(17))
            .SetCell(3, cells(18))
        End With
        With mSlots(1)
            .SetCell(0, cells(19))
            .SetCell(1, cells(20))
            .SetCell(2, cells(21))
            .SetCell(3, cells(22))
        End With
        With mSlots(2)
            .SetCell(0, cells(23))
            .SetCell(1, cells(24))
            .SetCell(2, cells(25))
            .SetCell(3, cells(26))
        End With
        With mSlots(3)
            .SetCell(0, cells(27))
            .SetCell(1, cells(28))
            .SetCell(2, cells(29))
            .SetCell(3, cells(30))
        End With
        With mSlots(4)
            .SetCell(0, cells(31))
            .SetCell(1, cells(32))
            .SetCell(2, cells(33))
            .SetCell(3, cells(34))
        End With
        With mSlots(5)
            .SetCell(0, cells(35))
            .SetCell(1, cells(36))
            .SetCell(2, cells(37))
            .SetCell(3, cells(38))
        End With
        With mSlots(6)
            .SetCell(0, cells(39))
            .SetCell(1, cells(40))
            .SetCell(2, cells(41))
            .SetCell(3, cells(42))
        End With
    End Sub
    Public Sub TrainStat(ByVal stat As UnitStat)
        '
        '   指定ステータス成長
        '
        Select Case stat
            Case UnitStat.Strike
                mAttack += 1
            Case UnitStat.Guard
                mDefense += 1
            Case UnitStat.Dash
                mSpeed += 1
            Case UnitStat.Aim
                mAccuracy += 1
            Case UnitStat.Focus
                mEvasion += 1
            Case UnitStat.Rally
                mLuck += 1
        End Select
    End Sub
    Public Function GetStat(ByVal stat As UnitStat) As Integer
        '
        '   ステータス取得
        '
        GetStat = 0
        Select Case stat
            Case UnitStat.Strike
                GetStat = GetTotalAttack()
            Case UnitStat.Guard
                GetStat = GetTotalDefense()
            Case UnitStat.Dash
                GetStat = GetTotalSpeed()
            Case UnitStat.Aim
                GetStat = GetTotalAccuracy()
            Case UnitStat.Focus
                GetStat = GetTotalEvasion()
            Case UnitStat.Rally
                GetStat = GetTotalLuck()
            Case UnitStat.Charge
                GetStat = mCharge
        End Select
    End Function
    Public Sub TakeDamage(ByVal amount As Integer)
        mHp -= amount
        If mHp < 0 Then mHp = 0
    End Sub
    ''' <summary>
    ''' The cap depends on slot 5, so changing that slot's power moves the cap.
    ''' </summary>
    Public Sub Heal(ByVal amount As Integer)
        mHp += amount
        If mHp > GetMaxHp() Then mHp = GetMaxHp()
    End Sub
    ''' <summary>
    ''' Only one 10 is removed per call. Starting from 0, adding 25 returns True and leaves 15, so
    ''' the next call returns True even when it adds 0.
    ''' </summary>
    Public Function AddCharge(ByVal amount As Integer) As Boolean
        '
        '   追加回復量加算
        '
        AddCharge = False
        mCharge += amount
        If mCharge >= 10 Then
            AddCharge = True
            mCharge -= 10
        End If
    End Function
    ''' <summary>
    ''' Scales HP to a 60-step bar and truncates: 55 out of a maximum of 120 gives 27.5, so the
    ''' result is 27.
    ''' </summary>
    Public Function GetHpBarLength() As Integer
        '   ゲージ取得
        GetHpBarLength = CInt(Fix(mHp / GetMaxHp() * 60))
    End Function
    Public Function GetMaxHp() As Integer
        '   ライフポイントMAX
        GetMaxHp = 100 + CType(mSlots(5).GetCell(1), Integer)
    End Function
    ''' <summary>
    ''' Each total adds cell 1 of a fixed slot: 0 for attack, 1 for defense, 2 for speed, 3 for
    ''' evasion, 4 for accuracy and 5 for maximum HP.
    ''' </summary>
    Public Function GetTotalAttack() As Integer
        GetTotalAttack = mAttack + CType(mSlots(0).GetCell(1), Integer)
    End Function
    Public Function GetTotalDefense() As Integer
        GetTotalDefense = mDefense + CType(mSlots(1).GetCell(1), Integer)
    End Function
    Public Function GetTotalSpeed() As Integer
        GetTotalSpeed = mSpeed + CType(mSlots(2).GetCell(1), Integer)
    End Function
    Public Function GetTotalAccuracy() As Integer
        GetTotalAccuracy = mAccuracy + CType(mSlots(4).GetCell(1), Integer)
    End Function
    Public Function GetTotalEvasion() As Integer
        GetTotalEvasion = mEvasion + CType(mSlots(3).GetCell(1), Integer)
    End Function
    Public Function GetTotalLuck() As Integer
        '   素早さ計算
        Dim bonus As Integer
        bonus = 0
        ' Slot 6's power counts toward luck only when its kind cell is the string 5.
        ' GetSpecialPower returns the same cell whatever the kind.
        If mSlots(6).GetCell(2) = "5" Then bonus = CInt(mSlots(6).GetCell(1))
        '   アイテム計算（素早さ補正系データがある場合）
        GetTotalLuck = mLuck + bonus
    End Function
    Public Function GetTotalSlotValues() As Integer
        '   装備品移動力計算
        GetTotalSlotValues = 0
        ' Sums cell 3 of all seven slots, which holds the value SetSlot stores from its movement
        ' argument.
        For i As Integer = 0 To 6
            GetTotalSlotValues += CInt(mSlots(i).GetCell(3))
        Next
    End Function
    ''' <summary>
    ''' Stores each value as a string, and the Get functions parse it back. The slot index must be
    ''' from 0 to 6.
    ''' </summary>
    Public Sub SetSlot(ByVal slot As Integer, ByVal itemId As Integer, ByVal power As Integer, ByVal kind As Integer, ByVal movement As Integer)
        '
        '   装備品を設定
        '
        With mSlots(slot)
            .SetCell(0, CType(itemId, String))
            .SetCell(1, CType(power, String))
            .SetCell(2, CType(kind, String))
            .SetCell(3, CType(movement, String))
        End With
    End Sub
    ''' <summary>
    ''' Slot 6's kind cell doubles as the special code, and Combat lets code 9 change the retreat
    ''' chance.
    ''' </summary>
    Public Function GetSpecialCode() As Integer
        GetSpecialCode = CInt(mSlots(6).GetCell(2))
    End Function
    Public Function GetSpecialPower() As Integer
        GetSpecialPower = CInt(mSlots(6).GetCell(1))
    End Function
    Public Function GetSlotValue(ByVal slot As Integer) As Object
        GetSlotValue = mSlots(slot).GetCell(0)
    End Function
    Public Sub ClearSlot(ByVal slot As Integer)
        '   装備品をクリア
        With mSlots(slot)
            .SetCell(0, CType(0, String))
            .SetCell(1, CType(0, String))
            .SetCell(2, CType(0, String))
            .SetCell(3, CType(0, String))
        End With
    End Sub
    Public Sub New()
        '   装備品・資源を作成
        ReDim mSlots(6)
        ' The ReDim gives seven slots, indexes 0 to 6. Clearing each one makes every parse of the
        ' slot cells succeed before any equipment is set.
        For i As Integer = 0 To 6
            mSlots(i) = New Helpers.SortRecord(3)
            ClearSlot(i)
        Next
        '   追加回復量
        mCharge = 0
    End Sub
    Public Property Range() As Integer
        Get
            Range = mRange
        End Get
        Set(ByVal value As Integer)
            mRange = value
        End Set
    End Property
    ''' <summary>
    ''' Rank 2 is neutral in the Calc functions. From rank 6 upward the strike and initiative
    ''' multipliers are negative, and only strike is then lifted to 1 by its floor.
    ''' </summary>
    Public Property Rank() As Integer
        '
        ' 戦闘スタイル
        '
        Get
            Rank = mRank
        End Get
        Set(ByVal value As Integer)
            mRank = value
        End Set
    End Property
    Public Property Tier() As Integer
        '
        ' 戦術タイプ
        '
        Get
            Tier = mTier
        End Get
        Set(ByVal value As Integer)
            mTier = value
        End Set
    End Property
    Public Property Id() As Integer
        Get
            Id = mId
        End Get
        Set(ByVal value As Integer)
            mId = value
        End Set
    End Property
    Public Property Level() As Integer
        Get
            Level = mLevel
        End Get
        Set(ByVal value As Integer)
            mLevel = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Name = mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property
    Public Property Hp() As Integer
        Get
            Hp = mHp
        End Get
        Set(ByVal value As Integer)
            mHp = value
        End Set
    End Property
    Public Property Attack() As Integer
        Get
            Attack = mAttack
        End Get
        Set(ByVal value As Integer)
            mAttack = value
        End Set
    End Property
    Public Property Defense() As Integer
        Get
            Defense = mDefense
        End Get
        Set(ByVal value As Integer)
            mDefense = value
        End Set
    End Property
    Public Property Speed() As Integer
        Get
            Speed = mSpeed
        End Get
        Set(ByVal value As Integer)
            mSpeed = value
        End Set
    End Property
    Public Property Accuracy() As Integer
        Get
            Accuracy = mAccuracy
        End Get
        Set(ByVal value As Integer)
            mAccuracy = value
        End Set
    End Property
    Public Property Evasion() As Integer
        Get
            Evasion = mEvasion
        End Get
        Set(ByVal value As Integer)
            mEvasion = value
        End Set
    End Property
    Public Property Luck() As Integer
        Get
            Luck = mLuck
        End Get
        Set(ByVal value As Integer)
            mLuck = value
        End Set
    End Property
    Public Property Resist() As Integer
        Get
            Resist = mResist
        End Get
        Set(ByVal value As Integer)
            mResist = value
        End Set
    End Property


End Class
