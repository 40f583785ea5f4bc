' Base of ConfigHelper: where the XML configuration file (root node ConfigOpt) lives and reading one node by name.
Imports System.Xml
Imports OM.Common

Public Class ConfigMaster
    Public Const CONFIG_FILE_NAME As String = "config.xml"

    Public Shared Function GetPath() As String
        Return IO.Path.Combine(Application.StartupPath, CONFIG_FILE_NAME)
    End Function

    ''' <summary>
    ''' Text of the node ConfigOpt/name of the config file; defaultValue when the file or node is missing or empty.
    ''' </summary>
    Public Shared Function ReadByName(name As String, Optional defaultValue As Object = "") As Object
        Try
            Dim path As String = GetPath()
            If Not IO.File.Exists(path) Then Return defaultValue
            Dim doc As New XmlDocument()
            doc.Load(path)
            Dim node As XmlNode = doc.SelectSingleNode("ConfigOpt/" & name)
            If node IsNot Nothing AndAlso Not String.IsNullOrEmpty(node.InnerText) Then Return node.InnerText
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return defaultValue
    End Function
End Class
