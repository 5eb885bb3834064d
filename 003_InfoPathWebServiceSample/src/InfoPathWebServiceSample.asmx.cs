using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.Services;
using System.Data.OleDb;

namespace InfoPathWebServiceSample
{
	public class Employee
	{
		int employeeID;
		string Fname;
		string Lname;		
		string fullName;
				
		public int EmployeeID
		{
			get
			{
				return employeeID;
			}
			set
			{
				employeeID=value;
			}
		}
		public string Firstname
		{
			get
			{
				return Fname;
			}
			set
			{
				Fname=value;
			}
		}	
		
		public string Lastname
		{
			get
			{
				return Lname;
			}
			set
			{
				Lname=value;
			}
		}
		public string Fullname
		{
			get
			{
				return fullName;
			}
			set
			{
				fullName=value;
			}
		}
		
	}
	
	public class Orders
	{
		int employeeID = 0;
		Order [] orders = null;

		public int EmployeeID
		{
			get
			{
				return employeeID;
			}
			set
			{
				employeeID=value;
			}
		}

		public Order [] OrderList
		{
			get
			{
				return orders;
			}
			set
			{
				orders = value;
			}
		}		
	}
	/// <summary>
	/// This Web Service provides information about employees and orders.
	/// It is used as a sample to create data connections within an InfoPath form.
	/// </summary>
	public class InfoPathWebServiceSample : System.Web.Services.WebService
	{

		DataSet employeeList = new DataSet("Employees");
		string northwindPath;
		DataView orderDetails;

		public InfoPathWebServiceSample()
		{
			northwindPath = Server.MapPath("") + @"\infnwind.mdb";

			InitializeComponent();
		}
	
		private void InitializeComponent()
		{
		}
		#region Component Designer generated code
		
		//Required by the Web Services Designer 
		private IContainer components = null;
				
		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if(disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);		
		}
		

		#endregion

		private void getAverageAndTotal(int orderID, out decimal total, out float average)
		{
			total = 0;
			average = 0;

			orderDetails.RowFilter = "OrderID="+orderID;

			for (int i=0; i < orderDetails.Count; i++)
			{
				// compute sum
				// total += UnitPrice*Quantity
				total += (decimal)orderDetails[i]["UnitPrice"] * (short)orderDetails[i]["Quantity"];

				// compute average
				// average += Discount
				average += (float)orderDetails[i]["Discount"];
			}

			// average /= count, for an order with details
			if (orderDetails.Count > 0)
				average /= orderDetails.Count;
		}

		#region Web Methods
		[WebMethod	(
					Description="Returns the list of employees. " +
					"The list is returned as the OUT parameter.\n" +
					"Method's return value is used for error messages.",
					CacheDuration=300
					)]
		public string getEmployees(out Employee [] employees)
		{
			try
			{
				// connect to the Northwind database within the Access file:
				OleDbConnection cn = new OleDbConnection
					("Provider=Microsoft.Jet.OLEDB.4.0; " +
					"Data Source=" + northwindPath + ";");
				OleDbCommand cmd = cn.CreateCommand();
				// query employees table
				cmd.CommandText = "SELECT EmployeeID,Firstname,Lastname FROM Employees";
				cn.Open();
				try
				{
					OleDbDataAdapter dataAdapter= new OleDbDataAdapter(cmd);
					// Get the Employees table
					dataAdapter.Fill(employeeList,"Employees");
				}
				finally
				{
					cn.Close();
				}
				employees = new Employee [employeeList.Tables[0].Rows.Count];
			}
			catch(Exception ex)
			{
				employees = null;
				//Pass this exception back to InfoPath in the SoapException structure
				throw new System.Web.Services.Protocols.SoapException(ex.Message, System.Web.Services.Protocols.SoapException.ServerFaultCode, ex);
			}

			for (int i=0; i < employeeList.Tables[0].Rows.Count; i ++)
			{
				Employee emp = new Employee();
				emp.EmployeeID = (int)employeeList.Tables[0].Rows[i]["EmployeeID"];
				emp.Firstname = (string)employeeList.Tables[0].Rows[i]["Firstname"];
				emp.Lastname = (string)employeeList.Tables[0].Rows[i]["Lastname"];
				emp.Fullname = emp.Firstname+" "+emp.Lastname;
				employees[i] = emp;
			}
			return "";
		}

		[WebMethod	(
					Description="Given an EmployeeID, returns all orders submitted by " +
					"that Employee.\n" +
					"Orders list is returned as the OUT parameter. " +
					"Method's return value is used for error messages.",
					CacheDuration=300
					)]
		public string getOrders(int employeeID, out Orders orders)
		{
			DataSet orderList = new DataSet();

			float average = 0;
			decimal total = 0;

			
			try
			{
				// connect to the Northwind database within the Access file:
				OleDbConnection cn = new OleDbConnection
					("Provider=Microsoft.Jet.OLEDB.4.0; " +
					"Data Source=" + northwindPath + ";");
				OleDbCommand cmd = cn.CreateCommand();
				// query order details
				cmd.CommandText = 
					"SELECT orders.OrderID,UnitPrice,Quantity,Discount FROM orders,[Order Details] "+
					"where orders.OrderID=[Order Details].OrderID "+
					"AND EmployeeID=" +  employeeID;
				OleDbCommand cmd1 = cn.CreateCommand();
				cmd1.CommandText = 
					"SELECT orders.OrderID,OrderDate,ShippedDate,customers.CompanyName FROM orders,customers "+
					"where orders.CustomerID=customers.CustomerID "+
					"AND EmployeeID=" +  employeeID;

				cn.Open();
				try
				{
					// Get orders
						OleDbDataAdapter dataAdapter = new OleDbDataAdapter(cmd1);
					dataAdapter.Fill(orderList,"Orders");

					orders = new Orders();
				    orders.OrderList = new Order [orderList.Tables[0].Rows.Count];

					// Get order details
					OleDbDataAdapter dataAdapter1 = new OleDbDataAdapter(cmd);
					DataSet ds = new DataSet();
					dataAdapter1.Fill(ds,"Order Details");
					orderDetails = new DataView(ds.Tables[0]);
				}
				finally
				{
					cn.Close();
				}
			}
			catch(Exception ex)
			{
				orders = null;
				//Pass this exception back to InfoPath in the SoapException structure
				throw new System.Web.Services.Protocols.SoapException(ex.Message, System.Web.Services.Protocols.SoapException.ServerFaultCode, ex);
			}

			orders.EmployeeID = employeeID;

			for (int i=0; i < orderList.Tables[0].Rows.Count; i ++)
			{
				Order order = new Order();
				order.OrderID = (int)orderList.Tables[0].Rows[i]["OrderID"];

				order.CustomerName = (string)orderList.Tables[0].Rows[i]["CompanyName"];

				order.OrderDate = (DateTime)orderList.Tables[0].Rows[i]["OrderDate"];
				// if date is empty, return DateTime.MinValue
				if (orderList.Tables[0].Rows[i]["ShippedDate"] == System.DBNull.Value)
					order.ShippedDate = DateTime.MinValue;
				else
					order.ShippedDate = (DateTime)orderList.Tables[0].Rows[i]["ShippedDate"];

				// Compute total and average discounts for that order:
				getAverageAndTotal(order.OrderID, out total, out average);
				order.Total = total;
				order.AverageDiscount = average;
				orders.OrderList[i] = order;
			}
			return "";
		}

		[WebMethod	(
					Description="Updates the shipped date of the orders list.\n" +
					"Method's return value is used for error messages."
					)]
		public string updateOrders(Orders orderList)
		{
			DataSet orders = new DataSet();
			try
			{
				// connect to the Northwind database within the Access file:
				OleDbConnection cn = new OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; " + "Data Source=" + northwindPath + ";");
				OleDbCommand cmd = cn.CreateCommand();
				// query orders table
				cmd.CommandText = "SELECT ShippedDate,OrderID FROM orders where " +
								  "EmployeeID=" +  orderList.EmployeeID;
				
				cn.Open();
				try
				{
					OleDbDataAdapter dataAdapter = new OleDbDataAdapter(cmd);
					OleDbCommandBuilder cb = new OleDbCommandBuilder( dataAdapter );
					
					// Get the Orders table
					dataAdapter.Fill(orders,"Orders");

					DataView dv = new DataView(orders.Tables[0]);
				
					// Write through order's new ShippedDates in Orders DataSet 
					for (int i=0; i < orderList.OrderList.Length; i++)
					{
						dv.RowFilter="OrderID="+orderList.OrderList[i].OrderID;
						// getOrders gives DateTime.MinValue for an order not shipped: write it back as empty
						if (orderList.OrderList[i].ShippedDate == DateTime.MinValue)
							dv[0]["ShippedDate"] = System.DBNull.Value;
						else
							dv[0]["ShippedDate"] = orderList.OrderList[i].ShippedDate;
					}

					// Update DB
					dataAdapter.Update(orders, "Orders");				
							
				}
				finally
				{
					cn.Close();
				}
			}
			catch(Exception ex)
			{
				//Pass this exception back to InfoPath in the SoapException structure
				throw new System.Web.Services.Protocols.SoapException(ex.Message, System.Web.Services.Protocols.SoapException.ServerFaultCode, ex);
			}
			return "";
		}
		#endregion
	}
}
