' Installs CRMDataExchangeService as a Windows service and adapts its configuration file to the
' chosen folder. The constructor first stops any running instance of that service. It then
' registers a process installer running as LocalSystem and a service installer with manual start.
' Install does the base registration, then rewrites path settings in WelveZa.config and adds proxy
' entries when the system has a default proxy.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System
Imports System.ServiceProcess
Imports System.IO
Imports System.Net
Imports System.Xml

<RunInstaller(True)> Public Class MyProjectInstaller
    Inherits Installer

    Private ReadOnly MyServiceInstaller As ServiceInstaller
    Private ReadOnly processInstaller As ServiceProcessInstaller

    Public Sub New()

        ' Checking the service is stopped 
        Dim srService As ServiceController
        Dim srServices() As ServiceController
        srServices = ServiceController.GetServices
        For Each srService In srServices
            ' The name match is exact and case-sensitive, and the loop ends at the first match
            ' whether or not that service could be stopped.
            If srService.ServiceName = "CRMDataExchangeService" Then
                If srService.CanStop Then
                    srService.Stop() ' stopped
                    ' This waits with no timeout, so construction blocks until the service reports
                    ' Stopped.
                    srService.WaitForStatus(ServiceControllerStatus.Stopped)
                    Exit For
                Else
                    Exit For
                End If
            End If
        Next srService

        processInstaller = New ServiceProcessInstaller
        MyServiceInstaller = New ServiceInstaller

        processInstaller.Account = ServiceAccount.LocalSystem
        MyServiceInstaller.StartType = ServiceStartMode.Manual
        MyServiceInstaller.ServiceName = "CRMDataExchangeService"
        Installers.Add(MyServiceInstaller)
        Installers.Add(processInstaller)
    End Sub

    '    Override the 'Installer' method
    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        Dim xdDoc As Xml.XmlDocument
        Dim sFolder As String
        Dim nNode As Xml.XmlNode
        MyBase.Install(stateSaver)
        sFolder = Me.Context.Parameters("InstFolder")
        ' One trailing backslash is stripped so the paths built below do not get a doubled
        ' separator; for example, C:\App\ becomes C:\App.
        If Right(sFolder, 1) = "\" Then sFolder = Left(sFolder, sFolder.Length - 1)
        xdDoc = New Xml.XmlDocument
        xdDoc.XmlResolver = Nothing
        If System.IO.File.Exists(sFolder & "\WelveZa.config") Then
            xdDoc.Load(sFolder & "\WelveZa.config")
            For Each nNode In xdDoc.SelectNodes("//configuration/appSettings/add[@key=""BoxIn"" or @key=""BoxOut"" or @key=""RefBookPath""]")
                ' Each occurrence of the literal root D:\CRMDES is replaced with the install
                ' folder. VB Replace compares case-sensitively by default, so a root with
                ' different casing is left unchanged.
                nNode.Attributes("value").Value = Replace(nNode.Attributes("value").Value, "D:\CRMDES", sFolder)
            Next
            If Not (WebProxy.GetDefaultProxy.Address Is Nothing) Then
                nNode = xdDoc.CreateNode(XmlNodeType.DocumentFragment, "", "")
                nNode.InnerXml = "<add key=""ProxyAddress"" value=""" & WebProxy.GetDefaultProxy.Address.Host & """ />"
                ' The entry goes under the last child of the document's last node, so it lands in
                ' appSettings only when that section is the final element of configuration.
                xdDoc.LastChild.LastChild.AppendChild(nNode)
                nNode = xdDoc.CreateNode(XmlNodeType.DocumentFragment, "", "")
                nNode.InnerXml = "<add key=""Port"" value=""" & WebProxy.GetDefaultProxy.Address.Port.ToString & """ />"
                xdDoc.LastChild.LastChild.AppendChild(nNode)
            End If
            xdDoc.Save(sFolder & "\WelveZa.config")
        End If
    End Sub

    ' Override the 'Uninstall' method.
    Public Overrides Sub Uninstall(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Uninstall(stateSaver)
    End Sub
End Class
