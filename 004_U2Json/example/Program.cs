// Example: serializes a small object graph with U2JsonSerializer and prints the JSON.
using System;
using System.Collections.Generic;
using U2.Data.Client.U2Json;

/// <summary>
/// Builds one Order with a nested Customer and a two-item string list, then writes whatever
/// U2Json.U2JsonSerializer returns for it to the console.
/// </summary>
internal static class Program
{
    private static void Main()
    {
        var order = new Order { Id = 7, Customer = new Customer { Name = "Ada", City = "London" }, Lines = new List<string> { "tea", "cake" } };
        Console.WriteLine(U2Json.U2JsonSerializer(order));
    }
}

/// <summary>
/// Plain classes with public auto-properties and no behavior, declared to give the example an
/// object graph with a nested object and a list.
/// </summary>
public class Customer { public string Name { get; set; } public string City { get; set; } }
public class Order { public int Id { get; set; } public Customer Customer { get; set; } public List<string> Lines { get; set; } }
