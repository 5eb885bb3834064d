/*
 * At startup, puts the OLE DB connection string for Northwind.mdb, mapped to its server path, in
 * application state.
 */
using System;
using System.Web;

namespace POCheckAvailability
{
	public class Global : System.Web.HttpApplication
	{
		protected void Application_Start(Object sender, EventArgs e)
		{
			Application["NorthwindConnectionString"] = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" + Server.MapPath("Northwind.mdb") + ";";
		}
	}
}
