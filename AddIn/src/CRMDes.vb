''' <summary>
''' Does the work of the WelveZa calls in one configuration: finds its WelveZa.config and makes
''' the exchanges with the xDataLink service.
''' </summary>
Public Class CRMDes
    Private ReadOnly configId As String

    ''' <param name="configId">The configuration; empty for the main WelveZa.config.</param>
    Public Sub New(ByVal configId As String)
        Me.configId = configId
    End Sub

    ''' <summary>
    ''' Follows the service's rule, since both live in one folder: the folder that holds
    ''' WelveZa.dll has the main WelveZa.config, and each configuration id its own
    ''' &lt;id&gt;/WelveZa.config, copied from WelveZa.default.config on first use.
    ''' </summary>
    Public Function GetConfigPath() As String
        Dim folder As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        Dim configFile As String = Path.Combine(Path.Combine(folder, configId), "WelveZa.config")
        If Not File.Exists(configFile) Then
            Directory.CreateDirectory(Path.GetDirectoryName(configFile))
            File.Copy(Path.Combine(folder, "WelveZa.default.config"), configFile)
        End If
        Return configFile
    End Function

    ''' <summary>
    ''' Sends the request to the xDataLink service at url and returns its reply. The proxy is the
    ''' one the installer wrote into the config; without it, the client falls back to the system
    ''' proxy.
    ''' </summary>
    Public Function DoExchange(ByVal xml As String, ByVal url As String) As String
        Dim config As New XmlDocument()
        config.Load(GetConfigPath())
        Dim client As New crmss.xDataLink(url, GetSetting(config, "ProxyAddress"), CInt(Val(GetSetting(config, "Port"))), "", "")
        Return client.Request(xml)
    End Function

    Public Function DoExchangeFile(ByVal fileName As String, ByVal url As String) As String
        Return DoExchange(File.ReadAllText(fileName), url)
    End Function

    ''' <summary>The value of an appSettings key, or an empty string when it is absent.</summary>
    Private Shared Function GetSetting(ByVal config As XmlDocument, ByVal key As String) As String
        Dim node As XmlNode = config.SelectSingleNode("//configuration/appSettings/add[@key='" + key + "']")
        Return If(node Is Nothing, "", node.Attributes("value").Value.Trim())
    End Function
End Class
