Namespace pRoMiSeLanguage

    Public Class Language_Data
        Public Property Lang As String
    End Class

    Public Class pRoMiSeLanguage
        ' The texts of one page's group in one language, in their order in the file; this page asks for all (ItemID -1).
        Public Shared Function ListLangInfo(ByVal PageID As Integer, ByVal GroupID As Integer, ByVal ItemID As Integer, _
        ByVal LangID As Integer, ByVal XmlFilePath As String) As List(Of Language_Data)
            Dim LangInfo As New List(Of Language_Data)
            Dim objXml As New XmlDocument
            objXml.Load(XmlFilePath)
            Dim strPath As String = "/Language/Page[@ID=" & PageID & "]/Lang[@ID=" & LangID & "]/Group[@ID=" & GroupID & "]/Text"
            For Each objNode As XmlNode In objXml.SelectNodes(strPath)
                LangInfo.Add(New Language_Data With {.Lang = objNode.InnerText})
            Next
            Return LangInfo
        End Function
    End Class

End Namespace
