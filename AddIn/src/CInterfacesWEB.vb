' Declares the COM interfaces through which a host and this component talk to each other, plus the
' component's own application interface. IInitDone covers start-up, shutdown and info exchange.
' ILanguageExtender lets the host look up properties and methods by name, get back a number, and
' then read, write or call them by that number. IAsyncEvent and IStatusLine are interfaces the
' component can call back on the host. IMyComponent holds the application-level exchange,
' configuration, mail and link operations. The first four are IUnknown-based, and their results,
' where there are any, come back through ByRef parameters rather than return values.
Imports System.Runtime.InteropServices

''' <summary>
''' The Guid must equal the IID the host asks for. With InterfaceIsIUnknown the declaration order of
''' members defines the vtable slots, so reordering, inserting or removing members here breaks
''' binary compatibility with the caller.
''' </summary>
<Guid("AB634003-F13D-11d0-A459-004095E1DAEA"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface ILanguageExtender
    ''' <summary>
    ''' The name is returned to the caller through the ByRef BSTR, not through a return value.
    ''' </summary>
    Sub RegisterExtensionAs(<MarshalAs(UnmanagedType.BStr)> ByRef extensionName As String)
    Sub GetNProps(ByRef props As Integer)
    ''' <summary>
    ''' Resolves a property name to the number that GetPropName, GetPropVal, SetPropVal,
    ''' IsPropReadable and IsPropWritable all take. Implementations and callers must therefore agree
    ''' on one numbering.
    ''' </summary>
    Sub FindProp(<MarshalAs(UnmanagedType.BStr)> ByVal propName As String, ByRef propNum As Integer)
    Sub GetPropName(ByVal propNum As Integer, ByVal propAlias As Integer, <MarshalAs(UnmanagedType.BStr)> ByRef propName As String)
    ''' <summary>
    ''' UnmanagedType.Struct marshals the Object as a VARIANT, so any VARIANT-compatible value can
    ''' pass in either direction.
    ''' </summary>
    Sub GetPropVal(ByVal propNum As Integer, <MarshalAs(UnmanagedType.Struct)> ByRef propVal As Object)
    Sub SetPropVal(ByVal propNum As Integer, <MarshalAs(UnmanagedType.Struct)> ByRef propVal As Object)
    Sub IsPropReadable(ByVal propNum As Integer, ByRef propRead As Boolean)
    Sub IsPropWritable(ByVal propNum As Integer, ByRef propWrite As Boolean)
    Sub GetNMethods(ByRef pMethods As Integer)
    ''' <summary>
    ''' Resolves a method name to the number used by GetMethodName, GetNParams, GetParamDefValue,
    ''' HasRetVal, CallAsProc and CallAsFunc.
    ''' </summary>
    Sub FindMethod(<MarshalAs(UnmanagedType.BStr)> ByVal methodName As String, ByRef methodNum As Integer)
    Sub GetMethodName(ByVal methodNum As Integer, ByVal methodAlias As Integer, <MarshalAs(UnmanagedType.BStr)> ByRef methodName As String)
    Sub GetNParams(ByVal methodNum As Integer, ByRef pParams As Integer)
    Sub GetParamDefValue(ByVal methodNum As Integer, ByVal paramNum As Integer, <MarshalAs(System.Runtime.InteropServices.UnmanagedType.Struct)> ByRef paramDefValue As Object)
    Sub HasRetVal(ByVal methodNum As Integer, ByRef retValue As Boolean)
    ''' <summary>
    ''' The arguments arrive as a SAFEARRAY of VARIANTs passed ByRef, so the callee can write values
    ''' back into the caller's array.
    ''' </summary>
    Sub CallAsProc(ByVal methodNum As Integer, <MarshalAs(UnmanagedType.SafeArray)> ByRef pParams() As Object)
    ''' <summary>
    ''' Like CallAsProc, but the method's result is handed back in retValue, which is marshalled as
    ''' a VARIANT.
    ''' </summary>
    Sub CallAsFunc(ByVal methodNum As Integer, <MarshalAs(UnmanagedType.Struct)> ByRef retValue As Object, <MarshalAs(UnmanagedType.SafeArray)> ByRef pParams() As Object)
End Interface


<Guid("ab634004-f13d-11d0-a459-004095e1daea"), System.Runtime.InteropServices.InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IAsyncEvent
    Sub SetEventBufferDepth(ByVal depth As Integer)
    Sub GetEventBufferDepth(ByRef depth As Long)
    ''' <summary>
    ''' Passes three BSTR strings (source, message, data) to the host as one external event.
    ''' </summary>
    Sub ExternalEvent(<MarshalAs(UnmanagedType.BStr)> ByVal source As String, <MarshalAs(UnmanagedType.BStr)> ByVal message As String, <MarshalAs(UnmanagedType.BStr)> ByVal data As String)
    Sub CleanBuffer()
End Interface


<Guid("AB634001-F13D-11d0-A459-004095E1DAEA"), System.Runtime.InteropServices.InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IInitDone
    ''' <summary>
    ''' The host's connection object arrives as an IDispatch pointer, so late-bound calls can later
    ''' be made on it.
    ''' </summary>
    Sub Init(<MarshalAs(UnmanagedType.IDispatch)> ByVal connection As Object)
    Sub Done()
    ''' <summary>
    ''' The information is written into a SAFEARRAY that the caller passes ByRef.
    ''' </summary>
    Sub GetInfo(<MarshalAs(UnmanagedType.SafeArray)> ByRef info() As Object)
End Interface


<Guid("AB634005-F13D-11D0-A459-004095E1DAEA"), System.Runtime.InteropServices.InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IStatusLine
    Sub SetStarusLine(<MarshalAs(UnmanagedType.BStr)> ByVal bstrStatusLine As String)
    Sub ResetStatusLine()
End Interface


''' <summary>
''' IMyComponent carries no Guid or InterfaceType attribute, so COM interop applies its defaults: a
''' dual interface whose IID is derived from the type itself.
''' </summary>
Public Interface IMyComponent
    Function Exchange(<MarshalAs(UnmanagedType.BStr)> ByVal strParam As String, <MarshalAs(UnmanagedType.BStr)> ByVal crmDbId As String) As String
    Function ExchangeFile(<MarshalAs(UnmanagedType.BStr)> ByVal strFileName As String, <MarshalAs(UnmanagedType.BStr)> ByVal crmDbId As String) As String
    Function GetConfigPath() As String
    Function GetConfigPathSchedule() As String
    Function GetVersion() As String
    Function SetConfiguration(<MarshalAs(UnmanagedType.BStr)> ByVal id As String) As Integer
    Function GetConfigParam(<MarshalAs(UnmanagedType.BStr)> ByVal paramName As String) As String
    Function SetConfigParam(<MarshalAs(UnmanagedType.BStr)> ByVal paramName As String, <MarshalAs(UnmanagedType.BStr)> ByVal paramValue As String) As Integer
    Function GetConfigParamSchedulere() As String
    Function GetConfigParamSchedulereConfig() As String
    Function DeleteConfigParamSchedulere(<MarshalAs(UnmanagedType.BStr)> ByVal id As String) As Integer
    Function SetConfigParamSchedulere(<MarshalAs(UnmanagedType.BStr)> ByVal id As String, <MarshalAs(UnmanagedType.BStr)> ByVal schemeName As String, <MarshalAs(UnmanagedType.BStr)> ByVal beginTime As String, <MarshalAs(UnmanagedType.BStr)> ByVal endTime As String, <MarshalAs(UnmanagedType.BStr)> ByVal period As String, <MarshalAs(UnmanagedType.BStr)> ByVal periodUnit As String, <MarshalAs(UnmanagedType.BStr)> ByVal crmDbId As String) As Integer
    ''' <summary>
    ''' configId has no MarshalAs attribute and takes the default string marshalling for this
    ''' interface.
    ''' </summary>
    Function SetConfigParamSchedulereEx(<MarshalAs(UnmanagedType.BStr)> ByVal id As String, <MarshalAs(UnmanagedType.BStr)> ByVal schemeName As String, <MarshalAs(UnmanagedType.BStr)> ByVal beginTime As String, <MarshalAs(UnmanagedType.BStr)> ByVal endTime As String, <MarshalAs(UnmanagedType.BStr)> ByVal period As String, <MarshalAs(UnmanagedType.BStr)> ByVal periodUnit As String, <MarshalAs(UnmanagedType.BStr)> ByVal crmDbId As String, configId As String) As Integer
    Function SendMail(<MarshalAs(UnmanagedType.BStr)> ByVal sFrom As String, <MarshalAs(UnmanagedType.BStr)> ByVal sTo As String, <MarshalAs(UnmanagedType.BStr)> ByVal subject As String, <MarshalAs(UnmanagedType.BStr)> ByVal messageText As String) As Integer
    ''' <summary>
    ''' userName and password have no MarshalAs attribute and use default string marshalling, unlike
    ''' the BStr-annotated parameters before them.
    ''' </summary>
    Function SendMailEx(<MarshalAs(UnmanagedType.BStr)> ByVal sFrom As String, <MarshalAs(UnmanagedType.BStr)> ByVal sTo As String, <MarshalAs(UnmanagedType.BStr)> ByVal subject As String, <MarshalAs(UnmanagedType.BStr)> ByVal messageText As String, <MarshalAs(UnmanagedType.BStr)> ByVal smtpServer As String, ByVal smtpPort As Integer, ByVal authType As Integer, ByVal userName As String, ByVal password As String, ByVal useSsl As Boolean) As Integer
    Function GetLinkUrl() As String
    Function DeleteLinkUrl(<MarshalAs(UnmanagedType.BStr)> ByVal id As String) As Integer
    Function SetLinkUrl(<MarshalAs(UnmanagedType.BStr)> ByVal id As String, <MarshalAs(UnmanagedType.BStr)> ByVal url As String, <MarshalAs(UnmanagedType.BStr)> ByVal password As String) As Integer
End Interface
