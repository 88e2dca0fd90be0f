''' <summary>
''' Fills the shared image cache from the PNG files in the startup folder's Data\Images directory.
''' </summary>
Public Class ImageLoader
    ''' <summary>
    ''' Data\Images\ の PNG をすべて、拡張子を除いたファイル名をキーに画像キャッシュへ登録します。
    ''' フォルダがないか PNG が一枚もなければ False を返します。
    ''' </summary>
    Public Function LoadImages() As Boolean
        Dim folder As String = Application.StartupPath & "\Data\Images"
        If Not Globals.Files.DirectoryExists(folder) Then Return False
        Dim files() As String = IO.Directory.GetFiles(folder, "*.png")
        For Each png As String In files
            ' The cache ignores a name it already holds and keeps the first image.
            Globals.Images.AddImage(IO.Path.GetFileNameWithoutExtension(png), Helpers.BytesToBitmap(Globals.Files.ReadAllBytes(png)))
        Next
        Return files.Length > 0
    End Function
End Class
