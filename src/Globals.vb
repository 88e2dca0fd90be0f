''' <summary>
''' Holds the program-wide shared objects, builds the column layouts of each table group, and
''' supplies a name-keyed image cache and a sound manager that drives the native stools.dll
''' functions declared at the end. The shared fields start as Nothing and must be assigned at
''' startup; BuildTableLayouts needs both Table and Images. ImageCache and SoundManager each keep a
''' Microsoft.VisualBasic.Collection keyed by name, and their lookups fall back to a default value
''' instead of throwing when a name is missing. SoundManager remembers one looping Ogg track in
''' m_NowPlaying, while each SoundTrack loads its bytes into the native library as soon as it is
''' constructed.
''' </summary>
Module Globals
    Public Images As ImageCache
    Public Sounds As SoundManager
    Public Files As FileHelper
    Public World As WorldState
    Public Party As GameState
    Public Economy As SaveData
    Public Table As Helpers.HeaderCollection
    Public MainForm As MainWindow
    Public Settings As SettingsStore
    Public AppTitle As String = "王国を作ろうⅡ"
    Public IsReady As Boolean = False
    ''' <summary>
    ''' Evaluated once when the module is first used, so the log sits in the executable's folder
    ''' whatever the current directory is.
    ''' </summary>
    Public LogPath As String = Application.StartupPath & "\log.txt" 'ログファイル
#Region "clsVBSplitterTabDef"
    ''' <summary>
    ''' Each table block starts with SetGroupName, then AddImageHeader and its text columns, and
    ''' ends with AddSeparator("ID"). The final block has no separator. Keep that order when adding
    ''' a table.
    ''' </summary>
    Public Sub BuildTableLayouts()
        ' Table and Images must both be assigned before this runs; With on a Nothing Table throws
        ' NullReferenceException at the first call.
        With Table
            ' A missing チェック image does not fail here: GetImage returns a new 1x1 bitmap, and that
            ' is passed on instead.
            .SetCheckImage(Images.GetImage("チェック"), 20)
            .SetGroupName("test")
            .AddImageHeader()
            .AddTextHeader("Header1", 120, StringAlignment.Center)
            ' The only bar column; every other data column in these groups is added as text.
            .AddBarHeader("Header2", 100, StringAlignment.Far)
            .AddSeparator("ID")
            .SetGroupName("Unit")
            .AddImageHeader()
            .AddTextHeader("ユニット名", 120, StringAlignment.Center)
            .AddTextHeader("攻撃", 50, StringAlignment.Far)
            .AddTextHeader("防御", 50, StringAlignment.Far)
            .AddTextHeader("命中", 50, StringAlignment.Far)
            .AddTextHeader("回避", 50, StringAlignment.Far)
            .AddTextHeader("速度", 50, StringAlignment.Far)
            .AddTextHeader("探索", 50, StringAlignment.Far)
            .AddTextHeader("コスト", 50, StringAlignment.Far)
            .AddSeparator("ID")
            .SetGroupName("Item")
            .AddImageHeader()
            .AddTextHeader("アイテム名", 120, StringAlignment.Center)
            .AddTextHeader("種類", 100, StringAlignment.Center)
            .AddTextHeader("威力", 50, StringAlignment.Far)
            .AddTextHeader("コスト", 50, StringAlignment.Far)
            .AddTextHeader("期間", 50, StringAlignment.Far)
            .AddTextHeader("数量", 50, StringAlignment.Far)
            .AddSeparator("ID")
            .SetGroupName("探索")
            .AddImageHeader()
            .AddTextHeader("ユニット名", 120, StringAlignment.Center)
            .AddTextHeader("攻撃", 50, StringAlignment.Far)
            .AddTextHeader("防御", 50, StringAlignment.Far)
            .AddTextHeader("命中", 50, StringAlignment.Far)
            .AddTextHeader("回避", 50, StringAlignment.Far)
            .AddTextHeader("速度", 50, StringAlignment.Far)
            .AddTextHeader("探索", 50, StringAlignment.Far)
            .AddSeparator("ID")
            .SetGroupName("建設")
            .AddImageHeader()
            .AddTextHeader("改善名", 100, StringAlignment.Center)
            .AddTextHeader("食料", 50, StringAlignment.Far)
            .AddTextHeader("資源", 50, StringAlignment.Far)
            .AddTextHeader("資金", 50, StringAlignment.Far)
            .AddTextHeader("コスト", 50, StringAlignment.Far)
            .AddTextHeader("期間", 50, StringAlignment.Far)
            .AddSeparator("ID")
            .SetGroupName("装備")
            .AddImageHeader()
            .AddTextHeader("アイテム名", 120, StringAlignment.Center)
            .AddTextHeader("威力", 50, StringAlignment.Far)
            .AddTextHeader("数量", 50, StringAlignment.Far)
            .AddSeparator("ID")
            .SetGroupName("装飾品")
            .AddImageHeader()
            .AddTextHeader("アイテム名", 120, StringAlignment.Center)
            .AddTextHeader("効果", 170, StringAlignment.Center)
            .AddTextHeader("数量", 50, StringAlignment.Far)
            .AddSeparator("ID")
            .SetGroupName("ゲームデータ")
            .AddImageHeader()
            ' Unnamed 25-pixel text column placed before the 王国暦 column.
            .AddTextHeader("", 25, StringAlignment.Far)
            .AddTextHeader("王国暦", 120, StringAlignment.Center)
            .AddTextHeader("人口", 70, StringAlignment.Far)
            .AddTextHeader("食料", 70, StringAlignment.Far)
            .AddTextHeader("資源", 70, StringAlignment.Far)
            .AddTextHeader("資金", 70, StringAlignment.Far)
            .AddTextHeader("記録日時", 160, StringAlignment.Far)
            .AddTextHeader("プレイ時間", 160, StringAlignment.Far)
        End With
    End Sub
#End Region
End Module

    ''' <summary>
    ''' Stores bitmaps by name as CachedImage entries; every lookup catches its own errors, so a bad
    ''' name never throws to the caller.
    ''' </summary>
    Public Class ImageCache
        ''' <summary>
        ''' VB Collection keyed by Name; its string keys compare without regard to case, so "Map"
        ''' and "map" are the same entry.
        ''' </summary>
        Private entries As Collection
        ''' <summary>
        ''' A name already present makes Collection.Add throw, which is swallowed, so the first
        ''' image stored under a name is kept and the new one is dropped.
        ''' </summary>
        Public Sub AddImage(ByVal Name As String, ByRef Image As Bitmap)
            Dim entry As New CachedImage(Name, Image)
            Try
                entries.Add(entry, Name)
            Catch

            End Try
        End Sub
        ''' <summary>
        ''' Returns the cached bitmap itself, so MakeTransparent on it shows in every later
        ''' GetImage; an unknown name yields a brand-new 1x1 bitmap on each call.
        ''' </summary>
        Public Function GetImage(ByVal Name As String) As Bitmap
            Try
                Dim entry As CachedImage = entries.Item(Name)
                Return entry.Picture
            Catch ie As Exception
                Return New Bitmap(1, 1)
            End Try
        End Function
        ''' <summary>
        ''' Keys transparency on the colour of the top-left pixel; unknown names are silently
        ''' ignored.
        ''' </summary>
        Public Sub MakeImageTransparent(ByVal Name As String)
            Try
                Dim entry As CachedImage = entries.Item(Name)
                entry.MakeTransparent()
            Catch ie As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Same lookup as the overload above but with an explicit colour, so the image's corner
        ''' pixel plays no part.
        ''' </summary>
        Public Sub MakeImageTransparent(ByVal Name As String, ByVal Color As Color)
            Try
                Dim entry As CachedImage = entries.Item(Name)
                entry.MakeTransparent(Color)
            Catch ie As Exception

            End Try
        End Sub
        ''' <summary>
        ''' An unknown name ends in the empty Catch and the function falls through, returning the
        ''' default Size of 0 by 0.
        ''' </summary>
        Public Function GetImageSize(ByVal Name As String) As Size
            Try
                Dim entry As CachedImage = entries.Item(Name)
                Return entry.GetImageSize
            Catch ie As Exception

            End Try
        End Function

        Public Sub New()
            entries = New Collection
        End Sub
    End Class
    ''' <summary>
    ''' 画素情報格納クラス
    ''' </summary>
    Public Class CachedImage
        ''' <summary>
        ''' Holds the reference the caller passed, not a copy, so the caller and the cache share one
        ''' bitmap.
        ''' </summary>
        Private storedBitmap As Bitmap
        Private storedName As String
        ''' <summary>
        ''' Every pixel matching pixel (0,0) becomes transparent in place; for a sprite on a magenta
        ''' field with a magenta corner, all magenta pixels vanish, including any inside the sprite.
        ''' </summary>
        Public Sub MakeTransparent()
            Dim col1 As Color
            col1 = storedBitmap.GetPixel(0, 0)
            storedBitmap.MakeTransparent(col1)
        End Sub
        Public Sub MakeTransparent(ByVal Color As Color)
            storedBitmap.MakeTransparent(Color)
        End Sub
        Public ReadOnly Property Picture() As Bitmap
            Get
                Picture = storedBitmap
            End Get
        End Property
        Public Function GetImageSize() As Size
            Return storedBitmap.Size
        End Function
        ''' <summary>
        ''' 格納名称の取得
        ''' </summary>
        Public ReadOnly Property Name() As String
            Get
                Name = storedName
            End Get
        End Property
        Public Sub New(ByVal Name As String, ByRef Bmp As Bitmap)
            storedBitmap = Bmp
            storedName = Name
        End Sub
    End Class
    ''' <summary>
    ''' サウンドクラス
    ''' </summary>
    Public Class SoundManager
        ''' <summary>
        ''' Keyed by name; an entry's position, starting at 1, is also its native handle.
        ''' </summary>
        Private SoundContainer As Collection
        ''' <summary>
        ''' Volume used when a Raw sound plays; 0 makes Play skip Raw sounds entirely.
        ''' </summary>
        Private m_DefaultVolume As Integer
        ''' <summary>
        ''' Volume applied to Ogg tracks; 0 makes Play ignore Ogg requests.
        ''' </summary>
        Private m_Volume As Integer
        ''' <summary>
        ''' Name of the Ogg track Play last started; cleared only when StopPlaying finds an Ogg
        ''' track playing.
        ''' </summary>
        Private m_NowPlaying As String

        Public Property DefaultVolume() As Integer
            Get
                DefaultVolume = m_DefaultVolume
            End Get
            Set(ByVal value As Integer)
                m_DefaultVolume = value
            End Set
        End Property
        ''' <summary>
        ''' 再生中のボリューム変更(0-100)
        ''' </summary>
        Public Property Volume() As Integer
            Get
                Volume = m_Volume
            End Get
            Set(ByVal value As Integer)
                ' Applies to the Ogg track now playing; any other track gets the volume when Play
                ' starts it.
                m_Volume = value
                Dim Sound As SoundTrack
                ' The search ends at the first match, so at most one native volume call is made
                ' per set.
                For Each Sound In SoundContainer
                    If Sound.Kind = SoundTrack.SoundKind.Ogg AndAlso Sound.Name = m_NowPlaying Then
                        STSetVolume(Sound.Handle, m_Volume)
                        Exit Property
                    End If
                Next
            End Set
        End Property
        ''' <summary>
        ''' 再生中のサウンドを停止
        ''' </summary>
        Public Sub StopPlaying()
            ' Stops the first Ogg track for which STNumPlaying returns 1 and clears m_NowPlaying;
            ' Raw sounds keep playing, and if no Ogg track qualifies m_NowPlaying keeps its old
            ' value.
            Dim Sound As SoundTrack
            For Each Sound In SoundContainer
                If Sound.Kind = SoundTrack.SoundKind.Ogg Then
                    If STNumPlaying(Sound.Handle) = 1 Then
                        STStop(Sound.Handle, 0) 'サウンドを止める
                        m_NowPlaying = ""
                        Exit Sub
                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' 再生中かどうかをチェック
        ''' </summary>
        Public Function IsPlaying(ByVal Name As String) As Boolean
            ' Any failure, such as an unknown name, counts as not playing; unlike StopPlaying this
            ' also checks Raw sounds.
            Dim playing As Boolean = False
            Dim Sound As SoundTrack
            Try
                Sound = SoundContainer.Item(Name)
                If STNumPlaying(Sound.Handle) = 1 Then
                    playing = True
                End If
            Catch

            End Try
            Return playing
        End Function
        ''' <summary>
        ''' 追加した音データの再生
        ''' </summary>
        Public Sub Play(ByVal Name As String)
            ' An empty name is a no-op, so callers can pass "" to mean no sound.
            If Name = "" Then Exit Sub
            Dim Sound As SoundTrack
            For Each Sound In SoundContainer
                With Sound
                    If .Name = Name Then
                        If .Kind = SoundTrack.SoundKind.Ogg Then
                            ' With Volume at 0 an Ogg request changes nothing: the current track
                            ' keeps looping and m_NowPlaying stays as it was.
                            If m_Volume > 0 Then
                                ' The old track is stopped before the new one's volume is set and
                                ' its loop starts, so two tracked Ogg loops do not overlap.
                                StopPlaying()
                                STSetVolume(.Handle, m_Volume)
                                .Play(m_DefaultVolume)
                                m_NowPlaying = .Name
                            End If
                        Else
                            If m_DefaultVolume > 0 Then
                                .Play(m_DefaultVolume)
                            End If
                        End If
                        ' Collection keys are unique, so the first name match is the only one.
                        Exit Sub
                    End If
                End With
            Next
        End Sub
        ''' <summary>
        ''' 音データの追加(ストリームでbyte[]を渡す)
        ''' </summary>
        ''' <param name="Name">呼出し名</param>
        ''' <param name="Bytes">byte[]データ</param>
        ''' <param name="Type">サウンドタイプ</param>
        ''' <param name="OggLength">Oggデータのバイト数</param>
        Public Function LoadSound(ByVal Name As String, ByRef Bytes() As Byte, ByVal Type As SoundTrack.SoundKind, Optional ByVal OggLength As Integer = 0) As Object
            ' Returns a boxed Boolean, True once the SoundTrack is built and added to the
            ' container; any exception, such as an empty byte array or a duplicate name, leaves
            ' False.
            Dim ret As Object = False
            Dim pcSound As SoundTrack
            Try
                ' The handle is Count + 1 at load time: the first sound gets 1 and the third gets
                ' 3, matching its position in the container.
                pcSound = New SoundTrack(Name, SoundContainer.Count + 1, Bytes, Type, OggLength)
                SoundContainer.Add(pcSound, Name)
                ret = True
            Catch ie As Exception
            End Try
            Return ret
        End Function

        Public Sub New()
            Me.SoundContainer = New Collection
            ' Both volumes start at 50, on the 0-100 scale that the Volume property documents.
            Me.m_DefaultVolume = 50
            Me.m_Volume = 50
        End Sub
    End Class

    ''' <summary>
    ''' Pairs a sound's name and kind with its native handle; the fields are set only in the
    ''' constructor, which also loads the data into the native library.
    ''' </summary>
    Public Class SoundTrack
        Private m_Handle As Integer
        Private m_Name As String
        Private m_Kind As SoundKind

        Public ReadOnly Property Name() As String
            Get
                Name = m_Name
            End Get
        End Property
        Public ReadOnly Property Handle() As Integer
            Get
                Handle = m_Handle
            End Get
        End Property
        Public ReadOnly Property Kind() As SoundKind
            Get
                Kind = m_Kind
            End Get
        End Property

        ''' <summary>
        ''' ID becomes the native handle. Bytes(0) is passed by reference, so the library gets the
        ''' start of the array, and an empty array throws IndexOutOfRangeException. OggLength is used
        ''' only for Ogg.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal ID As Integer, ByRef Bytes() As Byte, ByVal Type As SoundKind, Optional ByVal OggLength As Integer = 0)
            m_Name = Name
            m_Handle = ID
            m_Kind = Type
            If m_Kind = SoundKind.Ogg Then
                STReadOggBytes(m_Handle, Bytes(0), OggLength, 0)
            Else
                STReadBytes(m_Handle, Bytes(0), ModeBytes)
            End If
        End Sub

        ''' <summary>
        ''' Ogg music loops under the volume the manager has just set; other kinds play once at Volume.
        ''' </summary>
        Public Sub Play(ByVal Volume As Integer)
            If m_Kind = SoundKind.Ogg Then
                STLoop(m_Handle)
            Else
                STSetVolume(m_Handle, Volume)
                ' Volume is set just before each play, so a change to DefaultVolume applies from
                ' the next Raw play on.
                STPlay(m_Handle)
            End If
        End Sub

        ''' <summary>
        ''' Chooses both the native read call in the constructor and whether Play loops or plays
        ''' once.
        ''' </summary>
        Public Enum SoundKind
            Ogg = 1
            Raw = 2
        End Enum
    End Class

    ''' <summary>
    ''' DLL基本関数
    ''' </summary>
    Module StoolsInterop
        ''' <summary>
        ''' ModeBytes is the mode that SoundTrack passes to STReadBytes for Raw sounds.
        ''' </summary>
        Public Const ModeOgg As Integer = 1
        Public Const ModeBytes As Integer = 2

        Public Declare Function STInit Lib "stools.dll" (ByVal n1 As Int32, ByVal n2 As Int32) As Int32
        Public Declare Function STEnd Lib "stools.dll" () As Int32
        ''' <summary>
        ''' Declare with no charset modifier marshals String arguments as ANSI, so file names go
        ''' through the system code page.
        ''' </summary>
        Public Declare Function STReadFile Lib "stools.dll" (ByVal n1 As Int32, ByVal s1 As String, ByVal n2 As Int32) As Int32
        Public Declare Function STReadBytes Lib "stools.dll" (ByVal n1 As Int32, ByRef s1 As Byte, ByVal n2 As Int32) As Int32
        Public Declare Function STPlay Lib "stools.dll" (ByVal n1 As Int32) As Int32
        Public Declare Function STPlayEx Lib "stools.dll" (ByVal n1 As Int32, ByVal n2 As Int32, ByVal n3 As Int32, ByVal n4 As Int32) As Int32
        Public Declare Function STLoop Lib "stools.dll" (ByVal n1 As Int32) As Int32
        Public Declare Function STStop Lib "stools.dll" (ByVal n1 As Int32, ByVal n2 As Int32) As Int32
        Public Declare Function STPitch Lib "stools.dll" (ByVal n1 As Int32, ByVal n2 As Int32) As Int32
        Public Declare Function STSetPitch Lib "stools.dll" (ByVal n1 As Int32, ByVal n2 As Int32) As Int32
        Public Declare Function STGetPitch Lib "stools.dll" (ByVal n1 As Int32) As Int32
        Public Declare Function STPan Lib "stools.dll" (ByVal n1 As Int32, ByVal n2 As Int32) As Int32
        Public Declare Function STSetPan Lib "stools.dll" (ByVal n1 As Int32, ByVal n2 As Int32) As Int32
        Public Declare Function STVolume Lib "stools.dll" (ByVal n1 As Int32, ByVal n2 As Int32) As Int32
        Public Declare Function STSetVolume Lib "stools.dll" (ByVal n1 As Int32, ByVal n2 As Int32) As Int32
        Public Declare Function STGetPosition Lib "stools.dll" (ByVal n1 As Int32) As Int32
        Public Declare Function STSetPosition Lib "stools.dll" (ByVal n1 As Int32, ByVal n2 As Int32) As Int32
        Public Declare Function STGetBufferSize Lib "stools.dll" (ByVal n1 As Int32) As Int32
        Public Declare Function STNumPlaying Lib "stools.dll" (ByVal n1 As Int32) As Int32
        Public Declare Function STCreateBuffer Lib "stools.dll" (ByVal n1 As Int32, ByVal n2 As Int32, ByVal n3 As Int32, _
                                                           ByVal n4 As Int32, ByVal n5 As Int32, ByVal n6 As Int32, ByVal n7 As Int32) As Int32
        Public Declare Function STDeleteBuffer Lib "stools.dll" (ByVal n1 As Int32) As Int32
        ''' <summary>
        ''' nCur and nWri are ByRef Int32, so the native function writes its results back into the
        ''' caller's variables.
        ''' </summary>
        Public Declare Function STGetPosition2 Lib "stools.dll" (ByVal n1 As Int32, ByVal n2 As Int32, ByRef nCur As Int32, ByRef nWri As Int32) As Int32
        'MP3
        Public Declare Function STReadMP3File Lib "stools.dll" (ByVal n1 As Int32, ByVal s1 As String, ByVal n2 As Int32) As Int32
        Public Declare Function STReadMP3Bytes Lib "stools.dll" (ByVal n1 As Int32, ByRef b1 As Byte, ByVal n2 As Int32, ByVal n3 As Int32) As Int32
        'OGG
        Public Declare Function STReadOggFile Lib "stools.dll" (ByVal n1 As Int32, ByVal s1 As String, ByVal n2 As Int32) As Int32
        Public Declare Function STReadOggBytes Lib "stools.dll" (ByVal n1 As Int32, ByRef b1 As Byte, ByVal n2 As Int32, ByVal n3 As Int32) As Int32

        Public Enum ResultCode
            Success = 0
            Error1 = -1
            Error2 = -2
            Error3 = -3
            Error4 = -4
            Error5 = -5
            Error6 = -6
            Error7 = -7
            Error8 = -8
            Error9 = -9
            Error256 = -256
            Error257 = -257
            Error512 = -512
            Error513 = -513
        End Enum
    End Module
