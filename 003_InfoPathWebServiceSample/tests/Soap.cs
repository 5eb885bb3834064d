using System.IO;
using System.Net;
using System.Text;
using System.Xml;

// Posts SOAP 1.1 requests to the hosted web services, as their clients do.
static class Soap
{
	// Calls method (namespace http://tempuri.org/) with the given parameter elements; returns the
	// response's Body element, which holds either the method's response or a soap:Fault.
	public static XmlElement Call(string url, string method, string parameters)
	{
		HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
		request.Method = "POST";
		request.ContentType = "text/xml; charset=utf-8";
		request.Headers.Add("SOAPAction", "\"http://tempuri.org/" + method + "\"");
		byte[] body = Encoding.UTF8.GetBytes("<soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body><" +
			method + " xmlns=\"http://tempuri.org/\">" + parameters + "</" + method + "></soap:Body></soap:Envelope>");
		using (Stream stream = request.GetRequestStream())
			stream.Write(body, 0, body.Length);
		WebResponse response;
		try
		{
			response = request.GetResponse();
		}
		catch (WebException e) when (e.Response != null)
		{
			response = e.Response;
		}
		XmlDocument doc = new XmlDocument();
		using (response)
			doc.Load(response.GetResponseStream());
		return (XmlElement)doc.DocumentElement.FirstChild;
	}
}
