''' <summary>
''' 追加をするとテキストファイルにエラーを流し込んでくれる
''' </summary>
''' <remarks></remarks>
Public Class FileHelper
    ''' <summary>
    ''' エラーログに書き込む
    ''' </summary>
    ''' <param name="fname">ファイル名</param>
    ''' <param name="text"></param>
    ''' <remarks>debug,release両対応</remarks>
    Public Sub AppendLine(ByVal fname As String, ByVal text As String)

        ' Each entry is written after a CRLF, so entries are separated but the file never ends
        ' with a line break; the first entry of a new file gets no leading CRLF.
        If File.Exists(fname) Then
            Dim sr As New System.IO.StreamWriter(fname, True, System.Text.Encoding.GetEncoding("shift_jis"))
            sr.Write(vbCrLf & text)
            sr.Close()
        Else
            WriteText(fname, text)
        End If

    End Sub

    ''' <summary>
    ''' 新規に起動した時に新しくテキストを建て直す
    ''' </summary>
    ''' <param name="fname"></param>
    ''' <param name="text"></param>
    ''' <remarks></remarks>
    Public Sub WriteText(ByVal fname As String, ByVal text As String)

        ' Overwrites any existing file, using Shift_JIS like AppendLine.
        Dim sr As New System.IO.StreamWriter(fname, False, Encoding.GetEncoding("shift_jis"))
        sr.Write(text)
        sr.Close()

    End Sub

    ''' <summary>
    ''' ファイルの削除
    ''' </summary>
    ''' <param name="fname">ファイル名</param>
    ''' <remarks></remarks>
    Public Sub DeleteFile(ByVal fname As String)

        IO.File.Delete(fname)

    End Sub

    ''' <summary>
    ''' ファイルの有無を調べる
    ''' </summary>
    ''' <param name="fname">ファイル名</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FileExists(ByVal fname As String) As Boolean

        Return IO.File.Exists(fname)

    End Function

    Public Function DirectoryExists(ByVal fname As String) As Boolean

        Return Directory.Exists(fname)

    End Function

    ''' <summary>
    ''' ファイルの内容を読み込む
    ''' </summary>
    ''' <param name="fname">ファイル名</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadBytesRange(ByVal fname As String, ByVal lenb As Long) As Byte()

        Dim stream As System.IO.FileStream
        stream = New IO.FileStream(fname, IO.FileMode.Open, IO.FileAccess.Read)
        ' Returns the first lenb bytes; if the file is shorter, the rest of the array stays zero.
        ' An lenb of 0 gives an empty array.
        Dim dt() As Byte = New Byte(CInt(lenb - 1)) {}
        stream.Read(dt, 0, CInt(lenb))
        stream.Close()
        Return dt

    End Function

    ''' <summary>
    ''' ファイルの内容を読み込む
    ''' </summary>
    ''' <param name="fname">ファイル名</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReadAllBytes(ByVal fname As String) As Byte()

        Dim stream As System.IO.FileStream
        stream = New IO.FileStream(fname, IO.FileMode.Open, IO.FileAccess.Read)
        ' The length is converted with CInt, so files of 2 GB or more overflow.
        Dim dt() As Byte = New Byte(CInt(stream.Length - 1)) {}
        stream.Read(dt, 0, CInt(stream.Length))
        stream.Close()
        Return dt

    End Function

    ''' <summary>
    ''' ファイルを置くフォルダを作成する
    ''' </summary>
    ''' <param name="fname">ファイル名</param>
    Public Sub CreateFolder(ByVal fname As String)

        Directory.CreateDirectory(Path.GetDirectoryName(fname))

    End Sub

    ''' <summary>
    ''' バイト列をファイルに書き込む(上書き)
    ''' </summary>
    Public Sub WriteFile(ByVal fname As String, ByVal data() As Byte)

        File.WriteAllBytes(fname, data)

    End Sub

    ''' <summary>
    ''' ファイルの作成日時を取得する
    ''' </summary>
    ''' <param name="fname">ファイル名</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFileCreationTime(ByVal fname As String) As Date

        ' For a missing file these time getters return a fixed placeholder time instead of
        ' throwing.
        Return IO.File.GetCreationTime(fname)

    End Function

    ''' <summary>
    ''' ファイルの最終更新日時を取得する
    ''' </summary>
    ''' <param name="fname">ファイル名</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFileLastWriteTime(ByVal fname As String) As Date

        Return IO.File.GetLastWriteTime(fname)

    End Function

    ''' <summary>
    ''' ファイルの最終アクセス日時を取得する
    ''' </summary>
    ''' <param name="fname">ファイル名</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFileLastAccessTime(ByVal fname As String) As Date

        Return IO.File.GetLastAccessTime(fname)

    End Function

End Class
