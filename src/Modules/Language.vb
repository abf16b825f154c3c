Namespace pRoMiSeLanguage

    Public Class Language_Data
        Public Lang As String
    End Class

    Public Class pRoMiSeLanguage
        'ข้อความของ page และ group ตามลำดับในไฟล์ ในภาษา langID (textID = -1 คือทุกข้อความ)
        Public Shared Function ListLangInfo(ByVal pageID As Integer, ByVal groupID As Integer, ByVal textID As Integer, ByVal langID As Integer, ByVal langFile As String) As List(Of Language_Data)
            Dim doc As New System.Xml.XmlDocument
            doc.LoadXml(File.ReadAllText(langFile))
            Dim ls As New List(Of Language_Data)
            ' Each text is taken from the attribute "L" plus langID, for example L2, and a missing
            ' attribute gives an empty string. IDs are compared as strings, so "01" does not match
            ' textID 1. The file is read on every call.
            For Each t As System.Xml.XmlElement In doc.SelectNodes(String.Format("/Language/Page[@ID={0}]/Group[@ID={1}]/Text", pageID, groupID))
                If textID = -1 OrElse t.GetAttribute("ID") = CStr(textID) Then
                    ls.Add(New Language_Data With {.Lang = t.GetAttribute("L" & langID)})
                End If
            Next
            Return ls
        End Function
    End Class

End Namespace
