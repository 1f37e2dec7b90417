' Stand-in for System.DirectoryServices as it reaches IIS's metabase through IIS:// paths, since IIS
' can't run here. The metabase is the XML file that the setting IIS_METABASE names: nested Key
' elements, each with its Name, its Class and its properties as attributes.
Imports System.Xml

Public Class DirectoryEntry
    Inherits System.ComponentModel.Component
    Private ReadOnly strPath As String
    Private objKey As XmlElement
    Private objParent As XmlElement

    Public Sub New(ByVal path As String)
        strPath = path
    End Sub

    ' A new key, which joins its parent when committed.
    Friend Sub New(ByVal parent As XmlElement, ByVal name As String, ByVal schemaClassName As String)
        objParent = parent
        objKey = parent.OwnerDocument.CreateElement("Key")
        objKey.SetAttribute("Name", name)
        objKey.SetAttribute("Class", schemaClassName)
    End Sub

    ' Read when first used: after "IIS://" and the machine name, each part names a key below the last.
    Private Function Key() As XmlElement
        If objKey Is Nothing Then
            Dim objDoc As New XmlDocument()
            objDoc.Load(Environment.GetEnvironmentVariable("IIS_METABASE"))
            Dim objFound As XmlElement = objDoc.DocumentElement
            For Each strName As String In strPath.Substring(strPath.IndexOf("/", "IIS://".Length) + 1).Split("/"c)
                objFound = Child(objFound, strName)
                If objFound Is Nothing Then Throw New ArgumentException("No such key: " & strPath)
            Next
            objKey = objFound
        End If
        Return objKey
    End Function

    Public ReadOnly Property Children() As DirectoryEntries
        Get
            Return New DirectoryEntries(Key)
        End Get
    End Property

    Public ReadOnly Property SchemaClassName() As String
        Get
            Return Key.GetAttribute("Class")
        End Get
    End Property

    Public ReadOnly Property Properties(ByVal name As String) As PropertyValueCollection
        Get
            Return New PropertyValueCollection(Key, name)
        End Get
    End Property

    Public Sub Invoke(ByVal methodName As String, ByVal ParamArray args() As Object)
        Select Case methodName
            Case "AppCreate"
                ' An application's root is its own path below the machine: /LM/W3SVC/1/Root/...
                Key.SetAttribute("AppRoot", "/" & String.Join("/", Key.SelectNodes("ancestor-or-self::Key/@Name").Cast(Of XmlNode)().Select(Function(n) n.Value)))
            Case "Delete"
                Key.RemoveChild(Child(Key, args(1)))
            Case Else
                Throw New NotSupportedException(methodName)
        End Select
        CommitChanges()
    End Sub

    Public Sub CommitChanges()
        If objParent IsNot Nothing Then
            If Child(objParent, objKey.GetAttribute("Name")) IsNot Nothing Then Throw New ArgumentException("The key exists already.")
            objParent.AppendChild(objKey)
            objParent = Nothing
        End If
        Key.OwnerDocument.Save(Environment.GetEnvironmentVariable("IIS_METABASE"))
    End Sub

    Private Shared Function Child(ByVal objKey As XmlElement, ByVal strName As String) As XmlElement
        Return objKey.SelectNodes("Key").Cast(Of XmlElement)().FirstOrDefault(Function(c) c.GetAttribute("Name").ToLower() = strName.ToLower())
    End Function
End Class

Public Class DirectoryEntries
    Private ReadOnly objKey As XmlElement

    Friend Sub New(ByVal key As XmlElement)
        objKey = key
    End Sub

    Public Function Add(ByVal name As String, ByVal schemaClassName As String) As DirectoryEntry
        Return New DirectoryEntry(objKey, name, schemaClassName)
    End Function
End Class

Public Class PropertyValueCollection
    Private ReadOnly objKey As XmlElement
    Private ReadOnly strName As String

    Friend Sub New(ByVal key As XmlElement, ByVal name As String)
        objKey = key
        strName = name
    End Sub

    ' Each property holds one value here, so setting the first gives it that value.
    Default Public WriteOnly Property Item(ByVal index As Integer) As Object
        Set(ByVal value As Object)
            objKey.SetAttribute(strName, CStr(value))
        End Set
    End Property
End Class
