using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Net;
using System.Threading;
using System.Web.Services;
using System.Web.Services.Protocols;
using Sydador.DLC.Base.Common;

namespace Sydador.DLC.Base.DataExchange
{


	[GeneratedCodeAttribute("wsdl", "2.0.50727.3038")]
	[DebuggerStepThroughAttribute()]
	[DesignerCategoryAttribute("code")]
	[System.Web.Services.WebServiceBindingAttribute(Name = "xDataLinkSoap", Namespace = "http://www.sydador.example/xDataLink/")]
	public class xDataLinkClient : System.Web.Services.Protocols.SoapHttpClientProtocol
	{

		private SendOrPostCallback RequestOperationCompleted;

		private SendOrPostCallback GetWiredOperationCompleted;

		private SendOrPostCallback GetWiredParsOperationCompleted;



		public xDataLinkClient(string url)
		{
			System.Net.ServicePointManager.Expect100Continue = false;
			this.Url = url;
		}

		public event RequestCompletedEventHandler RequestCompleted;

		public event GetWiredCompletedEventHandler GetWiredCompleted;

		public event GetWiredParsCompletedEventHandler GetWiredParsCompleted;




		[System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.sydador.example/xDataLink/Request", RequestNamespace = "http://www.sydador.example/xDataLink/", ResponseNamespace = "http://www.sydador.example/xDataLink/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
		public string Request(string XMLData)
		{
			object[] results = this.Invoke("Request", new object[] {
                        XMLData});
			return ((string)(results[0]));
		}

		public System.IAsyncResult BeginRequest(string XMLData, System.AsyncCallback callback, object asyncState)
		{
			return this.BeginInvoke("Request", new object[] {
                        XMLData}, callback, asyncState);
		}

		public string EndRequest(System.IAsyncResult asyncResult)
		{
			object[] results = this.EndInvoke(asyncResult);
			return ((string)(results[0]));
		}

		public void RequestAsync(string XMLData)
		{
			this.RequestAsync(XMLData, null);
		}

		public void RequestAsync(string XMLData, object userState)
		{
			if ((this.RequestOperationCompleted == null))
			{
				this.RequestOperationCompleted = new System.Threading.SendOrPostCallback(this.OnRequestOperationCompleted);
			}
			this.InvokeAsync("Request", new object[] {
                        XMLData}, this.RequestOperationCompleted, userState);
		}

		private void OnRequestOperationCompleted(object arg)
		{
			if ((this.RequestCompleted != null))
			{
				System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
				this.RequestCompleted(this, new RequestCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
			}
		}



		[System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.sydador.example/xDataLink/GetWired", RequestNamespace = "http://www.sydador.example/xDataLink/", ResponseNamespace = "http://www.sydador.example/xDataLink/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
		public string GetWired(string SourceName, string SchemeName, string RequestType, string Password, string ServerName)
		{
			object[] results = this.Invoke("GetWired", new object[] {
                        SourceName,
                        SchemeName,
                        RequestType,
                        Password,
						ServerName});
			return ((string)(results[0]));
		}

		public System.IAsyncResult BeginGetWired(string SourceName, string SchemeName, string RequestType, string Password, string ServerName, System.AsyncCallback callback, object asyncState)
		{
			return this.BeginInvoke("GetWired", new object[] {
                        SourceName,
                        SchemeName,
                        RequestType,
                        Password,
						ServerName}, callback, asyncState);
		}

		public string EndGetWired(System.IAsyncResult asyncResult)
		{
			object[] results = this.EndInvoke(asyncResult);
			return ((string)(results[0]));
		}

		public void GetWiredAsync(string SourceName, string SchemeName, string RequestType, string Password, string ServerName)
		{
			this.GetWiredAsync(SourceName, SchemeName, RequestType, Password, ServerName, null);
		}

		public void GetWiredAsync(string SourceName, string SchemeName, string RequestType, string Password, string ServerName, object userState)
		{
			if ((this.GetWiredOperationCompleted == null))
			{
				this.GetWiredOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetWiredOperationCompleted);
			}
			this.InvokeAsync("GetWired", new object[] {
                        SourceName,
                        SchemeName,
                        RequestType,
                        Password,
						ServerName}, this.GetWiredOperationCompleted, userState);
		}

		private void OnGetWiredOperationCompleted(object arg)
		{
			if ((this.GetWiredCompleted != null))
			{
				System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
				this.GetWiredCompleted(this, new GetWiredCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
			}
		}



		[System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.sydador.example/xDataLink/GetWiredPars", RequestNamespace = "http://www.sydador.example/xDataLink/", ResponseNamespace = "http://www.sydador.example/xDataLink/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
		public string GetWiredPars(string SourceName, string SchemeName, string RequestType, string Password, string ServerName, string XMLGetData)
		{
			object[] results = this.Invoke("GetWiredPars", new object[] {
                        SourceName,
                        SchemeName,
                        RequestType,
                        Password,
                        ServerName,
						XMLGetData});
			return ((string)(results[0]));
		}

		public System.IAsyncResult BeginGetWiredPars(string SourceName, string SchemeName, string RequestType, string Password, string ServerName, string XMLGetData, System.AsyncCallback callback, object asyncState)
		{
			return this.BeginInvoke("GetWiredPars", new object[] {
                        SourceName,
                        SchemeName,
                        RequestType,
                        Password,
                        ServerName,
						XMLGetData}, callback, asyncState);
		}

		public string EndGetWiredPars(System.IAsyncResult asyncResult)
		{
			object[] results = this.EndInvoke(asyncResult);
			return ((string)(results[0]));
		}

		public void GetWiredParsAsync(string SourceName, string SchemeName, string RequestType, string Password, string ServerName, string XMLGetData)
		{
			this.GetWiredParsAsync(SourceName, SchemeName, RequestType, Password, ServerName, XMLGetData, null);
		}

		public void GetWiredParsAsync(string SourceName, string SchemeName, string RequestType, string Password, string ServerName, string XMLGetData, object userState)
		{
			if ((this.GetWiredParsOperationCompleted == null))
			{
				this.GetWiredParsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetWiredParsOperationCompleted);
			}
			this.InvokeAsync("GetWiredPars", new object[] {
                        SourceName,
                        SchemeName,
                        RequestType,
                        Password,
                        ServerName,
						XMLGetData}, this.GetWiredParsOperationCompleted, userState);
		}

		private void OnGetWiredParsOperationCompleted(object arg)
		{
			if ((this.GetWiredParsCompleted != null))
			{
				System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
				this.GetWiredParsCompleted(this, new GetWiredParsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
			}
		}


		public new void CancelAsync(object userState)
		{
			base.CancelAsync(userState);
		}
	}




	public class xDataLinkClientCompress : xDataLinkClient
	{
		public xDataLinkClientCompress(string xDataLinkUrl)
			: base(xDataLinkUrl)
		{

		}


		protected override WebRequest GetWebRequest(Uri uri)
		{
			var request = (HttpWebRequest)base.GetWebRequest(uri);
			request.Headers.Add("Accept-Encoding", "gzip, deflate");
			return new HttpWebRequestCompressed(request);

		}

	}

}
