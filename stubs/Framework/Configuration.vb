' Stand-in for the maker's QUALERA.MIS.Configuration store, which can't be had: parameters are kept
' per object type and ID in one XML file each, in the folder named by the environment variable
' QUALERA_CONFIG_DIR (by default QUALERA/Configuration under the local application data folder), so
' another process reads what one saved.
Imports System.IO
Imports System.Xml

Namespace QUALERA.MIS

    Public Class Configuration

        Private _objectType As String = ""
        Private _objectID As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal objectType As String, ByVal objectID As String)
            _objectType = objectType
            _objectID = objectID
        End Sub

        Public Property ObjectType() As String
            Get
                Return _objectType
            End Get
            Set(ByVal Value As String)
                _objectType = Value
            End Set
        End Property

        Public Property ObjectID() As String
            Get
                Return _objectID
            End Get
            Set(ByVal Value As String)
                _objectID = Value
            End Set
        End Property

        Private Function FilePath() As String
            Dim folder As String = Environment.GetEnvironmentVariable("QUALERA_CONFIG_DIR")
            If String.IsNullOrEmpty(folder) Then
                folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "QUALERA", "Configuration")
            End If
            Directory.CreateDirectory(folder)
            Dim name As String = (_objectType & "." & _objectID).ToUpperInvariant()
            For Each c As Char In Path.GetInvalidFileNameChars()
                name = name.Replace(c, "_"c)
            Next
            Return Path.Combine(folder, name & ".xml")
        End Function

        Private Function Load() As XmlDocument
            Dim doc As New XmlDocument()
            Dim file As String = FilePath()
            If IO.File.Exists(file) Then
                doc.Load(file)
            Else
                doc.AppendChild(doc.CreateElement("parameters"))
            End If
            Return doc
        End Function

        Public Function GetParam(ByVal name As String) As Object
            Return GetParam(name, Nothing)
        End Function

        Public Function GetParam(ByVal name As String, ByVal defaultValue As Object) As Object
            Dim node As XmlElement = Find(Load(), name)
            If node Is Nothing Then Return defaultValue
            Dim text As String = node.InnerText
            Select Case node.GetAttribute("type")
                Case "Int32" : Return Integer.Parse(text, Globalization.CultureInfo.InvariantCulture)
                Case "Boolean" : Return Boolean.Parse(text)
                Case "Byte[]" : Return Convert.FromBase64String(text)
                Case Else : Return text
            End Select
        End Function

        Public Sub SetParam(ByVal name As String, ByVal value As Integer)
            Store(name, "Int32", value.ToString(Globalization.CultureInfo.InvariantCulture))
        End Sub

        Public Sub SetParam(ByVal name As String, ByVal value As String)
            Store(name, "String", value)
        End Sub

        Public Sub SetParam(ByVal name As String, ByVal value As Boolean)
            Store(name, "Boolean", value.ToString())
        End Sub

        Public Sub SetParam(ByVal name As String, ByVal value As Byte())
            Store(name, "Byte[]", Convert.ToBase64String(value))
        End Sub

        Private Shared Function Find(ByVal doc As XmlDocument, ByVal name As String) As XmlElement
            For Each node As XmlElement In doc.DocumentElement.ChildNodes
                If String.Equals(node.GetAttribute("name"), name, StringComparison.OrdinalIgnoreCase) Then Return node
            Next
            Return Nothing
        End Function

        Private Sub Store(ByVal name As String, ByVal type As String, ByVal text As String)
            SyncLock GetType(Configuration)
                Dim doc As XmlDocument = Load()
                Dim node As XmlElement = Find(doc, name)
                If node Is Nothing Then
                    node = doc.CreateElement("param")
                    node.SetAttribute("name", name)
                    doc.DocumentElement.AppendChild(node)
                End If
                node.SetAttribute("type", type)
                node.InnerText = If(text, "")
                doc.Save(FilePath())
            End SyncLock
        End Sub

    End Class

End Namespace
