Imports System.Xml

''' <summary>
''' 解析xml文件
''' </summary>
''' <remarks></remarks>
Public Class XmlFiles
    Inherits XmlDocument

    ''' <summary>
    ''' 加载xml文件
    ''' </summary>
    ''' <param name="xmlFile">xml文件全路径</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal xmlFile As String)
        Load(xmlFile)
    End Sub

    ''' <summary>
    ''' 获取XPath所选节点的文本
    ''' </summary>
    ''' <param name="xpath">节点的XPath</param>
    ''' <returns>节点的文本</returns>
    ''' <remarks></remarks>
    Public Function GetNodeValue(ByVal xpath As String) As String
        Return SelectSingleNode(xpath).InnerText
    End Function
End Class
