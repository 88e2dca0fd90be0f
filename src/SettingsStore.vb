''' <summary>
''' Keeps string settings in memory and stores them as an XML file whose Setting root holds one List
''' element per entry, a Key child followed by a Value child. Load records the path and reads the
''' file if it exists; Save writes every entry back to that path. The default Item property reads
''' unknown keys as an empty string, so ContainsKey is how to tell a missing key from a stored empty
''' value.
''' </summary>
Public Class SettingsStore
    Private settings As New Dictionary(Of String, String)
    Private filePath As String

    '設定XMLファイルからデータをセットする
    Public Function Load(ByVal path As String) As Boolean
        '保存先を決定
        filePath = path

        'ファイルが存在すれば
        If IO.File.Exists(path) Then
            Dim doc As XmlDocument
            Dim root As XmlElement
            Dim node As XmlNode
            Dim nodes As XmlNodeList
            Dim key As String
            Dim value As String

            'XMLを開く
            doc = New XmlDocument()
            ' With no resolver, loading does not fetch external DTDs or entities.
            doc.XmlResolver = Nothing
            doc.Load(path)
            root = doc.DocumentElement

            'リストタグを全て取得
            nodes = doc.SelectNodes("Setting/" & "List")
            For Each node In nodes
                '子要素のInnerTextをセット
                key = node.ChildNodes.Item(0).InnerText
                value = node.ChildNodes.Item(1).InnerText
                ' A key that repeats in the file or was already set before loading keeps the
                ' value read last.
                Me.settings(key) = value
            Next node

            ' True even when the file held no List elements.
            Return True
        Else
            ' The path is still kept here, so a later Save creates the file.
            Return False
        End If
    End Function

    Public Sub Save()
        ' Nothing compares equal to "" in Visual Basic, so this also skips saving before Load has
        ' set a path.
        If filePath = "" Then Exit Sub

        'XmlDocumentオブジェクトの生成
        Dim doc As New XmlDocument()
        Dim declaration As XmlDeclaration
        declaration = doc.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
        doc.AppendChild(declaration)

        'Rootとなるタグ作成
        Dim root As XmlElement
        root = doc.CreateElement("Setting")

        Dim listElement As XmlElement
        Dim keyElement As XmlElement
        Dim valueElement As XmlElement
        Dim key As String
        Dim value As String
        For Each key In Me.settings.Keys
            listElement = doc.CreateElement("List")
            value = Me.settings.Item(key)
            keyElement = doc.CreateElement("Key")
            keyElement.InnerText = key
            valueElement = doc.CreateElement("Value")
            valueElement.InnerText = value
            listElement.AppendChild(keyElement)
            listElement.AppendChild(valueElement)
            root.AppendChild(listElement)
        Next

        doc.AppendChild(root)
        ' Only an XmlException is caught and ignored; the method then returns without reporting
        ' it.
        Try
            doc.Save(filePath)
        Catch ex As XmlException
        End Try
    End Sub

    Public Function ContainsKey(ByVal key As String) As Boolean
        Return Me.settings.ContainsKey(key)
    End Function

    Default Public Property Item(ByVal key As String) As String
        Get
            If Me.settings.ContainsKey(key) Then
                Return Me.settings.Item(key)
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            ' Adds the key if absent, otherwise replaces its value.
            If Me.settings.ContainsKey(key) Then
                Me.settings.Item(key) = Value
            Else
                Me.settings.Add(key, Value)
            End If
        End Set
    End Property
End Class
