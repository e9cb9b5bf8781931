' Returns the inner text of the first node matching an XPath, or an empty string for a missing
' document, a missing node or an error.
Imports System.Xml
Imports System.Xml.XPath
Public Class parseXML
    Public Shared Function ReadXmlNode(ByVal xd As XmlDocument, ByVal XmlPath As String) As String
		Try
			If xd Is Nothing Then Return ""
			Dim xn As XmlNode = xd.SelectSingleNode(XmlPath)
			If xn Is Nothing Then Return ""
			Return xn.InnerText
		Catch ex As Exception
			Return ""
		End Try

	End Function

End Class
