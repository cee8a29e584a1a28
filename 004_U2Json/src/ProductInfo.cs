/*
 * Holds string constants for company and product metadata, grouped per product as name, title and
 * description; as const fields, their values are inlined wherever they are used.
 */
using System;

internal sealed class ProductInfo
{
	/// <summary>
	/// The trademark constant below carries the same text as this one.
	/// </summary>
	internal const String COMPANY_COPYRIGHT = "© Example Corp. All rights reserved";
	internal const String COMPANY_TRADEMARK = "© Example Corp. All rights reserved";
	internal const String COMPANY_NAME = "Example Corp.";

	/// <summary>
	/// Each product group repeats one string for its name, title and description.
	/// </summary>
	internal const String ADDINS_PRODUCT_NAME = "U2 Toolkit for .NET Developer";
	internal const String ADDINS_TITLE = "U2 Toolkit for .NET Developer";
	internal const String ADDINS_DESCRIPTION = "U2 Toolkit for .NET Developer";

	internal const String DDEXPROVIDER_PRODUCT_NAME = "U2 DDEX Provider";
	internal const String DDEXPROVIDER_TITLE = "U2 DDEX Provider";
	internal const String DDEXPROVIDER_DESCRIPTION = "U2 DDEX Provider";

	internal const String U2LOG_PRODUCT_NAME = "U2 LOGGING USING Microsoft Enterprise Library";
	internal const String U2LOG_TITLE = "U2 LOGGING USING Microsoft Enterprise Library";
	internal const String U2LOG_DESCRIPTION = "U2 LOGGING USING Microsoft Enterprise Library";
}
