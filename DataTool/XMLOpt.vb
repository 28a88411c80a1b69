' DataTool: the maker's own utility library (not served by any registry), written from its callers.
' XMLOpt reads and writes settings files shaped <Document><Element><Key>value</Key>...</Element></Document>,
' e.g. Setting.xml: <Setting><Values><DBDetial>...</DBDetial></Values></Setting>.
Imports System.Xml

Public Class XMLOpt

    Private ReadOnly mDoc As New XmlDocument
    Private mRoot As XmlElement
    Private mElement As XmlElement

    Public Function LoadXMLOnFile(ByVal sFile As String) As Boolean
        Try
            mDoc.Load(sFile)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function LoadXMLOnString(ByVal sXML As String) As Boolean
        Try
            mDoc.LoadXml(sXML)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Selects the document element, creating it in an empty document.</summary>
    Public Function SelectDocumentElement(ByVal sName As String) As Boolean
        If mDoc.DocumentElement Is Nothing Then
            mDoc.AppendChild(mDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
            mDoc.AppendChild(mDoc.CreateElement(sName))
        End If
        mRoot = mDoc.DocumentElement
        mElement = mRoot
        Return mRoot.Name = sName
    End Function

    ''' <summary>Selects a child element of the document element, creating it when absent.</summary>
    Public Function SelectElement(ByVal sName As String) As Boolean
        mElement = ChildOf(mRoot, sName, True)
        Return mElement IsNot Nothing
    End Function

    Public Function GetValue(ByVal sKey As String, ByVal sDefault As String) As String
        Dim e As XmlElement = ChildOf(mElement, sKey, False)
        If e Is Nothing Then Return sDefault
        Return e.InnerText
    End Function

    Public Sub SetValue(ByVal sKey As String, ByVal sValue As String)
        ChildOf(mElement, sKey, True).InnerText = sValue
    End Sub

    Public Sub Save(ByVal sFile As String)
        mDoc.Save(sFile)
    End Sub

    Private Function ChildOf(ByVal parent As XmlElement, ByVal sName As String, ByVal bCreate As Boolean) As XmlElement
        If parent Is Nothing Then Return Nothing
        Dim e As XmlElement = TryCast(parent.SelectSingleNode(sName), XmlElement)
        If e Is Nothing AndAlso bCreate Then e = CType(parent.AppendChild(mDoc.CreateElement(sName)), XmlElement)
        Return e
    End Function

End Class
