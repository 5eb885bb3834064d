/*
 * Checks a purchase-order XML document against stock in a Products table and returns it annotated.
 * CheckPO parses the order, lets GetPurchaseOrderNumber supply a number when needed, sorts the
 * part numbers and fetches the matching rows in one query sorted the same way. It walks both
 * sequences together, adding a quantityBackordered element where a part is missing or short. The
 * flag is true only when every part is found with enough stock.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.Services;
using System.Xml;
using System.Data.OleDb;

namespace POCheckAvailability
{
	public class CheckAvailability : System.Web.Services.WebService
	{
		private System.ComponentModel.IContainer components = null;
		public CheckAvailability()
		{
			//CODEGEN: This call is required by the ASP.NET Web Services Designer
			InitializeComponent();
		}
		#region Component Designer generated code
		
		private void InitializeComponent()
		{
		}

		protected override void Dispose( bool disposing )
		{
			if(disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);		
		}
		
		#endregion

		[WebMethod]
		public bool CheckPO(string PO,out string processedPO)
		{
			bool bResult = true;
			XmlDataDocument doc = new XmlDataDocument();
			doc.XmlResolver = null;
			doc.LoadXml(PO);

			XmlNodeList items;
			XmlNode item;
			int[] ordered;
			string query;
			int i=0;
			try
			{
				int purchaseOrder = GetPurchaseOrderNumber(doc);
				items = doc.SelectNodes("//purchaseRequest/list/item");
				ordered = new int[items.Count];
				query="";
				i=0;
				
				for ( ; i < items.Count; i++)
				{
					ordered[i] = Convert.ToInt32(items.Item(i).SelectSingleNode("partNumber").InnerText);
					if(Double.IsNaN(ordered[i]))
						throw new FormatException("The part number is not a valid number.");
					
					query+=ordered[i].ToString() + "','";
				}
				// Drops the trailing "','" separator. With no items the query is empty, so the
				// negative length throws and the outer catch returns false.
				query = query.Substring(0,query.Length-3);
				if(ordered.Length == 0)
					bResult = false;
				else
				{
					// Sorting matches ORDER BY ProductId below, so parts and rows can be walked
					// together in one pass.
					Array.Sort(ordered);
					
					string connectionString = (string)Application["NorthwindConnectionString"];
					
					string queryString = "SELECT ProductId, UnitsInStock FROM Products WHERE ProductId IN ('" + query + "') ORDER BY ProductId";
					OleDbConnection connection=new OleDbConnection(connectionString);
					OleDbCommand command = new OleDbCommand(queryString,connection);
					i=0;
					
					command.Connection.Open();
					OleDbDataReader reader = command.ExecuteReader(CommandBehavior.CloseConnection);
                    
					try
					{
						int quantity,partnumber=0,stock;
						i=0;
						for ( ; i < ordered.Length; i++)
						{
							// a row is read only for a part beyond the current one: a part not in
							// Products, or the same part again, keeps the row for the next part
							if((i == 0 || partnumber < ordered[i]) && !reader.Read())
							{
								// Rows ran out, so the remaining parts get no backorder element.
								bResult = false;
								break;
							}
							
							partnumber = reader.GetInt32(0);
							stock = reader.GetInt16(1);
							// the quantity of every item of this part, backordered on its first item
							XmlNodeList lines = doc.SelectNodes("//purchaseRequest/list/item[partNumber='" + ordered[i] + "']");
							item = lines[0];
							quantity = 0;
							foreach(XmlNode line in lines)
								quantity += Convert.ToInt16(line.SelectSingleNode("quantity").InnerText);
							if( (partnumber != ordered[i]) || ( stock < quantity ) )
							{
								bResult = false;
								if( item.SelectSingleNode("quantityBackordered") == null )
									item.InsertAfter(doc.CreateNode(XmlNodeType.Element,"quantityBackordered", ""), item.SelectSingleNode("quantity"));
								// Backorders the shortfall: 10 ordered against 4 in stock gives 6,
								// while a part with no row backorders all 10.
								item.SelectSingleNode("quantityBackordered").InnerText = (quantity - (partnumber == ordered[i] ? stock : 0)).ToString();
							}
						}
					}
					finally
					{
						try
						{
							reader.Close();
							connection.Close();
						}
						catch(Exception)
						{}
					}
				}
			}
			catch(Exception e)
			{
				bResult = false;
			}

			// Set even after an exception, so the caller gets the document as far as it was
			// changed, including any generated order number.
			processedPO = doc.InnerXml;
			return bResult;
		}
		/// <summary>
		/// Reads purchaseRequest/number. When it does not parse or is -1, it writes a random number
		/// from 1000 to 8999 into the node and returns it. A missing node throws, and CheckPO
		/// catches that.
		/// </summary>
		private int GetPurchaseOrderNumber(XmlDataDocument domXml)
		{
			int result = -1;
			
			XmlNode node = domXml.SelectSingleNode("//purchaseRequest/number");
			if(!Int32.TryParse(node.InnerText, out result))
				result = -1;
			
			if( result == -1 || Double.IsNaN(result) )
			{
				Random generate = new Random();
				result = (int) (generate.NextDouble()*8000) + 1000;
				node.InnerText = result.ToString();
			}
			return result;
		}
	}
}
