/*
 * Posts purchase requests to the POCheckAvailability service's CheckPO and checks its verdict and
 * the processed purchase request. The CheckPO helper builds the request from a number and Item
 * fragments, sends it escaped as the PO string and loads the returned processedPO string into an
 * XmlDocument. The cases cover a short item, a fully stocked order with a generated number,
 * unknown and non-numeric parts, a part repeated across items and a non-numeric quantity.
 */
using System;
using System.IO;
using System.Security;
using Mono.Data.Sqlite;
using System.Xml;
using Xunit;

// Through the hosted service (./services start); Products stock: 1:39, 2:17, 3:13, 4:53, 5:0.
public class CheckAvailabilityTests
{
	static bool CheckPO(string number, string items, out XmlDocument processedPO)
	{
		string po = "<purchaseRequest><number>" + number + "</number><list>" + items + "</list></purchaseRequest>";
		XmlElement response = (XmlElement)Soap.Call("http://localhost/POcheckavailability/CheckAvailability.asmx",
			"CheckPO", "<PO>" + SecurityElement.Escape(po) + "</PO>").FirstChild;
		processedPO = new XmlDocument();
		processedPO.LoadXml(response["processedPO"].InnerText);
		return bool.Parse(response["CheckPOResult"].InnerText);
	}

	static string Item(string partNumber, int quantity)
	{
		return "<item><partNumber>" + partNumber + "</partNumber><quantity>" + quantity + "</quantity></item>";
	}

	[Fact]
	public void ShortItemIsBackorderedAlone()
	{
		XmlDocument po;
		// Part 3 has 13 in stock, so 20 leaves 7 backordered; part 1 (5 of 39) and part 2 (exactly
		// 17 of 17) are filled.
		Assert.False(CheckPO("42", Item("3", 20) + Item("1", 5) + Item("2", 17), out po));
		XmlNodeList backordered = po.SelectNodes("//item/quantityBackordered");
		Assert.Single(backordered);
		Assert.Equal("7", backordered[0].InnerText);
		Assert.Equal("3", backordered[0].ParentNode["partNumber"].InnerText);
		Assert.Equal("quantity", backordered[0].PreviousSibling.Name);
		Assert.Equal("42", po.SelectSingleNode("//number").InnerText);
	}

	[Fact]
	public void AllInStockIsTrueAndNumberMinusOneIsGenerated()
	{
		XmlDocument po;
		// Part 4 at exactly its stock of 53 is not backordered, and the number -1 is replaced by
		// one from 1000 to 8999.
		Assert.True(CheckPO("-1", Item("4", 53) + Item("2", 1), out po));
		Assert.Null(po.SelectSingleNode("//quantityBackordered"));
		int number = int.Parse(po.SelectSingleNode("//number").InnerText);
		Assert.InRange(number, 1000, 8999);
	}

	[Fact]
	public void UnknownPartIsFalse()
	{
		XmlDocument po;
		Assert.False(CheckPO("42", Item("1", 1) + Item("99", 1), out po));
	}

	[Fact]
	public void PartNumberNotANumberIsFalse()
	{
		XmlDocument po;
		Assert.False(CheckPO("42", Item("x", 1), out po));
	}

	[Fact]
	public void MissingOrRepeatedPartIsBackorderedOnItsOwnItem()
	{
		XmlDocument po;
		// 0 is not in Products; part 2 (stock 17) is asked for twice, 10 + 10
		Assert.False(CheckPO("42", Item("0", 3) + Item("2", 10) + Item("4", 1) + Item("2", 10), out po));
		XmlNodeList backordered = po.SelectNodes("//item/quantityBackordered");
		Assert.Equal(2, backordered.Count);
		Assert.Equal("0", backordered[0].ParentNode["partNumber"].InnerText);
		// Part 0 is backordered in full, 3; for part 2 the first 10 are filled and the second item
		// gets 20 - 17 = 3 backordered.
		Assert.Equal("3", backordered[0].InnerText);
		Assert.Equal("2", backordered[1].ParentNode["partNumber"].InnerText);
		Assert.Equal("3", backordered[1].InnerText);
	}

	[Fact]
	public void QuantityNotANumberIsFalseAndLeavesTheDataFileFree()
	{
		XmlDocument po;
		Assert.False(CheckPO("42", "<item><partNumber>2</partNumber><quantity>x</quantity></item>", out po));
		string dataFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/Northwind.mdb");
		using (SqliteConnection connection = new SqliteConnection("Data Source=" + dataFile))
		{
			connection.Open();
			// "database is locked" while the check's reader is left open
			new SqliteCommand("BEGIN EXCLUSIVE; COMMIT", connection) { CommandTimeout = 1 }.ExecuteNonQuery();
		}
	}
}
