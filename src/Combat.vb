' Runs one fight between two units, optionally animated on a BattleForm. Both constructors run the
' whole fight before they return. The four-argument constructor first creates and shows the form,
' and the caller closes it later with CloseDisplay. RunBattle decides who strikes first and runs
' up to three exchanges. ExchangeAttacks pairs a strike with a counter-strike, and ExecuteAttack
' rolls one strike and applies it to morale. Every form call is guarded by mShowDisplay, so the
' two-argument constructor draws nothing.
Partial Public Class Combat
    '
    ' 戦闘
    '
    Private mShowDisplay As Boolean
    Private mForm As BattleForm
    ''' <summary>
    ''' Milliseconds that each message and damage number stays on screen.
    ''' </summary>
    Private mWaitTime As Integer
    Public Sub New(ByRef attacker As Unit, ByRef defender As Unit)
        mShowDisplay = False
        mWaitTime = 500
        '
        '   戦闘
        '
        RunBattle(attacker, defender)
    End Sub
    Public Sub New(ByVal position As Point, ByRef attacker As Unit, ByVal defender As Unit, ByVal terrain As Integer)
        mShowDisplay = False
        mWaitTime = 500
        '
        '   戦闘
        '
        mShowDisplay = True
        ' The attacker's level picks the unit sprite and the defender's level picks the monster
        ' sprite.
        mForm = New BattleForm(position, attacker.Level, defender.Level, terrain)
        RunBattle(attacker, defender)
    End Sub
    Private Sub RunBattle(ByRef attacker As Unit, ByRef defender As Unit)
        Dim attackerFirst As Boolean
        Dim retreated As Boolean
        attackerFirst = False
        retreated = False
        ' Both sides start every fight at 100 morale. Once either side reaches 0, the remaining
        ' exchanges do nothing.
        attacker.ResetMorale()
        defender.ResetMorale()
        '
        '   攻撃：先制判定
        '
        If attacker.GetTotalEvasion > defender.GetTotalEvasion Then
            attackerFirst = True
        ElseIf attacker.GetTotalEvasion < defender.GetTotalEvasion Then
            attackerFirst = False
        Else
            If Helpers.NextRandom(1, 100) Mod 2 = 0 Then attackerFirst = True
        End If
        '
        If attackerFirst = True Then
            ExchangeAttacks(attacker, defender, True)
            ExchangeAttacks(attacker, defender, True)
            ' After two exchanges only the attacker may retreat, and only with morale from 1 to
            ' 24. A special code of 9 replaces the flat 15 in 100 chance with power times 25, so
            ' power 2 means a retreat on any roll up to 50. A retreat skips the third exchange.
            If attacker.GetMorale > 0 AndAlso attacker.GetMorale < 25 AndAlso attacker.GetSpecialCode = 9 Then
                If attacker.GetSpecialPower * 25 >= Helpers.NextRandom(1, 100) Then
                    retreated = True
                End If
            ElseIf attacker.GetMorale > 0 AndAlso attacker.GetMorale < 25 AndAlso Helpers.NextRandom(1, 100) <= 15 Then
                retreated = True
            End If
            If retreated = False Then
                ExchangeAttacks(attacker, defender, True)
            Else
                If mShowDisplay = True Then
                    mForm.RefreshFrame(100)
                    mForm.ShowMessage(attacker.Name & "は退却した", mWaitTime)
                End If
            End If
        Else
            ExchangeAttacks(defender, attacker, False)
            ExchangeAttacks(defender, attacker, False)
            ' Same check for when the defender struck first, using power times 15 and a flat 10 in
            ' 100.
            If attacker.GetMorale > 0 AndAlso attacker.GetMorale < 25 AndAlso attacker.GetSpecialCode = 9 Then
                If attacker.GetSpecialPower * 15 >= Helpers.NextRandom(1, 100) Then
                    retreated = True
                End If
            ElseIf attacker.GetMorale > 0 AndAlso attacker.GetMorale < 25 AndAlso Helpers.NextRandom(1, 100) <= 10 Then
                retreated = True
            End If
            If retreated = False Then
                ExchangeAttacks(defender, attacker, False)
            Else
                If mShowDisplay = True Then
                    mForm.RefreshFrame(100)
                    mForm.ShowMessage(attacker.Name & "は退却した", mWaitTime)
                End If
            End If
        End If
    End Sub
    Private Sub ExchangeAttacks(ByRef first As Unit, ByRef second As Unit, ByVal firstIsAttacker As Boolean)
        '
        '   攻撃行動
        '
        If first.GetMorale > 0 Then
            If second.GetMorale > 0 Then
                Dim isAttacker As Boolean = firstIsAttacker
                If mShowDisplay = True Then
                    mForm.RefreshFrame(100)
                    mForm.ShowMessage(first.Name & "の攻撃", mWaitTime)
                End If
                ExecuteAttack(first, second, isAttacker)
                '
                If second.GetMorale > 0 Then
                    If mShowDisplay = True Then
                        mForm.RefreshFrame(100)
                        mForm.ShowMessage(second.Name & "の攻撃", mWaitTime)
                    End If
                    isAttacker = Not isAttacker
                    ExecuteAttack(second, first, isAttacker)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' One strike. It hits when a roll up to the striker's accuracy plus the target's initiative
    ''' falls within the accuracy. A hit takes the strike's share of strike plus guard, out of 100
    ''' and at least 1, off the target's morale: equal units lose half their morale to a full hit.
    ''' </summary>
    Private Sub ExecuteAttack(ByRef striker As Unit, ByRef target As Unit, ByVal isAttacker As Boolean)
        Dim text As String = "ミス"
        ' For example, an accuracy score of 60 against an initiative of 40 rolls from 0 to 100 and
        ' hits on any roll of 60 or less.
        If Helpers.NextRandom(0, CInt(striker.CalcAccuracyScore + target.CalcInitiative)) <= striker.CalcAccuracyScore Then
            ' A strike of 30 against a guard of 10 gives 100 times 30 over 40, which is 75 damage.
            Dim damage As Integer = Math.Max(1, CInt(100 * striker.CalcStrikeDamage / (striker.CalcStrikeDamage + target.CalcGuardDamage)))
            target.ReduceMorale(damage)
            text = CStr(damage)
        End If
        ' The sound plays on misses too. When isAttacker is True the text goes to the unit gauge;
        ' when it is False, to the monster gauge.
        If mShowDisplay = True Then
            Globals.Sounds.Play("damage")
            If isAttacker Then
                mForm.ShowUnitDamage(text, mWaitTime)
            Else
                mForm.ShowMonsterDamage(text, mWaitTime)
            End If
        End If
    End Sub
    Public Sub CloseDisplay()
        If mShowDisplay = True Then
            mForm.CloseForm()
        End If
    End Sub
End Class
