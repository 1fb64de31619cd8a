// Этот исходный код был создан с помощью wsdl, версия=2.0.50727.3038.

using Sydador.DLC.Base.DataExchange;

/// <remarks/>
[System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
public delegate void GetWiredCompletedEventHandler(object sender, GetWiredCompletedEventArgs e);

/// <remarks/>
[System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
public delegate void GetWiredParsCompletedEventHandler(object sender, GetWiredParsCompletedEventArgs e);

/// <remarks/>
[System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
public delegate void RequestCompletedEventHandler(object sender, RequestCompletedEventArgs e);
