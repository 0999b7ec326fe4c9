' Stand-in for MacGen.XmlSettings.AppSettings: a section/key/value store saved as an XML file
' named after the store (<name>.xml in the application's base folder).
Imports System.IO
Imports System.Xml

Namespace MacGen.XmlSettings
    Public Class AppSettings
        Private ReadOnly FileName As String

        Public Sub New(ByVal name As String)
            FileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name & ".xml")
        End Sub

        Private Function Load() As XmlDocument
            Dim doc As New XmlDocument
            If File.Exists(FileName) Then doc.Load(FileName) Else doc.AppendChild(doc.CreateElement("settings"))
            Return doc
        End Function

        Private Shared Function Find(ByVal doc As XmlDocument, ByVal section As String, ByVal key As String) As XmlElement
            For Each node As XmlElement In doc.DocumentElement.SelectNodes("item")
                If node.GetAttribute("section") = section AndAlso node.GetAttribute("key") = key Then Return node
            Next
            Return Nothing
        End Function

        Public Sub SetVal(ByVal section As String, ByVal key As String, ByVal value As String)
            SyncLock GetType(AppSettings)
                Dim doc = Load()
                Dim node = Find(doc, section, key)
                If node Is Nothing Then
                    node = doc.CreateElement("item")
                    node.SetAttribute("section", section)
                    node.SetAttribute("key", key)
                    doc.DocumentElement.AppendChild(node)
                End If
                node.InnerText = If(value, "")
                doc.Save(FileName)
            End SyncLock
        End Sub

        Public Function GetVal(ByVal section As String, ByVal key As String) As Object
            SyncLock GetType(AppSettings)
                Dim node = Find(Load(), section, key)
                If node Is Nothing Then Return ""
                Return node.InnerText
            End SyncLock
        End Function
    End Class
End Namespace
