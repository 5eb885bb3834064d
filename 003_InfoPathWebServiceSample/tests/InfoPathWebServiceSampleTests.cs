/*
 * Calls the InfoPath sample service's getEmployees, getOrders and updateOrders over SOAP and
 * checks the returned XML against known rows. The updateOrders tests then read the Orders table
 * straight from the data file to see what was stored. Call unwraps the SOAP Body to the method's
 * response element. ShippedOrder builds one Order entry for an updateOrders request, and
 * AssertOrder checks one order of a getOrders list.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Xml;
using Mono.Data.Sqlite;
using Xunit;

// Through the hosted service (./services start), over the data of ../src/infnwind.sql.
public class InfoPathWebServiceSampleTests
{
	const string Url = "http://localhost/InfoPathWebServiceSample/InfoPathWebServiceSample.asmx";

	static XmlElement Call(string method, string parameters)
	{
		// The Body's first child is the method's response element, such as getOrdersResponse; on a
		// failure it is the soap:Fault element instead.
		return (XmlElement)Soap.Call(Url, method, parameters).FirstChild;
	}

	static string ShippedOrder(int orderID, string shippedDate)
	{
		// shippedDate is inserted as given, so it must already be in the xs:dateTime form the
		// tests use, e.g. 1996-08-01T00:00:00.
		return "<Order><OrderID>" + orderID + "</OrderID><ShippedDate>" + shippedDate + "</ShippedDate></Order>";
	}

	[Fact]
	public void GetEmployeesListsEveryEmployeeWithFullname()
	{
		XmlElement response = Call("getEmployees", "");
		// getEmployeesResult is expected to be empty; the employee list arrives in the separate
		// employees element.
		Assert.Equal("", response["getEmployeesResult"].InnerText);
		XmlNodeList employees = response["employees"].ChildNodes;
		Assert.Equal(4, employees.Count);
		Assert.Equal("1", employees[0]["EmployeeID"].InnerText);
		Assert.Equal("Nancy Davolio", employees[0]["Fullname"].InnerText);
		Assert.Equal("Margaret Peacock", employees[3]["Fullname"].InnerText);
	}

	static void AssertOrder(XmlNode order, string orderID, string customer, string orderDate, string shippedDate, decimal total, double averageDiscount)
	{
		Assert.Equal(orderID, order["OrderID"].InnerText);
		Assert.Equal(customer, order["CustomerName"].InnerText);
		// Dates come back as xs:dateTime at midnight, so callers pass only the date part.
		Assert.Equal(orderDate + "T00:00:00", order["OrderDate"].InnerText);
		Assert.Equal(shippedDate + "T00:00:00", order["ShippedDate"].InnerText);
		// The invariant culture keeps the decimal point readable whatever the machine's culture;
		// the discount is compared to 4 places so that floating-point rounding of an average
		// cannot fail the test.
		Assert.Equal(total, decimal.Parse(order["Total"].InnerText, CultureInfo.InvariantCulture));
		Assert.Equal(averageDiscount, double.Parse(order["AverageDiscount"].InnerText, CultureInfo.InvariantCulture), 4);
	}

	[Fact]
	public void GetOrdersGivesCustomerDatesTotalAndAverageDiscount()
	{
		XmlElement orders = Call("getOrders", "<employeeID>1</employeeID>")["orders"];
		Assert.Equal("1", orders["EmployeeID"].InnerText);
		XmlNodeList list = orders["OrderList"].ChildNodes;
		// Worked numbers for the second order: 18.60 x 9 + 42.40 x 40 = 167.4 + 1696 = 1863.4, and
		// (0.1 + 0.2) / 2 = 0.15.
		Assert.Equal(2, list.Count);
		// 14.00 x 12 + 9.80 x 10 + 34.80 x 5; no discounts
		AssertOrder(list[0], "10248", "Vins et alcools Chevalier", "1996-07-04", "1996-07-16", 440m, 0);
		// not shipped; 18.60 x 9 + 42.40 x 40; discounts 0.1 and 0.2
		AssertOrder(list[1], "10249", "Hanari Carnes", "1996-07-05", "0001-01-01", 1863.4m, 0.15);
	}

	[Fact]
	public void GetOrdersOfEmployeeWithoutOrdersIsEmpty()
	{
		XmlElement orders = Call("getOrders", "<employeeID>3</employeeID>")["orders"];
		Assert.Equal("3", orders["EmployeeID"].InnerText);
		// An employee with no orders still gets the orders element with its EmployeeID and an
		// empty OrderList.
		Assert.Empty(orders["OrderList"].ChildNodes);
	}

	// The ShippedDate values of the employee's orders in the data file, by OrderID.
	static object[] ShippedDates(int employeeID)
	{
		// The data file is reached from the test binaries' directory, four levels up and into the
		// service's src folder, and is opened with SQLite directly.
		string dataFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/infnwind.mdb");
		using (SqliteConnection connection = new SqliteConnection("Data Source=" + dataFile))
		{
			connection.Open();
			SqliteCommand command = new SqliteCommand("SELECT ShippedDate FROM Orders WHERE EmployeeID = @employeeID ORDER BY OrderID", connection);
			command.Parameters.AddWithValue("@employeeID", employeeID);
			List<object> dates = new List<object>();
			using (SqliteDataReader reader = command.ExecuteReader())
				while (reader.Read())
					dates.Add(reader.GetValue(0));
			return dates.ToArray();
		}
	}

	[Fact]
	public void UpdateOrdersWritesShippedDates()
	{
		// 10251 had no ShippedDate, 10252 had one.
		XmlElement response = Call("updateOrders", "<orderList><EmployeeID>4</EmployeeID><OrderList>" +
			ShippedOrder(10251, "1996-08-01T00:00:00") + ShippedOrder(10252, "1996-08-02T10:30:00") + "</OrderList></orderList>");
		// A successful call answers with updateOrdersResponse rather than a Fault.
		Assert.Equal("updateOrdersResponse", response.LocalName);
		// The 10:30 time of day comes back too, so the time part is stored and not only the date.
		Assert.Equal(new object[] { new DateTime(1996, 8, 1), new DateTime(1996, 8, 2, 10, 30, 0) }, ShippedDates(4));
	}

	[Fact]
	public void UpdateOrdersKeepsAnOrderSentBackUnshippedEmpty()
	{
		// 10249 is not shipped: getOrders gives it as 0001-01-01.
		Call("updateOrders", "<orderList><EmployeeID>1</EmployeeID><OrderList>" + ShippedOrder(10249, "0001-01-01T00:00:00") + "</OrderList></orderList>");
		// Order 10248 keeps 1996-07-16 and 10249 stays NULL: the 0001-01-01 value is not stored as
		// a date.
		Assert.Equal(new object[] { new DateTime(1996, 7, 16), DBNull.Value }, ShippedDates(1));
	}

	[Fact]
	public void UpdateOrdersOfAnotherEmployeesOrderIsAFault()
	{
		XmlElement body = Soap.Call(Url, "updateOrders", "<orderList><EmployeeID>2</EmployeeID><OrderList>" +
			ShippedOrder(10248, "1996-08-01T00:00:00") + "</OrderList></orderList>");
		// Order 10248 belongs to employee 1, so sending it under EmployeeID 2 must give a
		// soap:Fault in the Body.
		Assert.Equal("Fault", body.FirstChild.LocalName);
	}
}
