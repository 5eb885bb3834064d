/*
 * Checks that the facade returns the stock service's verdict and the processed purchase request:
 * false with a backordered item when a part runs short, true with no backorder otherwise.
 */
using BTCheckAvailabilityProxy;
using Xunit;

// Through the facade against the hosted stock check service (./services start).
public class CheckAvailabilityTests
{
	[Fact]
	public void CheckPOReturnsTheServiceVerdictAndProcessedPO()
	{
		ICheckAvailability facade = new CheckAvailability();
		string processedPO;
		Assert.False(facade.CheckPO("<purchaseRequest><number>7</number><list><item><partNumber>2</partNumber><quantity>20</quantity></item>" +
			"<item><partNumber>1</partNumber><quantity>1</quantity></item></list></purchaseRequest>", out processedPO));
		// Part 2 asked for 20 comes back 3 short, and quantityBackordered must sit right after
		// quantity.
		Assert.Contains("<partNumber>2</partNumber><quantity>20</quantity><quantityBackordered>3</quantityBackordered>", processedPO);
		Assert.True(facade.CheckPO("<purchaseRequest><number>7</number><list><item><partNumber>1</partNumber><quantity>39</quantity></item>" +
			"</list></purchaseRequest>", out processedPO));
		Assert.DoesNotContain("quantityBackordered", processedPO);
	}
}
