' Reads the executable's XML config file and returns the connection name that its
' dataConfiguration element selects. loadConfigDoc fills the document from the application's base
' directory, and ReadDefaultConnectionString then accepts the defaultDatabase attribute only if it
' matches one of three known names.
Option Strict On
Option Explicit On

Imports System.Configuration
Imports System.xml
Public Class clsConfigurationSettings


    Function ReadDefaultConnectionString() As String
        Dim ConnectionName As String = String.Empty

        Dim ConfigDocument As New XmlDocument()

        ' The document is filled in place, so the returned reference needs no assignment.
        loadConfigDoc(ConfigDocument)

        Dim ConnstringNode As XmlNode = ConfigDocument.SelectSingleNode("configuration/dataConfiguration")
        If ConnstringNode Is Nothing Then
            Throw New Exception("connectionStrings section not found")
        End If

        ' A missing defaultDatabase attribute yields Nothing and throws on .Value, and the catch
        ' turns that into an empty result, as for any unknown name.
        Try
            If (ConnstringNode.Attributes("defaultDatabase").Value = "FENROTOR_FlexReport_Config.My.MySettings.FENROTORFlexReport_NET_ConnectionString") Then
                ConnectionName = ConnstringNode.Attributes("defaultDatabase").Value
            ElseIf (ConnstringNode.Attributes("defaultDatabase").Value = "ConnectionStringServer") Then
                ConnectionName = ConnstringNode.Attributes("defaultDatabase").Value
            ElseIf (ConnstringNode.Attributes("defaultDatabase").Value = "Connectionstring") Then
                ConnectionName = ConnstringNode.Attributes("defaultDatabase").Value

            End If
        Catch ex As Exception

        End Try


        Return ConnectionName
    End Function

    Function loadConfigDoc(ByVal cfgDoc As XmlDocument) As XmlDocument
        Dim subname As String = "FENROTORFlexReport.exe.config"
        Dim fileName As String = System.AppDomain.CurrentDomain.BaseDirectory + subname

        ' Checked first so that a missing file fails with a message naming the full path.
        If System.IO.File.Exists(fileName) = False Then
            Throw New Exception(fileName + " not found")
        End If

        cfgDoc.Load(fileName)

        Return cfgDoc
    End Function

End Class
