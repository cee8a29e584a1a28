/*
 * These tests check that U2Json.U2JsonSerializer writes properties in declaration order and lists
 * as arrays, and that it turns both unset members and a null root into JSON null.
 */
using System.Collections.Generic;
using U2.Data.Client.U2Json;
using Xunit;

public class U2JsonTests
{
    public class Item { public string Name { get; set; } public List<int> Values { get; set; } public Item Child { get; set; } }

    [Fact]
    public void SerializesNestedObjectWithList()
    {
        var item = new Item { Name = "top", Values = new List<int> { 1, 2 }, Child = new Item { Name = "inner" } };
        Assert.Equal("{\"Name\":\"top\",\"Values\":[1,2],\"Child\":{\"Name\":\"inner\",\"Values\":null,\"Child\":null}}", U2Json.U2JsonSerializer(item));
    }

    [Fact]
    public void NullGivesJsonNull()
    {
        Assert.Equal("null", U2Json.U2JsonSerializer(null));
    }
}
