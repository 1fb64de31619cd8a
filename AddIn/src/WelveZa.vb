' Exposes a serviced COM component to a host scripting environment through the host's extension
' interfaces, and offers methods that run data exchanges, send mail and edit XML configuration
' files. RegisterExtensionAs must run first: it reflects over the class's interfaces, numbers each
' member and builds the hashtables that FindMethod, GetNParams, CallAsFunc, GetPropVal and the
' other lookup methods read. Host calls then go by number through those tables to a reflected
' MethodInfo or PropertyInfo, which is invoked on this same instance. The business methods load
' the file named by GetConfigPath or GetConfigPathSchedule on each call, change it and save it
' back. SetConfiguration stores the configuration id that later CRMDes instances receive.
Imports System.EnterpriseServices
Imports System.Web
Imports System.Xml
Imports System.Reflection

''' <summary>
''' With ClassInterfaceType.None no class interface is generated, so COM clients reach the object
''' only through the interfaces it implements.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.EnterpriseServices.JustInTimeActivation(True)> _
Public Class WelveZa
    Inherits ServicedComponent 
    Implements IInitDone, ILanguageExtender, IMyComponent

    ''' <summary>
    ''' Member name to member number, filled by RegisterExtensionAs; keys compare case-sensitively,
    ''' so FindMethod needs the exact spelling.
    ''' </summary>
    Private nameToNumber As Hashtable
    Private numberToName As Hashtable
    ''' <summary>
    ''' Member number to parameter count, read by GetNParams.
    ''' </summary>
    Private numberToParams As Hashtable
    ''' <summary>
    ''' Holds entries only for methods with a non-void return type, each set to True; a void method
    ''' has no key, so the lookup in HasRetVal yields Nothing, which becomes False.
    ''' </summary>
    Private numberToRetVal As Hashtable

    ''' <summary>
    ''' Member number to an index into allMethodInfo, so calls can reach the reflected method
    ''' without searching by name again.
    ''' </summary>
    Private numberToMethodInfoIdx As Hashtable

    Private propertyNameToNumber As Hashtable
    Private propertyNumberToName As Hashtable
    ''' <summary>
    ''' Property number to an index into allPropertyInfo, used by every property getter, setter and
    ''' capability check.
    ''' </summary>
    Private propertyNumberToPropertyInfoIdx As Hashtable

    Private allMethodInfo() As MethodInfo
    Private allPropertyInfo() As PropertyInfo

    ''' <summary>
    ''' Init stores the host connection object here and in statusLine.
    ''' </summary>
    Private asyncEvent As IAsyncEvent = Nothing
    Private statusLine As IStatusLine = Nothing
    ''' <summary>
    ''' Passed to each CRMDes created by Exchange, ExchangeFile and GetConfigPath; it stays empty
    ''' until SetConfiguration is called on this instance.
    ''' </summary>
    Private currentConfiguration As String = String.Empty

    ' Служебные методы

    Public Sub Init(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.IDispatch)> ByVal connection As Object) Implements IInitDone.Init
        ' The Object is cast to IAsyncEvent and IStatusLine at run time, so a connection object
        ' that lacks either interface makes Init throw.
        asyncEvent = connection
        statusLine = connection
    End Sub

    Public Sub GetInfo(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.SafeArray)> ByRef info() As Object) Implements IInitDone.GetInfo
        ' Writes the fixed value 2000 into the first slot of the array the host passes; the array
        ' must already have at least one element.
        info(0) = 2000
    End Sub

    Public Sub Done() Implements IInitDone.Done
        ' Возможно, состоит в том, что следует отпустить объекты, на которые есть ссылки
    End Sub

    Public Sub FindMethod(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal methodName As String, ByRef methodNum As Integer) Implements ILanguageExtender.FindMethod

        ' A name not in the table gives -1, the host's mark of an unknown method.
        methodNum = If(nameToNumber.ContainsKey(methodName), nameToNumber.Item(methodName), -1)

    End Sub

    ''' <summary>
    ''' Like FindMethod, an unknown name gives -1, and the match is case-sensitive.
    ''' </summary>
    Public Sub FindProp(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal propName As String, ByRef propNum As Integer) Implements ILanguageExtender.FindProp

        propNum = If(propertyNameToNumber.ContainsKey(propName), propertyNameToNumber.Item(propName), -1)

    End Sub

    Public Sub GetNParams(ByVal methodNum As Integer, ByRef pParams As Integer) Implements ILanguageExtender.GetNParams

        ' An unregistered number finds no key, so Nothing is assigned and becomes 0.
        pParams = numberToParams.Item(methodNum)

    End Sub

    Public Sub HasRetVal(ByVal methodNum As Integer, ByRef retValue As Boolean) Implements ILanguageExtender.HasRetVal

        retValue = numberToRetVal.Item(methodNum)

    End Sub

    ''' <summary>
    ''' The index found through numberToMethodInfoIdx points at a public method of this class, so
    ''' Invoke runs it on Me; pParams must hold as many values as GetNParams reported, and an
    ''' exception from the method comes back wrapped in a TargetInvocationException.
    ''' </summary>
    Public Sub CallAsFunc(ByVal methodNum As Integer, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByRef retValue As Object, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.SafeArray)> ByRef pParams() As Object) Implements ILanguageExtender.CallAsFunc

        retValue = allMethodInfo(numberToMethodInfoIdx.Item(methodNum)).Invoke(Me, pParams)

    End Sub

    ''' <summary>
    ''' Same lookup as CallAsFunc, but any return value is discarded.
    ''' </summary>
    Public Sub CallAsProc(ByVal methodNum As Integer, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.SafeArray)> ByRef pParams() As Object) Implements ILanguageExtender.CallAsProc

        allMethodInfo(numberToMethodInfoIdx.Item(methodNum)).Invoke(Me, pParams)

    End Sub

    ''' <summary>
    ''' Builds every lookup table from scratch on each call, so it must run before any other
    ''' ILanguageExtender method and may be called again to rebuild them.
    ''' </summary>
    Public Sub RegisterExtensionAs(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> ByRef extensionName As String) Implements ILanguageExtender.RegisterExtensionAs
        ' Any exception, including the COMExceptions thrown below, is swallowed: the tables stay
        ' partly filled and extensionName is left unchanged.
        Try

            Dim t As System.Type
            Dim memberNumber As Integer

            nameToNumber = New Hashtable
            numberToName = New Hashtable
            numberToParams = New Hashtable
            numberToRetVal = New Hashtable

            propertyNameToNumber = New Hashtable
            propertyNumberToName = New Hashtable

            numberToMethodInfoIdx = New Hashtable
            propertyNumberToPropertyInfoIdx = New Hashtable

            t = Me.GetType()

            ' Interfaces are skipped by simple name; the host and COM plumbing interfaces are left
            ' out, so only the remaining ones, such as IMyComponent, contribute members.
            For Each iface As System.Type In t.GetInterfaces()
                If (Not iface.Name.Equals("IDisposable") And _
                Not iface.Name.Equals("IManagedObject") And _
                Not iface.Name.Equals("IRemoteDispatch") And _
                Not iface.Name.Equals("IServicedComponentInfo") And _
                Not iface.Name.Equals("IInitDone") And _
                Not iface.Name.Equals("ILanguageExtender")) Then

                    ' For an interface with properties, GetMethods also returns the get_ and set_
                    ' accessor methods, so those receive method numbers too.
                    For Each mi As System.Reflection.MethodInfo In iface.GetMethods()

                        ' Hashtable.Add throws on a duplicate key, so two members with the same
                        ' name, in one interface or in two, stop registration at that point.
                        nameToNumber.Add(mi.Name, memberNumber)
                        numberToParams.Add(memberNumber, mi.GetParameters().Length)
                        ' Methods are compared by type name; only non-void methods get an entry,
                        ' which HasRetVal relies on.
                        If mi.ReturnType.ToString <> "System.Void" Then
                            numberToRetVal.Add(memberNumber, True)
                        End If

                        ' memberNumber starts at 0 and is shared by methods and properties across
                        ' all interfaces, so property numbers continue after the method numbers
                        ' instead of starting at zero.
                        memberNumber = memberNumber + 1
                    Next

                    For Each pi As System.Reflection.PropertyInfo In iface.GetProperties()
                        propertyNameToNumber.Add(pi.Name, memberNumber)
                        memberNumber = memberNumber + 1
                    Next


                End If

            Next

            ' Builds the inverse map; the counter only grows, so every value is distinct and Add
            ' cannot collide here.
            For Each de As DictionaryEntry In nameToNumber
                numberToName.Add(de.Value, de.Key)
            Next

            For Each de As DictionaryEntry In propertyNameToNumber
                propertyNumberToName.Add(de.Value, de.Key)
            Next

            ' GetMethods and GetProperties list every public member of the class, inherited ones
            ' included. GetNMethods and GetNProps count the registered names instead.
            allMethodInfo = t.GetMethods()
            allPropertyInfo = t.GetProperties()

            ' Resolves each registered name to a public method of the class by exact,
            ' case-sensitive name; an overloaded name matches twice, and the second Add with the
            ' same key throws.
            For Each de As DictionaryEntry In numberToName

                Dim check As Boolean = False
                For i As Integer = 0 To allMethodInfo.Length - 1
                    If allMethodInfo(i).Name.Equals(de.Value.ToString) Then
                        numberToMethodInfoIdx.Add(de.Key, i)
                        check = True
                    End If
                Next
                ' No public method carries the interface member's name, so registration is
                ' aborted; the outer Catch absorbs the exception.
                If Not check Then
                    Throw New System.Runtime.InteropServices.COMException("Ошибка инициализации OLE 1С1C!")
                End If
            Next

            ' Same resolution for properties against allPropertyInfo.
            For Each de As DictionaryEntry In propertyNumberToName

                Dim check As Boolean = False
                For i As Integer = 0 To allPropertyInfo.Length - 1
                    If allPropertyInfo(i).Name.Equals(de.Value.ToString) Then
                        propertyNumberToPropertyInfoIdx.Add(de.Key, i)
                        check = True
                    End If
                Next
                If Not check Then
                    Throw New System.Runtime.InteropServices.COMException("The property is not implemented")
                End If
            Next

            ' Reached only when every name has been resolved; this is the name under which the
            ' host registers the extension.
            extensionName = "CRMExchangeComponent"
        Catch
        End Try
    End Sub

    Public Sub GetMethodName(ByVal methodNum As Integer, ByVal methodAlias As Integer, ByRef methodName As String) Implements ILanguageExtender.GetMethodName

        ' methodAlias is ignored, so every alias gets the same name from numberToName.
        methodName = numberToName.Item(methodNum)

    End Sub

    Public Sub GetNMethods(ByRef pMethods As Integer) Implements ILanguageExtender.GetNMethods

        pMethods = nameToNumber.Count

    End Sub

    Public Sub GetNProps(ByRef props As Integer) Implements ILanguageExtender.GetNProps

        props = propertyNameToNumber.Count

    End Sub

    Public Sub GetPropName(ByVal propNum As Integer, ByVal propAlias As Integer, ByRef propName As String) Implements ILanguageExtender.GetPropName

        propName = propertyNumberToName.Item(propNum)

    End Sub

    Public Sub GetPropVal(ByVal propNum As Integer, ByRef propVal As Object) Implements ILanguageExtender.GetPropVal

        ' Nothing is passed as the index list, so only non-indexed properties can be read this
        ' way.
        propVal = allPropertyInfo(propertyNumberToPropertyInfoIdx.Item(propNum)).GetValue(Me, Nothing)

    End Sub

    Public Sub IsPropReadable(ByVal propNum As Integer, ByRef propRead As Boolean) Implements ILanguageExtender.IsPropReadable

        ' Reports the reflected property's own CanRead, so a property without a getter shows as
        ' unreadable.
        propRead = allPropertyInfo(propertyNumberToPropertyInfoIdx.Item(propNum)).CanRead

    End Sub

    Public Sub IsPropWritable(ByVal propNum As Integer, ByRef propWrite As Boolean) Implements ILanguageExtender.IsPropWritable

        propWrite = allPropertyInfo(propertyNumberToPropertyInfoIdx.Item(propNum)).CanWrite

    End Sub

    Public Sub SetPropVal(ByVal propNum As Integer, ByRef propVal As Object) Implements ILanguageExtender.SetPropVal

        ' Writes through reflection on Me; the value must convert to the property's type or
        ' SetValue throws.
        allPropertyInfo(propertyNumberToPropertyInfoIdx.Item(propNum)).SetValue(Me, propVal, Nothing)

    End Sub

    Public Sub GetParamDefValue(ByVal methodNum As Integer, ByVal paramNum As Integer, ByRef paramDefValue As Object) Implements ILanguageExtender.GetParamDefValue

        ' paramNum is a zero-based index into the reflected parameter list; for a parameter with
        ' no default value, DefaultValue returns DBNull.Value.
        paramDefValue = allMethodInfo(numberToMethodInfoIdx.Item(methodNum)).GetParameters()(paramNum).DefaultValue

    End Sub

    ''' <summary>
    ''' A new CRMDes is built per call from the stored configuration; an unknown crmDbId passes an
    ''' empty URL on to DoExchange.
    ''' </summary>
    Public  Function Exchange(ByVal strParam As String, ByVal crmDbId As String) As String Implements IMyComponent.Exchange
        Dim des As CRMDes = New CRMDes(currentConfiguration)
        Return des.DoExchange(strParam, GetLinkUrlById(crmDbId))
    End Function

    Public  Function ExchangeFile(ByVal strFileName As String, ByVal crmDbId As String) As String Implements IMyComponent.ExchangeFile
        Dim des As CRMDes = New CRMDes(currentConfiguration)
        Return des.DoExchangeFile(strFileName, GetLinkUrlById(crmDbId))
    End Function

    Public  Function GetConfigPath() As String Implements IMyComponent.GetConfigPath
        Dim des As CRMDes = New CRMDes(currentConfiguration)
        Return des.GetConfigPath()
    End Function

    ''' <summary>
    ''' Builds CRMDes with an empty configuration instead of currentConfiguration, so the schedule
    ''' file path does not follow SetConfiguration.
    ''' </summary>
    Public  Function GetConfigPathSchedule() As String Implements IMyComponent.GetConfigPathSchedule
        Dim des As CRMDes = New CRMDes(String.Empty)
        Return des.GetConfigPath()
    End Function

    ''' <summary>
    ''' Returns 1 on success and 0 on any failure, after showing the exception text in a message
    ''' box.
    ''' </summary>
    Public  Function SendMail(ByVal sFrom As String, ByVal sTo As String, ByVal subject As String, ByVal messageText As String) As Int32 Implements IMyComponent.SendMail
        Dim res As Int32 = 0
        Try
            System.Web.Mail.SmtpMail.Send(sFrom, sTo, subject, messageText)
            res = 1
        Catch exc As Exception
            MsgBox(exc.ToString)
            res = 0
        End Try
        Return res
    End Function

    Public  Function SendMailEx(ByVal sFrom As String, ByVal sTo As String, ByVal subject As String, ByVal messageText As String, _
                                       ByVal smtpServer As String, ByVal smtpPort As Int32, ByVal authType As Int32, _
                                       ByVal userName As String, ByVal password As String, ByVal useSsl As Boolean) As Int32 Implements IMyComponent.SendMailEx
        Dim res As Int32 = 0
        Try
            Dim mail As New System.Web.Mail.MailMessage()

            ' SmtpMail.SmtpServer is a shared static property, so once set here it also applies to
            ' later SendMail calls in the same process.
            If Not String.IsNullOrEmpty(smtpServer) Then
                mail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpserver", smtpServer)
                mail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpserverport", smtpPort)
                System.Web.Mail.SmtpMail.SmtpServer = smtpServer
            End If

            mail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendusing", 2)

            ' authType and useSsl are written on every call, even when no server or credentials
            ' are given.
            mail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate", authType)
            mail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpusessl", useSsl)

            ' Credentials are added only when both user name and password are non-empty; supplying
            ' just one sends none.
            If Not String.IsNullOrEmpty(userName) And Not String.IsNullOrEmpty(password) Then
                mail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendusername", userName)
                mail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendpassword", password)
            End If

            mail.To = sTo
            mail.From = sFrom
            mail.Subject = subject
            mail.Body = messageText

            System.Web.Mail.SmtpMail.Send(mail)

            res = 1
        Catch exc As Exception
            MsgBox(exc.ToString)
            res = 0
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Reloads the configuration file on each call; the id is placed inside a single-quoted XPath
    ''' literal, and the first matching service is used. A match without a url attribute raises a
    ''' NullReferenceException, since Attributes returns Nothing for it.
    ''' </summary>
    Public  Function GetLinkUrlById(ByVal id As String) As String
        Dim obj As New XmlDataDocument()
        obj.Load(GetConfigPath())
        Dim objNode As XmlNode = obj.SelectSingleNode("//configuration/datalinkservices/service[@id='" + id + "']")
        If (objNode Is Nothing) Then
            Return ""
        Else
            Return objNode.Attributes("url").Value.Trim()
        End If

    End Function

    ''' <summary>
    ''' Returns every service as three quoted fields joined by commas, for example
    ''' "a","u1","p1","b","u2","p2" for two services. After an error the text built so far is
    ''' returned.
    ''' </summary>
    Public  Function GetLinkUrl() As String Implements IMyComponent.GetLinkUrl
        Dim strUrl As String = ""
        Try
            Dim obj As New XmlDataDocument()
            Dim objNode As XmlNode
            obj.Load(GetConfigPath())
            ' //service matches service elements at any depth, not only those under
            ' datalinkservices.
            For Each objNode In obj.SelectNodes("//service")
                strUrl = strUrl + IIf(strUrl = "", strUrl, ",") + """" + objNode.Attributes("id").Value + """,""" + objNode.Attributes("url").Value + """,""" + objNode.Attributes("password").Value + """"
            Next
        Catch exc As Exception
            MsgBox(exc.ToString)
        End Try

        Return strUrl
    End Function

    ''' <summary>
    ''' Always returns 1, whether or not the id existed; a load or save failure is not caught and
    ''' propagates to the caller.
    ''' </summary>
    Public  Function DeleteLinkUrl(ByVal id As String) As Int32 Implements IMyComponent.DeleteLinkUrl
        Dim obj As New XmlDataDocument()
        Dim objNode As XmlNode
        Dim res As Int32 = 1
        Dim strConfigPath As String = GetConfigPath()
        obj.Load(strConfigPath)
        objNode = obj.SelectSingleNode("//service[@id=""" + id + """]")
        If (objNode Is Nothing = False) Then
            ' RemoveChild requires the found service to be a direct child of the first
            ' datalinkservices element, or it throws.
            obj.SelectSingleNode("//datalinkservices").RemoveChild(objNode)
            obj.Save(strConfigPath)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Adds or updates a service entry and returns 1, or 0 on any exception without showing it; url
    ''' and password are trimmed through Wrap.
    ''' </summary>
    Public  Function SetLinkUrl(ByVal id As String, ByVal url As String, ByVal password As String) As Int32 Implements IMyComponent.SetLinkUrl
        Dim obj As New XmlDataDocument()
        Dim objNode As XmlNode
        Dim res As Int32 = 1
        Dim strConfigPath As String = GetConfigPath()
        Try
            obj.Load(strConfigPath)
            objNode = obj.SelectSingleNode("//configuration/datalinkservices/service[@id='" + id + "']")
            If (objNode Is Nothing) Then
                ' A document fragment lets InnerXml parse the element text, and appending it moves
                ' the new element into datalinkservices. The values are escaped as attribute text.
                objNode = obj.CreateNode(XmlNodeType.DocumentFragment, "", "")
                objNode.InnerXml = "<service id=""" + SecurityElement.Escape(id) + """ url=""" + SecurityElement.Escape(Wrap(url)) + """ " + "password=""" + SecurityElement.Escape(Wrap(password)) + """ />"
                obj.SelectSingleNode("//datalinkservices").AppendChild(objNode)
            Else
                ' An existing entry without a url or password attribute makes Attributes return
                ' Nothing, which ends in the Catch and a result of 0.
                objNode.Attributes("url").Value = Wrap(url)
                objNode.Attributes("password").Value = Wrap(password)
            End If
            obj.Save(strConfigPath)
        Catch
            res = 0
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Affects only this instance; always returns 1.
    ''' </summary>
    Public  Function SetConfiguration(ByVal id As String) As Int32 Implements IMyComponent.SetConfiguration
        currentConfiguration = id
        Return 1
    End Function

    'ConfigParam 
    Public  Function GetConfigParam(ByVal paramName As String) As String Implements IMyComponent.GetConfigParam
        Dim obj As New XmlDataDocument()
        obj.Load(GetConfigPath())
        ' Looks up an appSettings add entry by key; the stored value is returned trimmed, and a
        ' missing key gives an empty string.
        Dim objNode As XmlNode = obj.SelectSingleNode("//configuration/appSettings/add[@key='" + paramName + "']")
        If (objNode Is Nothing) Then
            Return ""
        Else
            Return objNode.Attributes("value").Value.Trim()
        End If

    End Function

    Public  Function SetConfigParam(ByVal paramName As String, ByVal paramValue As String) As Int32 Implements IMyComponent.SetConfigParam
        Dim obj As New XmlDataDocument()
        Dim objNode As XmlNode
        Dim res As Int32 = 1
        Dim strConfigPath As String = GetConfigPath()
        Try
            obj.Load(strConfigPath)
            objNode = obj.SelectSingleNode("//configuration/appSettings/add[@key='" + paramName + "']")
            If (objNode Is Nothing) Then
                ' A new entry keeps paramValue untrimmed, while an update below trims it; a
                ' Nothing value on update throws and gives 0.
                objNode = obj.CreateNode(XmlNodeType.DocumentFragment, "", "")
                objNode.InnerXml = "<add key=""" + SecurityElement.Escape(paramName) + """ value=""" + SecurityElement.Escape(paramValue) + """ />"
                obj.SelectSingleNode("//appSettings").AppendChild(objNode)
            Else
                objNode.Attributes("value").Value = paramValue.Trim()
            End If
            obj.Save(strConfigPath)
        Catch
            res = 0
        End Try

        Return res
    End Function

    'ConfigParamSchedulere
    Public  Function SetConfigParamSchedulere(ByVal id As String, ByVal schemeName As String, ByVal beginTime As String, _
                                      ByVal endTime As String, ByVal period As String, ByVal periodUnit As String, ByVal crmDbId As String) As Int32 Implements IMyComponent.SetConfigParamSchedulere
        ' Passes Nothing as configId, which Wrap turns into an empty string, so updating an
        ' existing entry through this method clears its configId.
        Return SetConfigParamSchedulereEx(id, schemeName, beginTime, endTime, period, periodUnit, crmDbId, Nothing)
    End Function

    Public  Function SetConfigParamSchedulereEx(ByVal id As String, ByVal schemeName As String, ByVal beginTime As String, _
                                      ByVal endTime As String, ByVal period As String, ByVal periodUnit As String, ByVal crmDbId As String, _
                                      ByVal configId As String) As Int32 Implements IMyComponent.SetConfigParamSchedulereEx
        Dim obj As New XmlDataDocument()
        Dim objNode As XmlNode
        Dim res As Int32 = 1
        ' Schedules live in the file from GetConfigPathSchedule, independent of
        ' currentConfiguration.
        Dim strConfigPath As String = GetConfigPathSchedule()
        Try
            obj.Load(strConfigPath)
            ' Creates the scheduleres container under the document's last child, the root element
            ' when nothing follows it, so the lookups and appends below always find it.
            If (obj.SelectNodes("//scheduleres").Count = 0) Then
                obj.LastChild.AppendChild(obj.CreateNode(XmlNodeType.Element, "scheduleres", ""))
            End If
            ' The id is trimmed here as it is in the stored attribute through Wrap, so " s1 " and
            ' "s1" refer to the same entry; a Nothing id throws, giving a message box and 0.
            objNode = obj.SelectSingleNode("//schedulere[@id='" + id.Trim() + "']")
            If (objNode Is Nothing) Then
                objNode = obj.CreateNode(XmlNodeType.DocumentFragment, "", "")
                objNode.InnerXml = "<schedulere id=""" + SecurityElement.Escape(Wrap(id)) + """ " + "schemeName=""" + SecurityElement.Escape(Wrap(schemeName)) + """ " + _
                "beginTime=""" + SecurityElement.Escape(Wrap(beginTime)) + """ endTime=""" + SecurityElement.Escape(Wrap(endTime)) + """ period=""" + SecurityElement.Escape(Wrap(period)) + """ " + _
                "periodUnit=""" + SecurityElement.Escape(Wrap(periodUnit)) + """ " + "CRMDbId=""" + SecurityElement.Escape(Wrap(crmDbId)) + """ " + _
                "configId=""" + SecurityElement.Escape(Wrap(configId)) + """ " + _
                "/>"

                obj.SelectSingleNode("//scheduleres").AppendChild(objNode)
            Else
                ' An entry missing any of these attributes makes Attributes return Nothing and
                ' ends in the Catch with a result of 0.
                objNode.Attributes("schemeName").Value = Wrap(schemeName)
                objNode.Attributes("beginTime").Value = Wrap(beginTime)
                objNode.Attributes("endTime").Value = Wrap(endTime)
                objNode.Attributes("period").Value = Wrap(period)
                objNode.Attributes("periodUnit").Value = Wrap(periodUnit)
                objNode.Attributes("CRMDbId").Value = Wrap(crmDbId)

                ' Older entries may lack configId, and Attributes(name) returns Nothing for a
                ' missing attribute, so the attribute is added before the value is set.
                If objNode.Attributes("configId") Is Nothing Then
                    Dim atr As XmlAttribute = obj.CreateAttribute("configId")
                    atr.Value = ""
                    objNode.Attributes.Append(atr)
                End If

                objNode.Attributes("configId").Value = Wrap(configId)
            End If

            ' Every successful add or update sets updated="1" on the scheduleres element, creating
            ' the attribute the first time.
            objNode = obj.SelectSingleNode("//scheduleres").Attributes("updated")
            If objNode Is Nothing Then
                objNode = obj.CreateAttribute("updated")
                obj.SelectSingleNode("//scheduleres").Attributes.Append(objNode)
            End If

            objNode.Value = "1"

            obj.Save(strConfigPath)
        Catch exc As Exception
            MsgBox(exc.ToString)
            res = 0
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Maps Nothing to an empty string and trims anything else, so " 10 " becomes "10".
    ''' </summary>
    Public  Function Wrap(ByVal str As String) As String
        If str Is Nothing Then
            Return String.Empty
        End If
        Return str.Trim()
    End Function

    ''' <summary>
    ''' Lists each schedule as seven quoted fields, id through CRMDbId, separated by commas;
    ''' configId is left out. A missing attribute raises an exception that is not caught here.
    ''' </summary>
    Public  Function GetConfigParamSchedulere() As String Implements IMyComponent.GetConfigParamSchedulere
        Dim obj As New XmlDataDocument()
        Dim objNode As XmlNode
        Dim strSchedules As String = ""
        obj.Load(GetConfigPathSchedule())
        For Each objNode In obj.SelectNodes("//schedulere")
            strSchedules = strSchedules + IIf(strSchedules = "", strSchedules, ",") + """" + objNode.Attributes("id").Value + """,""" + objNode.Attributes("schemeName").Value + _
            """,""" + objNode.Attributes("beginTime").Value + """,""" + objNode.Attributes("endTime").Value + """,""" + _
            objNode.Attributes("period").Value + """,""" + objNode.Attributes("periodUnit").Value + """,""" + objNode.Attributes("CRMDbId").Value + _
            """"
        Next

        Return strSchedules
    End Function

    ''' <summary>
    ''' Like GetConfigParamSchedulere but adds configId as an eighth field, with a space before the
    ''' CRMDbId and configId fields, for example "s1","sch","08:00","18:00","10","min", "db", "cfg".
    ''' An entry without configId gives an empty field, ending "db", "".
    ''' </summary>
    Public  Function GetConfigParamSchedulereConfig() As String Implements IMyComponent.GetConfigParamSchedulereConfig
        Dim obj As New XmlDataDocument()
        Dim objNode As XmlNode
        Dim strSchedules As String = ""
        obj.Load(GetConfigPathSchedule())
        For Each objNode In obj.SelectNodes("//schedulere")
            strSchedules = strSchedules + IIf(strSchedules = "", strSchedules, ",") + """" + objNode.Attributes("id").Value + """,""" + objNode.Attributes("schemeName").Value + _
            """,""" + objNode.Attributes("beginTime").Value + """,""" + objNode.Attributes("endTime").Value + """,""" + _
            objNode.Attributes("period").Value + """,""" + objNode.Attributes("periodUnit").Value + """, """ + objNode.Attributes("CRMDbId").Value + """, """ + _
            If((objNode.Attributes("configId") Is Nothing), """", objNode.Attributes("configId").Value + """")
        Next

        Return strSchedules
    End Function

    ''' <summary>
    ''' Always returns 1; only a matched entry leads to a save, and XPath or load failures propagate
    ''' to the caller.
    ''' </summary>
    Public  Function DeleteConfigParamSchedulere(ByVal id As String) As Int32 Implements IMyComponent.DeleteConfigParamSchedulere
        Dim obj As New XmlDataDocument()
        Dim objNode As XmlNode
        Dim res As Int32 = 1
        Dim strConfigPath As String = GetConfigPathSchedule()
        obj.Load(strConfigPath)
        objNode = obj.SelectSingleNode("//schedulere[@id=""" + id + """]")
        If (objNode Is Nothing = False) Then
            obj.SelectSingleNode("//scheduleres").RemoveChild(objNode)
            obj.Save(strConfigPath)
        End If
        Return res
    End Function

    Public  Function GetVersion() As String Implements IMyComponent.GetVersion
        Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
    End Function
End Class
