''' <summary>
''' Reads the game data file and passes each numbered section's body to the world, party and economy
''' loaders, always in that order.
''' </summary>
Public Class GameDataLoader
    ''' <summary>
    ''' ゲームデータ(Data\gamedata.txt, UTF-8)を読み込みます。"[n]" だけの行が節 n (0～13) を始め、
    ''' 各節の本文を三つの読込先へ渡します。読込先は自分の節番号以外を無視します。
    ''' </summary>
    ''' <param name="title">未使用(暗号化はしない)</param>
    Public Sub LoadGameData(ByVal title As String)
        Dim path As String = Application.StartupPath & "\Data\gamedata.txt"
        ' 改行は CRLF/LF/CR のどれでも CR にそろえる(読込先は CR で行を分け、空行を飛ばす)
        Dim text As String = IO.File.ReadAllText(path).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCr)
        ' Prepending CR lets a header on the file's first line split like the others, so each
        ' piece starts with its section number, e.g. "3]" followed by that section's lines.
        For Each section As String In Split(vbCr & text, vbCr & "[")
            Dim i As Integer = section.IndexOf("]"c)
            If i > 0 Then
                Dim n As Integer = CInt(section.Substring(0, i))
                Dim body As String = section.Substring(i + 1)
                Globals.World.LoadDataSection(n, body)
                Globals.Party.LoadDataSection(n, body)
                Globals.Economy.LoadRecords(n, body)
            End If
        Next
    End Sub
End Class
