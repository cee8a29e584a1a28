' Fetches source and set metadata from a JSON web API, resolves a set reference that is either a
' single identifier or a bracketed date range, and flattens deserialized account records into
' ADO.NET DataSets. Two record shapes are handled: returns, which hold payments and contacts per
' account, and initial records, which hold people and their phones, addresses and emails. Each
' Create function builds empty typed tables, and the matching Process function fills them by table
' and column position, copying the source and set metadata onto every row. All writes use numeric
' indexes, so the table and column order in each Create function must stay in step with its
' Process function.
Imports System.Data
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports System.Collections.Generic

''' <summary>
''' Holds the HTTP helpers, the DataSet builders, the URL parsers and the JSON model classes. As a
''' module, its members are shared and can be called without qualification.
''' </summary>
Module DataSent_M

    ''' <summary>
    ''' Requests one source by identifier from a fixed API host, blocking on .Result until the
    ''' response arrives. A non-success status makes EnsureSuccessStatusCode throw, and that lands
    ''' in the Catch along with network and JSON errors. The message goes to the console and the
    ''' function falls through to return an empty SourceInfo. Callers therefore get Nothing strings
    ''' and the default Date instead of an exception.
    ''' </summary>
    Function GetSourceInfo(SourceID As String) As SourceInfo
        ' A new HttpClient is created and disposed on each call. The Using block disposes it
        ' whether the Try returns or the Catch runs.
        Using client As New HttpClient()
            Try
                ' The identifier is interpolated into the path as is. It is expected to be a plain
                ' alphanumeric token, such as the one GetSource extracts.
                Dim response As HttpResponseMessage = client.GetAsync($"https://dev-ar.datasent.com/api/source/{SourceID}").Result
                response.EnsureSuccessStatusCode()
                ' Both waits are synchronous. The body is read as text and mapped onto SourceInfo
                ' through its JsonProperty names.
                Return JsonConvert.DeserializeObject(Of SourceInfo)(response.Content.ReadAsStringAsync().Result)
            Catch ex As Exception
                ' Because the calls block on .Result, a failure inside GetAsync arrives wrapped in
                ' an AggregateException. The printed text is then the wrapper's message, and the
                ' underlying cause stays in InnerException.
                Console.WriteLine($"An error occurred: {ex.Message}")
            End Try
        End Using
        ' Reached only after an exception has been caught, so an empty object signals failure. Its
        ' SourceId is Nothing.
        Return New SourceInfo()
    End Function

    ''' <summary>
    ''' Lists every source under a caller-supplied API base. The base is joined directly with
    ''' "source", so it must end with a slash: a base ending in "/api/" yields "/api/source". On any
    ''' failure the error goes to the console and an empty list is returned. An empty result
    ''' therefore looks the same whether the call failed or the API has no sources.
    ''' </summary>
    Function GetSources(URL As String) As List(Of SourceInfo)
        Using client As New HttpClient()
            Try
                Dim response As HttpResponseMessage = client.GetAsync($"{URL}source").Result
                response.EnsureSuccessStatusCode()
                ' Expects a JSON array. An object body makes DeserializeObject throw, and the call
                ' falls through to the empty list.
                Return JsonConvert.DeserializeObject(Of List(Of SourceInfo))(response.Content.ReadAsStringAsync().Result)
            Catch ex As Exception
                Console.WriteLine($"An error occurred: {ex.Message}")
            End Try
        End Using
        Return New List(Of SourceInfo)()
    End Function

    ''' <summary>
    ''' Fetches one set of one source from the same fixed host as GetSourceInfo. Errors follow the
    ''' same pattern: a console message and an empty SetInfo whose SetId is Nothing. GetSets uses
    ''' this function when the set reference is a single identifier.
    ''' </summary>
    Function GetSetInfo(SourceID As String, SetID As String) As SetInfo
        Using client As New HttpClient()
            Try
                Dim response As HttpResponseMessage = client.GetAsync($"https://dev-ar.datasent.com/api/source/{SourceID}/set/{SetID}").Result
                response.EnsureSuccessStatusCode()
                Return JsonConvert.DeserializeObject(Of SetInfo)(response.Content.ReadAsStringAsync().Result)
            Catch ex As Exception
                Console.WriteLine($"An error occurred: {ex.Message}")
            End Try
        End Using
        Return New SetInfo()
    End Function

    ''' <summary>
    ''' Fetches every set of a source as a list. GetSets filters this list by creation time when the
    ''' set reference is a range. A failure yields an empty list, so a range lookup against an
    ''' unreachable API selects no sets and raises no exception.
    ''' </summary>
    Function GetSourceSets(source As String) As List(Of SetInfo)
        Using client As New HttpClient()
            Try
                Dim response As HttpResponseMessage = client.GetAsync($"https://dev-ar.datasent.com/api/source/{source}/set").Result
                response.EnsureSuccessStatusCode()
                Return JsonConvert.DeserializeObject(Of List(Of SetInfo))(response.Content.ReadAsStringAsync().Result)
            Catch ex As Exception
                Console.WriteLine($"An error occurred: {ex.Message}")
            End Try
        End Using
        Return New List(Of SetInfo)()
    End Function

    ''' <summary>
    ''' Turns a set reference, as returned by GetSet, into a list of SetInfo. A reference containing
    ''' "RANGE:" in any letter case is treated as a range token and resolved against all sets of the
    ''' source. Anything else is treated as a single set identifier. Exceptions from date parsing
    ''' are not caught here and reach the caller.
    ''' </summary>
    Function GetSets(source As String, URLSet As String) As List(Of SetInfo)

        Dim ListOfSets As New List(Of SetInfo)

        ' The test is case-insensitive because the input is upper-cased first. The original string
        ' is what gets parsed below.
        If URLSet.ToUpper.Contains("RANGE:") Then
            ' Worked example: the token {RANGE:'A','B':ENDRANGE} loses its markers and splits on
            ' the comma into 'A' and 'B', each still wrapped in quotes. Elements after the second
            ' are ignored. With fewer than two elements, reading the end bound throws
            ' IndexOutOfRangeException.
            Dim RangeSet As String() = URLSet.Replace("{RANGE:", "").Replace(":ENDRANGE}", "").Split(",")

            ' Single quotes are removed before CDate parses the text using the current culture's
            ' date rules. Text that is not a date throws InvalidCastException.
            Dim startDate As Date = CDate(RangeSet(0).Replace("'", ""))

            Dim endDate As Date = CDate(RangeSet(1).Replace("'", ""))

            ' All sets of the source are fetched once and filtered locally. If the fetch failed,
            ' the list is empty and so is the result.
            Dim Results As List(Of SetInfo) = GetSourceSets(source)

            For Each obj As SetInfo In Results
                ' Both bounds are inclusive: a set created exactly at startDate or exactly at
                ' endDate is kept. The comparison uses the full date and time of CreatedAt.
                If obj.CreatedAt >= startDate AndAlso obj.CreatedAt <= endDate Then
                    ListOfSets.Add(obj)
                End If
            Next

        Else
            ' In the single-set case the list always holds exactly one element. That is true even
            ' when the lookup failed and the element is an empty SetInfo.
            ListOfSets.Add(GetSetInfo(source, URLSet))
        End If


        ' In the range case the sets keep the order of the API's list, because the filter does not
        ' sort.
        Return ListOfSets

    End Function

    ''' <summary>
    ''' Builds the empty DataSet for return records: UnionReturn at index 0, AccountReturn at 1,
    ''' PaymentsReturn at 2 and ContactsReturn at 3. These match the positional Tables(n) calls in
    ''' ProcessDataSentReturns. Columns added without a type are String columns, and typed columns
    ''' reject values they cannot convert. Reordering or inserting a column shifts every later
    ''' Item(n) write in the Process function.
    ''' </summary>
    Function CreateDatasentReturnsDS() As DataSet
        Dim ds As New DataSet

        ' UnionReturn holds the columns of all three detail tables side by side: account fields at
        ' 0 to 14, payment fields at 15 to 18, contact fields at 19 to 22, source fields at 23 to
        ' 28, set fields at 29 to 32 and person_id at 33. Each row fills only the block for its
        ' kind, so the other blocks stay DBNull.
        Dim UnionReturnDT As New DataTable("UnionReturn")
        UnionReturnDT.Columns.Add("return_id")
        UnionReturnDT.Columns.Add("return_datetime", GetType(DateTime))
        UnionReturnDT.Columns.Add("NumberOfPayments", GetType(Int32))
        UnionReturnDT.Columns.Add("contact_attempts", GetType(Int32))
        UnionReturnDT.Columns.Add("rpc_count", GetType(Int32))
        UnionReturnDT.Columns.Add("amount_paid", GetType(Decimal))
        UnionReturnDT.Columns.Add("account_id")
        UnionReturnDT.Columns.Add("account_open_date", GetType(Date))
        UnionReturnDT.Columns.Add("score", GetType(Int32))
        UnionReturnDT.Columns.Add("original_balance", GetType(Decimal))
        UnionReturnDT.Columns.Add("current_balance", GetType(Decimal))
        UnionReturnDT.Columns.Add("placement_date", GetType(Date))
        UnionReturnDT.Columns.Add("charge_off_date", GetType(Date))
        UnionReturnDT.Columns.Add("date_last_worked", GetType(Date))
        UnionReturnDT.Columns.Add("date_last_paid", GetType(Date))
        UnionReturnDT.Columns.Add("payment_id")
        UnionReturnDT.Columns.Add("payment_amount", GetType(Decimal))
        UnionReturnDT.Columns.Add("payment_channel")
        UnionReturnDT.Columns.Add("payment_date", GetType(Date))
        UnionReturnDT.Columns.Add("contact_id")
        UnionReturnDT.Columns.Add("contact_type")
        UnionReturnDT.Columns.Add("contact_date", GetType(Date))
        ' contact_rpc is the only Boolean column. It receives Contact.ContactRPC both here and in
        ' ContactsReturn.
        UnionReturnDT.Columns.Add("contact_rpc", GetType(Boolean))
        UnionReturnDT.Columns.Add("source_id")
        UnionReturnDT.Columns.Add("source_name")
        UnionReturnDT.Columns.Add("source_type")
        UnionReturnDT.Columns.Add("source_focus")
        UnionReturnDT.Columns.Add("source_direction")
        UnionReturnDT.Columns.Add("source_createdAt", GetType(Date))
        UnionReturnDT.Columns.Add("set_id")
        UnionReturnDT.Columns.Add("set_name")
        UnionReturnDT.Columns.Add("set_type")
        UnionReturnDT.Columns.Add("set_createdAt", GetType(Date))
        UnionReturnDT.Columns.Add("person_id")

        ' AccountReturn has one row per return record. It carries the same account block at 0 to
        ' 14 as UnionReturn, followed by source, set and person_id at 15 to 25, with no payment or
        ' contact fields.
        Dim AccountReturnDT As New DataTable("AccountReturn")
        AccountReturnDT.Columns.Add("return_id")
        AccountReturnDT.Columns.Add("return_datetime", GetType(DateTime))
        AccountReturnDT.Columns.Add("NumberOfPayments", GetType(Int32))
        AccountReturnDT.Columns.Add("contact_attempts", GetType(Int32))
        AccountReturnDT.Columns.Add("rpc_count", GetType(Int32))
        AccountReturnDT.Columns.Add("amount_paid", GetType(Decimal))
        AccountReturnDT.Columns.Add("account_id")
        AccountReturnDT.Columns.Add("account_open_date", GetType(Date))
        AccountReturnDT.Columns.Add("score", GetType(Int32))
        AccountReturnDT.Columns.Add("original_balance", GetType(Decimal))
        AccountReturnDT.Columns.Add("current_balance", GetType(Decimal))
        AccountReturnDT.Columns.Add("placement_date", GetType(Date))
        AccountReturnDT.Columns.Add("charge_off_date", GetType(Date))
        AccountReturnDT.Columns.Add("date_last_worked", GetType(Date))
        AccountReturnDT.Columns.Add("date_last_paid", GetType(Date))
        AccountReturnDT.Columns.Add("source_id")
        AccountReturnDT.Columns.Add("source_name")
        AccountReturnDT.Columns.Add("source_type")
        AccountReturnDT.Columns.Add("source_focus")
        AccountReturnDT.Columns.Add("source_direction")
        AccountReturnDT.Columns.Add("source_createdAt", GetType(Date))
        AccountReturnDT.Columns.Add("set_id")
        AccountReturnDT.Columns.Add("set_name")
        AccountReturnDT.Columns.Add("set_type")
        AccountReturnDT.Columns.Add("set_createdAt", GetType(Date))
        AccountReturnDT.Columns.Add("person_id")

        ' PaymentsReturn has one row per payment. return_id and account_id come first, which lets
        ' each payment be joined back to AccountReturn. The account dates, the account score and
        ' person_id are repeated on every row.
        Dim PaymentsReturnDT As New DataTable("PaymentsReturn")
        PaymentsReturnDT.Columns.Add("return_id")
        PaymentsReturnDT.Columns.Add("account_id")
        PaymentsReturnDT.Columns.Add("payment_id")
        PaymentsReturnDT.Columns.Add("payment_amount", GetType(Decimal))
        PaymentsReturnDT.Columns.Add("payment_channel")
        ' Date and DateTime are the same type in Visual Basic, so the mix of spellings across
        ' these tables gives identical column types.
        PaymentsReturnDT.Columns.Add("payment_date", GetType(DateTime))
        PaymentsReturnDT.Columns.Add("account_open_date", GetType(DateTime))
        PaymentsReturnDT.Columns.Add("placement_date", GetType(DateTime))
        PaymentsReturnDT.Columns.Add("charge_off_date", GetType(DateTime))
        PaymentsReturnDT.Columns.Add("date_last_worked", GetType(DateTime))
        PaymentsReturnDT.Columns.Add("date_last_paid", GetType(DateTime))
        PaymentsReturnDT.Columns.Add("source_id")
        PaymentsReturnDT.Columns.Add("source_name")
        PaymentsReturnDT.Columns.Add("source_type")
        PaymentsReturnDT.Columns.Add("source_focus")
        PaymentsReturnDT.Columns.Add("source_direction")
        PaymentsReturnDT.Columns.Add("source_createdAt", GetType(Date))
        PaymentsReturnDT.Columns.Add("set_id")
        PaymentsReturnDT.Columns.Add("set_name")
        PaymentsReturnDT.Columns.Add("set_type")
        PaymentsReturnDT.Columns.Add("set_createdAt", GetType(Date))
        PaymentsReturnDT.Columns.Add("score", GetType(Int32))
        PaymentsReturnDT.Columns.Add("person_id")

        ' ContactsReturn mirrors PaymentsReturn, with the contact fields at positions 2 to 5. In
        ' both tables score sits at 21 and person_id at 22.
        Dim ContactReturnDT As New DataTable("ContactsReturn")
        ContactReturnDT.Columns.Add("return_id")
        ContactReturnDT.Columns.Add("account_id")
        ContactReturnDT.Columns.Add("contact_id")
        ContactReturnDT.Columns.Add("contact_type")
        ContactReturnDT.Columns.Add("contact_date", GetType(DateTime))
        ContactReturnDT.Columns.Add("contact_rpc", GetType(Boolean))
        ContactReturnDT.Columns.Add("account_open_date", GetType(Date))
        ContactReturnDT.Columns.Add("placement_date", GetType(Date))
        ContactReturnDT.Columns.Add("charge_off_date", GetType(Date))
        ContactReturnDT.Columns.Add("date_last_worked", GetType(Date))
        ContactReturnDT.Columns.Add("date_last_paid", GetType(Date))
        ContactReturnDT.Columns.Add("source_id")
        ContactReturnDT.Columns.Add("source_name")
        ContactReturnDT.Columns.Add("source_type")
        ContactReturnDT.Columns.Add("source_focus")
        ContactReturnDT.Columns.Add("source_direction")
        ContactReturnDT.Columns.Add("source_createdAt", GetType(Date))
        ContactReturnDT.Columns.Add("set_id")
        ContactReturnDT.Columns.Add("set_name")
        ContactReturnDT.Columns.Add("set_type")
        ContactReturnDT.Columns.Add("set_createdAt", GetType(Date))
        ContactReturnDT.Columns.Add("score", GetType(Int32))
        ContactReturnDT.Columns.Add("person_id")

        ' The Add order fixes each table's index in ds.Tables. ProcessDataSentReturns reads the
        ' tables by those numbers, not by name.
        ds.Tables.Add(UnionReturnDT)
        ds.Tables.Add(AccountReturnDT)
        ds.Tables.Add(PaymentsReturnDT)
        ds.Tables.Add(ContactReturnDT)

        Return ds

    End Function

    ''' <summary>
    ''' Builds the empty DataSet for initial records with six tables: UnionInitial at 0,
    ''' AccountInitial at 1, PersonInitial at 2, PhoneInitial at 3, AddressInitial at 4 and
    ''' EmailInitial at 5. ProcessDataSentInitial addresses tables and columns purely by position,
    ''' so this layout and that function must change together.
    ''' </summary>
    Function CreateDatasentInitialDS() As DataSet

        Dim ds As New DataSet

        ' UnionInitial layout: account block at 0 to 7 (balance at 2, expiry at 7), source at 8 to
        ' 13, set at 14 to 17, person at 18 to 22, phone at 23 to 26, address at 27 to 33, and
        ' email at 34 and 35. Rows for a person, phone, address or email leave the other entity
        ' blocks and balance as DBNull.
        Dim UnionInitialDT As New DataTable("UnionInitial")
        UnionInitialDT.Columns.Add("account_id")
        UnionInitialDT.Columns.Add("account_open_date", GetType(Date))
        UnionInitialDT.Columns.Add("balance", GetType(Decimal))
        UnionInitialDT.Columns.Add("placement_date", GetType(Date))
        UnionInitialDT.Columns.Add("charge_off_date", GetType(Date))
        UnionInitialDT.Columns.Add("date_last_worked", GetType(Date))
        UnionInitialDT.Columns.Add("date_last_paid", GetType(Date))
        UnionInitialDT.Columns.Add("expiry", GetType(Date))
        UnionInitialDT.Columns.Add("source_id")
        UnionInitialDT.Columns.Add("source_name")
        UnionInitialDT.Columns.Add("source_type")
        UnionInitialDT.Columns.Add("source_focus")
        UnionInitialDT.Columns.Add("source_direction")
        UnionInitialDT.Columns.Add("source_createdAt", GetType(Date))
        UnionInitialDT.Columns.Add("set_id")
        UnionInitialDT.Columns.Add("set_name")
        UnionInitialDT.Columns.Add("set_type")
        UnionInitialDT.Columns.Add("set_createdAt", GetType(Date))
        UnionInitialDT.Columns.Add("person_id")
        UnionInitialDT.Columns.Add("first_name")
        UnionInitialDT.Columns.Add("last_name")
        UnionInitialDT.Columns.Add("score", GetType(Int32))
        UnionInitialDT.Columns.Add("dob", GetType(DateTime))
        UnionInitialDT.Columns.Add("phone_id")
        UnionInitialDT.Columns.Add("phone_number")
        UnionInitialDT.Columns.Add("phone_number_ext")
        UnionInitialDT.Columns.Add("phone_number_type")
        UnionInitialDT.Columns.Add("address_id")
        UnionInitialDT.Columns.Add("street_1")
        UnionInitialDT.Columns.Add("street_2")
        UnionInitialDT.Columns.Add("city")
        UnionInitialDT.Columns.Add("state")
        UnionInitialDT.Columns.Add("zipcode")
        UnionInitialDT.Columns.Add("country")
        UnionInitialDT.Columns.Add("email_id")
        UnionInitialDT.Columns.Add("email")

        ' AccountInitial is exactly the first 18 columns of UnionInitial, in the same order.
        ' Account rows in both tables are therefore filled with identical index numbers.
        Dim AccountInitialDT As New DataTable("AccountInitial")
        AccountInitialDT.Columns.Add("account_id")
        AccountInitialDT.Columns.Add("account_open_date", GetType(Date))
        AccountInitialDT.Columns.Add("balance", GetType(Decimal))
        AccountInitialDT.Columns.Add("placement_date", GetType(Date))
        AccountInitialDT.Columns.Add("charge_off_date", GetType(Date))
        AccountInitialDT.Columns.Add("date_last_worked", GetType(Date))
        AccountInitialDT.Columns.Add("date_last_paid", GetType(Date))
        AccountInitialDT.Columns.Add("expiry", GetType(Date))
        AccountInitialDT.Columns.Add("source_id")
        AccountInitialDT.Columns.Add("source_name")
        AccountInitialDT.Columns.Add("source_type")
        AccountInitialDT.Columns.Add("source_focus")
        AccountInitialDT.Columns.Add("source_direction")
        AccountInitialDT.Columns.Add("source_createdAt", GetType(Date))
        AccountInitialDT.Columns.Add("set_id")
        AccountInitialDT.Columns.Add("set_name")
        AccountInitialDT.Columns.Add("set_type")
        AccountInitialDT.Columns.Add("set_createdAt", GetType(Date))

        ' PersonInitial drops balance and expiry, so its indexes differ from UnionInitial. For
        ' example, placement_date is at 2 here but at 3 in the union table.
        Dim PersonInitialDT As New DataTable("PersonInitial")
        PersonInitialDT.Columns.Add("account_id")
        PersonInitialDT.Columns.Add("account_open_date", GetType(DateTime))
        PersonInitialDT.Columns.Add("placement_date", GetType(DateTime))
        PersonInitialDT.Columns.Add("charge_off_date", GetType(DateTime))
        PersonInitialDT.Columns.Add("date_last_worked", GetType(DateTime))
        PersonInitialDT.Columns.Add("date_last_paid", GetType(DateTime))
        PersonInitialDT.Columns.Add("person_id")
        PersonInitialDT.Columns.Add("first_name")
        PersonInitialDT.Columns.Add("last_name")
        PersonInitialDT.Columns.Add("score", GetType(Int32))
        PersonInitialDT.Columns.Add("dob", GetType(DateTime))
        PersonInitialDT.Columns.Add("source_id")
        PersonInitialDT.Columns.Add("source_name")
        PersonInitialDT.Columns.Add("source_type")
        PersonInitialDT.Columns.Add("source_focus")
        PersonInitialDT.Columns.Add("source_direction")
        PersonInitialDT.Columns.Add("source_createdAt", GetType(Date))
        PersonInitialDT.Columns.Add("set_id")
        PersonInitialDT.Columns.Add("set_name")
        PersonInitialDT.Columns.Add("set_type")
        PersonInitialDT.Columns.Add("set_createdAt", GetType(Date))

        ' PhoneInitial, AddressInitial and EmailInitial share PersonInitial's first eleven
        ' columns: the account dates and person fields at 0 to 10. Their own fields come next,
        ' then the source and set columns. The source block therefore starts at a different index
        ' in each table: 15, 18 and 13.
        Dim PhoneInitialDT As New DataTable("PhoneInitial")
        PhoneInitialDT.Columns.Add("account_id")
        PhoneInitialDT.Columns.Add("account_open_date", GetType(DateTime))
        PhoneInitialDT.Columns.Add("placement_date", GetType(DateTime))
        PhoneInitialDT.Columns.Add("charge_off_date", GetType(DateTime))
        PhoneInitialDT.Columns.Add("date_last_worked", GetType(DateTime))
        PhoneInitialDT.Columns.Add("date_last_paid", GetType(DateTime))
        PhoneInitialDT.Columns.Add("person_id")
        PhoneInitialDT.Columns.Add("first_name")
        PhoneInitialDT.Columns.Add("last_name")
        PhoneInitialDT.Columns.Add("score", GetType(Int32))
        PhoneInitialDT.Columns.Add("dob", GetType(DateTime))
        PhoneInitialDT.Columns.Add("phone_id")
        PhoneInitialDT.Columns.Add("phone_number")
        PhoneInitialDT.Columns.Add("phone_number_ext")
        PhoneInitialDT.Columns.Add("phone_number_type")
        PhoneInitialDT.Columns.Add("source_id")
        PhoneInitialDT.Columns.Add("source_name")
        PhoneInitialDT.Columns.Add("source_type")
        PhoneInitialDT.Columns.Add("source_focus")
        PhoneInitialDT.Columns.Add("source_direction")
        PhoneInitialDT.Columns.Add("source_createdAt", GetType(Date))
        PhoneInitialDT.Columns.Add("set_id")
        PhoneInitialDT.Columns.Add("set_name")
        PhoneInitialDT.Columns.Add("set_type")
        PhoneInitialDT.Columns.Add("set_createdAt", GetType(Date))

        Dim AddressInitialDT As New DataTable("AddressInitial")
        AddressInitialDT.Columns.Add("account_id")
        AddressInitialDT.Columns.Add("account_open_date", GetType(DateTime))
        AddressInitialDT.Columns.Add("placement_date", GetType(DateTime))
        AddressInitialDT.Columns.Add("charge_off_date", GetType(DateTime))
        AddressInitialDT.Columns.Add("date_last_worked", GetType(DateTime))
        AddressInitialDT.Columns.Add("date_last_paid", GetType(DateTime))
        AddressInitialDT.Columns.Add("person_id")
        AddressInitialDT.Columns.Add("first_name")
        AddressInitialDT.Columns.Add("last_name")
        AddressInitialDT.Columns.Add("score", GetType(Int32))
        AddressInitialDT.Columns.Add("dob", GetType(DateTime))
        AddressInitialDT.Columns.Add("address_id")
        AddressInitialDT.Columns.Add("street_1")
        AddressInitialDT.Columns.Add("street_2")
        AddressInitialDT.Columns.Add("city")
        AddressInitialDT.Columns.Add("state")
        AddressInitialDT.Columns.Add("zipcode")
        AddressInitialDT.Columns.Add("country")
        AddressInitialDT.Columns.Add("source_id")
        AddressInitialDT.Columns.Add("source_name")
        AddressInitialDT.Columns.Add("source_type")
        AddressInitialDT.Columns.Add("source_focus")
        AddressInitialDT.Columns.Add("source_direction")
        AddressInitialDT.Columns.Add("source_createdAt", GetType(Date))
        AddressInitialDT.Columns.Add("set_id")
        AddressInitialDT.Columns.Add("set_name")
        AddressInitialDT.Columns.Add("set_type")
        AddressInitialDT.Columns.Add("set_createdAt", GetType(Date))

        Dim EmailInitialDT As New DataTable("EmailInitial")
        EmailInitialDT.Columns.Add("account_id")
        EmailInitialDT.Columns.Add("account_open_date", GetType(DateTime))
        EmailInitialDT.Columns.Add("placement_date", GetType(DateTime))
        EmailInitialDT.Columns.Add("charge_off_date", GetType(DateTime))
        EmailInitialDT.Columns.Add("date_last_worked", GetType(DateTime))
        EmailInitialDT.Columns.Add("date_last_paid", GetType(DateTime))
        EmailInitialDT.Columns.Add("person_id")
        EmailInitialDT.Columns.Add("first_name")
        EmailInitialDT.Columns.Add("last_name")
        EmailInitialDT.Columns.Add("score", GetType(Int32))
        EmailInitialDT.Columns.Add("dob", GetType(DateTime))
        EmailInitialDT.Columns.Add("email_id")
        EmailInitialDT.Columns.Add("email")
        EmailInitialDT.Columns.Add("source_id")
        EmailInitialDT.Columns.Add("source_name")
        EmailInitialDT.Columns.Add("source_type")
        EmailInitialDT.Columns.Add("source_focus")
        EmailInitialDT.Columns.Add("source_direction")
        EmailInitialDT.Columns.Add("source_createdAt", GetType(Date))
        EmailInitialDT.Columns.Add("set_id")
        EmailInitialDT.Columns.Add("set_name")
        EmailInitialDT.Columns.Add("set_type")
        EmailInitialDT.Columns.Add("set_createdAt", GetType(Date))

        ' The Add order again defines the numeric index by which ProcessDataSentInitial reads each
        ' table.
        ds.Tables.Add(UnionInitialDT)
        ds.Tables.Add(AccountInitialDT)
        ds.Tables.Add(PersonInitialDT)
        ds.Tables.Add(PhoneInitialDT)
        ds.Tables.Add(AddressInitialDT)
        ds.Tables.Add(EmailInitialDT)

        Return ds

    End Function

    ''' <summary>
    ''' Appends rows for each return record into a DataSet shaped by CreateDatasentReturnsDS and
    ''' returns that same instance, so repeated calls with one DataSet accumulate rows. URLSource
    ''' and URLSet are copied onto every row, tying each row to the source and set it was fetched
    ''' for. Example: a record with 2 payments and 3 contacts adds 1 AccountReturn row, 2
    ''' PaymentsReturn rows, 3 ContactsReturn rows, and 1 + 2 + 3 = 6 UnionReturn rows.
    ''' </summary>
    Function ProcessDataSentReturns(DatasentReturnsDS As DataSet, Result As List(Of RootObject), URLSource As SourceInfo, URLSet As SetInfo) As DataSet


        ' Each record needs non-Nothing Account, Person, Payments and Contacts, because their
        ' members are read or iterated without checks. An empty Payments or Contacts list just
        ' adds no detail rows.
        For Each obj As RootObject In Result
            'Account Return

            Dim nnAccountReturn As DataRow = DatasentReturnsDS.Tables(1).NewRow
            ' Item indexes follow the AccountReturn column order: return fields at 0 to 5, account
            ' at 6 to 14, source at 15 to 20, set at 21 to 24 and person_id at 25.
            nnAccountReturn.Item(0) = obj.ReturnId
            nnAccountReturn.Item(1) = If(String.IsNullOrEmpty(obj.ReturnDatetime), DBNull.Value, obj.ReturnDatetime)
            ' NumberOfPayments, ContactAttempts, RpcCount and AmountPaid are copied from the
            ' record's own fields. They are not derived from the Payments or Contacts lists, so
            ' the two need not agree.
            nnAccountReturn.Item(2) = obj.NumberOfPayments
            nnAccountReturn.Item(3) = obj.ContactAttempts
            nnAccountReturn.Item(4) = obj.RpcCount
            nnAccountReturn.Item(5) = obj.AmountPaid
            nnAccountReturn.Item(6) = obj.Account.AccountId
            nnAccountReturn.Item(7) = If(String.IsNullOrEmpty(obj.Account.AccountOpenDate), DBNull.Value, obj.Account.AccountOpenDate)
            nnAccountReturn.Item(8) = obj.Account.Score
            nnAccountReturn.Item(9) = obj.Account.OriginalBalance
            nnAccountReturn.Item(10) = obj.Account.CurrentBalance
            nnAccountReturn.Item(11) = If(String.IsNullOrEmpty(obj.Account.PlacementDate), DBNull.Value, obj.Account.PlacementDate)
            ' ChargeOffDate is the one account date declared as String in the model, so a missing
            ' or empty value becomes DBNull here. Any other text must convert to a date for the
            ' typed column to accept it.
            nnAccountReturn.Item(12) = If(Not String.IsNullOrEmpty(obj.Account.ChargeOffDate), obj.Account.ChargeOffDate, DBNull.Value)
            nnAccountReturn.Item(13) = If(String.IsNullOrEmpty(obj.Account.DateLastWorked), DBNull.Value, obj.Account.DateLastWorked)
            nnAccountReturn.Item(14) = If(String.IsNullOrEmpty(obj.Account.DateLastPaid), DBNull.Value, obj.Account.DateLastPaid)
            ' The source and set values are the same for every row written in one call.
            nnAccountReturn.Item(15) = URLSource.SourceId
            nnAccountReturn.Item(16) = URLSource.Name
            nnAccountReturn.Item(17) = URLSource.Type
            nnAccountReturn.Item(18) = URLSource.Focus
            nnAccountReturn.Item(19) = URLSource.Direction
            nnAccountReturn.Item(20) = If(String.IsNullOrEmpty(URLSource.CreatedAt), DBNull.Value, URLSource.CreatedAt)
            nnAccountReturn.Item(21) = URLSet.SetId
            nnAccountReturn.Item(22) = URLSet.Name
            nnAccountReturn.Item(23) = URLSet.Type
            nnAccountReturn.Item(24) = If(String.IsNullOrEmpty(URLSet.CreatedAt), DBNull.Value, URLSet.CreatedAt)
            ' Only PersonId is taken from the return's Person. Its names, score and contact lists
            ' are not used on this path.
            nnAccountReturn.Item(25) = obj.Person.PersonId
            DatasentReturnsDS.Tables(1).Rows.Add(nnAccountReturn)


            'UnionReturn
            Dim nnUnionReturnDT As DataRow = DatasentReturnsDS.Tables(0).NewRow
            ' The account-level union row repeats the AccountReturn values at union positions. The
            ' source fields move from 15 to 23 and person_id from 25 to 33. Columns 15 to 22 stay
            ' DBNull because this row is neither a payment nor a contact.
            nnUnionReturnDT.Item(0) = obj.ReturnId
            nnUnionReturnDT.Item(1) = If(String.IsNullOrEmpty(obj.ReturnDatetime), DBNull.Value, obj.ReturnDatetime)
            nnUnionReturnDT.Item(2) = obj.NumberOfPayments
            nnUnionReturnDT.Item(3) = obj.ContactAttempts
            nnUnionReturnDT.Item(4) = obj.RpcCount
            nnUnionReturnDT.Item(5) = obj.AmountPaid
            nnUnionReturnDT.Item(6) = obj.Account.AccountId
            nnUnionReturnDT.Item(7) = If(String.IsNullOrEmpty(obj.Account.AccountOpenDate), DBNull.Value, obj.Account.AccountOpenDate)
            nnUnionReturnDT.Item(8) = obj.Account.Score
            nnUnionReturnDT.Item(9) = obj.Account.OriginalBalance
            nnUnionReturnDT.Item(10) = obj.Account.CurrentBalance
            nnUnionReturnDT.Item(11) = If(String.IsNullOrEmpty(obj.Account.PlacementDate), DBNull.Value, obj.Account.PlacementDate)
            nnUnionReturnDT.Item(12) = If(Not String.IsNullOrEmpty(obj.Account.ChargeOffDate), obj.Account.ChargeOffDate, DBNull.Value)
            nnUnionReturnDT.Item(13) = If(String.IsNullOrEmpty(obj.Account.DateLastWorked), DBNull.Value, obj.Account.DateLastWorked)
            nnUnionReturnDT.Item(14) = If(String.IsNullOrEmpty(obj.Account.DateLastPaid), DBNull.Value, obj.Account.DateLastPaid)
            nnUnionReturnDT.Item(23) = URLSource.SourceId
            nnUnionReturnDT.Item(24) = URLSource.Name
            nnUnionReturnDT.Item(25) = URLSource.Type
            nnUnionReturnDT.Item(26) = URLSource.Focus
            nnUnionReturnDT.Item(27) = URLSource.Direction
            nnUnionReturnDT.Item(28) = If(String.IsNullOrEmpty(URLSource.CreatedAt), DBNull.Value, URLSource.CreatedAt)
            nnUnionReturnDT.Item(29) = URLSet.SetId
            nnUnionReturnDT.Item(30) = URLSet.Name
            nnUnionReturnDT.Item(31) = URLSet.Type
            nnUnionReturnDT.Item(32) = If(String.IsNullOrEmpty(URLSet.CreatedAt), DBNull.Value, URLSet.CreatedAt)
            nnUnionReturnDT.Item(33) = obj.Person.PersonId
            DatasentReturnsDS.Tables(0).Rows.Add(nnUnionReturnDT)

            'Payments Return
            For Each paymentItem As Payment In obj.Payments

                ' One PaymentsReturn row per payment. Each row repeats return_id, account_id, the
                ' account dates, the account score and person_id, so it can be read without the
                ' account row.
                Dim nnPaymentsReturn As DataRow = DatasentReturnsDS.Tables(2).NewRow
                nnPaymentsReturn.Item(0) = obj.ReturnId
                nnPaymentsReturn.Item(1) = obj.Account.AccountId
                nnPaymentsReturn.Item(2) = paymentItem.PaymentID
                nnPaymentsReturn.Item(3) = paymentItem.PaymentAmount
                nnPaymentsReturn.Item(4) = paymentItem.PaymentChannel
                nnPaymentsReturn.Item(5) = If(String.IsNullOrEmpty(paymentItem.PaymentDate), DBNull.Value, paymentItem.PaymentDate)
                nnPaymentsReturn.Item(6) = If(String.IsNullOrEmpty(obj.Account.AccountOpenDate), DBNull.Value, obj.Account.AccountOpenDate)
                nnPaymentsReturn.Item(7) = If(String.IsNullOrEmpty(obj.Account.PlacementDate), DBNull.Value, obj.Account.PlacementDate)
                nnPaymentsReturn.Item(8) = If(Not String.IsNullOrEmpty(obj.Account.ChargeOffDate), obj.Account.ChargeOffDate, DBNull.Value)
                nnPaymentsReturn.Item(9) = If(String.IsNullOrEmpty(obj.Account.DateLastWorked), DBNull.Value, obj.Account.DateLastWorked)
                nnPaymentsReturn.Item(10) = If(String.IsNullOrEmpty(obj.Account.DateLastPaid), DBNull.Value, obj.Account.DateLastPaid)
                nnPaymentsReturn.Item(11) = URLSource.SourceId
                nnPaymentsReturn.Item(12) = URLSource.Name
                nnPaymentsReturn.Item(13) = URLSource.Type
                nnPaymentsReturn.Item(14) = URLSource.Focus
                nnPaymentsReturn.Item(15) = URLSource.Direction
                nnPaymentsReturn.Item(16) = If(String.IsNullOrEmpty(URLSource.CreatedAt), DBNull.Value, URLSource.CreatedAt)
                nnPaymentsReturn.Item(17) = URLSet.SetId
                nnPaymentsReturn.Item(18) = URLSet.Name
                nnPaymentsReturn.Item(19) = URLSet.Type
                nnPaymentsReturn.Item(20) = If(String.IsNullOrEmpty(URLSet.CreatedAt), DBNull.Value, URLSet.CreatedAt)
                nnPaymentsReturn.Item(21) = obj.Account.Score
                nnPaymentsReturn.Item(22) = obj.Person.PersonId
                DatasentReturnsDS.Tables(2).Rows.Add(nnPaymentsReturn)

                ' The matching union row fills only the return identity, account columns 6 to 8
                ' and 11 to 14, and payment columns 15 to 18. The counts, amount_paid and balances
                ' at 2 to 5, 9 and 10 stay DBNull, as do the contact columns 19 to 22.
                Dim nnUnionPayments As DataRow = DatasentReturnsDS.Tables(0).NewRow
                nnUnionPayments.Item(0) = obj.ReturnId
                nnUnionPayments.Item(1) = If(String.IsNullOrEmpty(obj.ReturnDatetime), DBNull.Value, obj.ReturnDatetime)
                nnUnionPayments.Item(6) = obj.Account.AccountId
                nnUnionPayments.Item(7) = If(String.IsNullOrEmpty(obj.Account.AccountOpenDate), DBNull.Value, obj.Account.AccountOpenDate)
                ' The score in the return tables always comes from the account, never from the
                ' person.
                nnUnionPayments.Item(8) = obj.Account.Score
                nnUnionPayments.Item(11) = If(String.IsNullOrEmpty(obj.Account.PlacementDate), DBNull.Value, obj.Account.PlacementDate)
                nnUnionPayments.Item(12) = If(Not String.IsNullOrEmpty(obj.Account.ChargeOffDate), obj.Account.ChargeOffDate, DBNull.Value)
                nnUnionPayments.Item(13) = If(String.IsNullOrEmpty(obj.Account.DateLastWorked), DBNull.Value, obj.Account.DateLastWorked)
                nnUnionPayments.Item(14) = If(String.IsNullOrEmpty(obj.Account.DateLastPaid), DBNull.Value, obj.Account.DateLastPaid)
                nnUnionPayments.Item(15) = paymentItem.PaymentID
                nnUnionPayments.Item(16) = paymentItem.PaymentAmount
                nnUnionPayments.Item(17) = paymentItem.PaymentChannel
                nnUnionPayments.Item(18) = If(String.IsNullOrEmpty(paymentItem.PaymentDate), DBNull.Value, paymentItem.PaymentDate)
                nnUnionPayments.Item(23) = URLSource.SourceId
                nnUnionPayments.Item(24) = URLSource.Name
                nnUnionPayments.Item(25) = URLSource.Type
                nnUnionPayments.Item(26) = URLSource.Focus
                nnUnionPayments.Item(27) = URLSource.Direction
                nnUnionPayments.Item(28) = If(String.IsNullOrEmpty(URLSource.CreatedAt), DBNull.Value, URLSource.CreatedAt)
                nnUnionPayments.Item(29) = URLSet.SetId
                nnUnionPayments.Item(30) = URLSet.Name
                nnUnionPayments.Item(31) = URLSet.Type
                nnUnionPayments.Item(32) = If(String.IsNullOrEmpty(URLSet.CreatedAt), DBNull.Value, URLSet.CreatedAt)
                nnUnionPayments.Item(33) = obj.Person.PersonId
                DatasentReturnsDS.Tables(0).Rows.Add(nnUnionPayments)

            Next

            'Contacts Return
            For Each contactItem As Contact In obj.Contacts

                ' One ContactsReturn row per contact. The layout matches PaymentsReturn, with
                ' contact_id, contact_type, contact_date and contact_rpc at positions 2 to 5.
                Dim nnContactsReturn As DataRow = DatasentReturnsDS.Tables(3).NewRow
                nnContactsReturn.Item(0) = obj.ReturnId
                nnContactsReturn.Item(1) = obj.Account.AccountId
                nnContactsReturn.Item(2) = contactItem.ContactID
                nnContactsReturn.Item(3) = contactItem.ContactType
                nnContactsReturn.Item(4) = If(String.IsNullOrEmpty(contactItem.ContactDate), DBNull.Value, contactItem.ContactDate)
                nnContactsReturn.Item(5) = contactItem.ContactRPC
                nnContactsReturn.Item(6) = If(String.IsNullOrEmpty(obj.Account.AccountOpenDate), DBNull.Value, obj.Account.AccountOpenDate)
                nnContactsReturn.Item(7) = If(String.IsNullOrEmpty(obj.Account.PlacementDate), DBNull.Value, obj.Account.PlacementDate)
                nnContactsReturn.Item(8) = If(Not String.IsNullOrEmpty(obj.Account.ChargeOffDate), obj.Account.ChargeOffDate, DBNull.Value)
                nnContactsReturn.Item(9) = If(String.IsNullOrEmpty(obj.Account.DateLastWorked), DBNull.Value, obj.Account.DateLastWorked)
                nnContactsReturn.Item(10) = If(String.IsNullOrEmpty(obj.Account.DateLastPaid), DBNull.Value, obj.Account.DateLastPaid)
                nnContactsReturn.Item(11) = URLSource.SourceId
                nnContactsReturn.Item(12) = URLSource.Name
                nnContactsReturn.Item(13) = URLSource.Type
                nnContactsReturn.Item(14) = URLSource.Focus
                nnContactsReturn.Item(15) = URLSource.Direction
                nnContactsReturn.Item(16) = If(String.IsNullOrEmpty(URLSource.CreatedAt), DBNull.Value, URLSource.CreatedAt)
                nnContactsReturn.Item(17) = URLSet.SetId
                nnContactsReturn.Item(18) = URLSet.Name
                nnContactsReturn.Item(19) = URLSet.Type
                nnContactsReturn.Item(20) = If(String.IsNullOrEmpty(URLSet.CreatedAt), DBNull.Value, URLSet.CreatedAt)
                nnContactsReturn.Item(21) = obj.Account.Score
                nnContactsReturn.Item(22) = obj.Person.PersonId
                DatasentReturnsDS.Tables(3).Rows.Add(nnContactsReturn)

                ' Union row for a contact. It uses the same account subset as the payment union
                ' row, puts the contact fields at 19 to 22, and leaves the payment block at 15 to
                ' 18 as DBNull.
                Dim nnUnionContacts As DataRow = DatasentReturnsDS.Tables(0).NewRow
                nnUnionContacts.Item(0) = obj.ReturnId
                nnUnionContacts.Item(1) = If(String.IsNullOrEmpty(obj.ReturnDatetime), DBNull.Value, obj.ReturnDatetime)
                nnUnionContacts.Item(6) = obj.Account.AccountId
                nnUnionContacts.Item(7) = If(String.IsNullOrEmpty(obj.Account.AccountOpenDate), DBNull.Value, obj.Account.AccountOpenDate)
                nnUnionContacts.Item(8) = obj.Account.Score
                nnUnionContacts.Item(11) = If(String.IsNullOrEmpty(obj.Account.PlacementDate), DBNull.Value, obj.Account.PlacementDate)
                nnUnionContacts.Item(12) = If(Not String.IsNullOrEmpty(obj.Account.ChargeOffDate), obj.Account.ChargeOffDate, DBNull.Value)
                nnUnionContacts.Item(13) = If(String.IsNullOrEmpty(obj.Account.DateLastWorked), DBNull.Value, obj.Account.DateLastWorked)
                nnUnionContacts.Item(14) = If(String.IsNullOrEmpty(obj.Account.DateLastPaid), DBNull.Value, obj.Account.DateLastPaid)
                nnUnionContacts.Item(19) = contactItem.ContactID
                nnUnionContacts.Item(20) = contactItem.ContactType
                nnUnionContacts.Item(21) = If(String.IsNullOrEmpty(contactItem.ContactDate), DBNull.Value, contactItem.ContactDate)
                nnUnionContacts.Item(22) = contactItem.ContactRPC
                nnUnionContacts.Item(23) = URLSource.SourceId
                nnUnionContacts.Item(24) = URLSource.Name
                nnUnionContacts.Item(25) = URLSource.Type
                nnUnionContacts.Item(26) = URLSource.Focus
                nnUnionContacts.Item(27) = URLSource.Direction
                nnUnionContacts.Item(28) = If(String.IsNullOrEmpty(URLSource.CreatedAt), DBNull.Value, URLSource.CreatedAt)
                nnUnionContacts.Item(29) = URLSet.SetId
                nnUnionContacts.Item(30) = URLSet.Name
                nnUnionContacts.Item(31) = URLSet.Type
                nnUnionContacts.Item(32) = If(String.IsNullOrEmpty(URLSet.CreatedAt), DBNull.Value, URLSet.CreatedAt)
                nnUnionContacts.Item(33) = obj.Person.PersonId
                DatasentReturnsDS.Tables(0).Rows.Add(nnUnionContacts)

            Next

        Next

        ' Returns the DataSet that was passed in. Nothing is cleared first, so rows from earlier
        ' calls remain.
        Return DatasentReturnsDS

    End Function

    ''' <summary>
    ''' Appends rows for each initial record into a DataSet shaped by CreateDatasentInitialDS and
    ''' returns the same instance. Records nest in three levels: the account, then its people, then
    ''' each person's phones, addresses and emails. Each level adds one row to its own table plus
    ''' one to UnionInitial. Example: an account with two people, the first holding 1 phone and 2
    ''' addresses and the second 1 email, adds 1 + 2 + 1 + 2 + 1 = 7 UnionInitial rows.
    ''' </summary>
    Function ProcessDataSentInitial(DatasentInitialDS As DataSet, Result As List(Of RootObjectInitial), URLSource As SourceInfo, URLSet As SetInfo) As DataSet

        ' Each record needs Account and People present, and each person needs Phones, Addresses
        ' and Emails, because they are dereferenced or iterated without checks.
        For Each obj As RootObjectInitial In Result


            'AccountInitial
            Dim nnAccountDT As DataRow = DatasentInitialDS.Tables(1).NewRow
            ' Columns 0 to 17 are shared by AccountInitial and the start of UnionInitial, so this
            ' block and the account union block below use the same indexes.
            nnAccountDT.Item(0) = obj.Account.AccountId
            nnAccountDT.Item(1) = If(String.IsNullOrEmpty(obj.Account.AccountOpenDate), DBNull.Value, obj.Account.AccountOpenDate)
            ' Balance is the amount used for initial records; OriginalBalance and CurrentBalance
            ' are used only for returns.
            nnAccountDT.Item(2) = obj.Account.Balance
            nnAccountDT.Item(3) = If(String.IsNullOrEmpty(obj.Account.PlacementDate), DBNull.Value, obj.Account.PlacementDate)
            nnAccountDT.Item(4) = If(Not String.IsNullOrEmpty(obj.Account.ChargeOffDate), obj.Account.ChargeOffDate, DBNull.Value)
            nnAccountDT.Item(5) = If(String.IsNullOrEmpty(obj.Account.DateLastWorked), DBNull.Value, obj.Account.DateLastWorked)
            nnAccountDT.Item(6) = If(String.IsNullOrEmpty(obj.Account.DateLastPaid), DBNull.Value, obj.Account.DateLastPaid)
            ' Expiry sits on the record rather than on the account. It is written only to
            ' AccountInitial and UnionInitial, because the person-level tables have no expiry
            ' column.
            nnAccountDT.Item(7) = If(String.IsNullOrEmpty(obj.Expiry), DBNull.Value, obj.Expiry)
            nnAccountDT.Item(8) = URLSource.SourceId
            nnAccountDT.Item(9) = URLSource.Name
            nnAccountDT.Item(10) = URLSource.Type
            nnAccountDT.Item(11) = URLSource.Focus
            nnAccountDT.Item(12) = URLSource.Direction
            nnAccountDT.Item(13) = If(String.IsNullOrEmpty(URLSource.CreatedAt), DBNull.Value, URLSource.CreatedAt)
            nnAccountDT.Item(14) = URLSet.SetId
            nnAccountDT.Item(15) = URLSet.Name
            nnAccountDT.Item(16) = URLSet.Type
            nnAccountDT.Item(17) = If(String.IsNullOrEmpty(URLSet.CreatedAt), DBNull.Value, URLSet.CreatedAt)
            DatasentInitialDS.Tables(1).Rows.Add(nnAccountDT)


            'UnionInitial
            Dim nnUnionDT As DataRow = DatasentInitialDS.Tables(0).NewRow
            ' The account-level union row leaves the person, phone, address and email blocks at 18
            ' to 35 as DBNull.
            nnUnionDT.Item(0) = obj.Account.AccountId
            nnUnionDT.Item(1) = If(String.IsNullOrEmpty(obj.Account.AccountOpenDate), DBNull.Value, obj.Account.AccountOpenDate)
            nnUnionDT.Item(2) = obj.Account.Balance
            nnUnionDT.Item(3) = If(String.IsNullOrEmpty(obj.Account.PlacementDate), DBNull.Value, obj.Account.PlacementDate)
            nnUnionDT.Item(4) = If(Not String.IsNullOrEmpty(obj.Account.ChargeOffDate), obj.Account.ChargeOffDate, DBNull.Value)
            nnUnionDT.Item(5) = If(String.IsNullOrEmpty(obj.Account.DateLastWorked), DBNull.Value, obj.Account.DateLastWorked)
            nnUnionDT.Item(6) = If(String.IsNullOrEmpty(obj.Account.DateLastPaid), DBNull.Value, obj.Account.DateLastPaid)
            nnUnionDT.Item(7) = If(String.IsNullOrEmpty(obj.Expiry), DBNull.Value, obj.Expiry)
            nnUnionDT.Item(8) = URLSource.SourceId
            nnUnionDT.Item(9) = URLSource.Name
            nnUnionDT.Item(10) = URLSource.Type
            nnUnionDT.Item(11) = URLSource.Focus
            nnUnionDT.Item(12) = URLSource.Direction
            nnUnionDT.Item(13) = If(String.IsNullOrEmpty(URLSource.CreatedAt), DBNull.Value, URLSource.CreatedAt)
            nnUnionDT.Item(14) = URLSet.SetId
            nnUnionDT.Item(15) = URLSet.Name
            nnUnionDT.Item(16) = URLSet.Type
            nnUnionDT.Item(17) = If(String.IsNullOrEmpty(URLSet.CreatedAt), DBNull.Value, URLSet.CreatedAt)
            DatasentInitialDS.Tables(0).Rows.Add(nnUnionDT)

            For Each personItem As Person In obj.People

                ' PersonInitial indexes are shifted relative to UnionInitial because balance and
                ' expiry are absent: the account dates occupy 1 to 5 and the person fields 6 to
                ' 10.
                Dim nnPersonDT As DataRow = DatasentInitialDS.Tables(2).NewRow
                nnPersonDT.Item(0) = obj.Account.AccountId
                nnPersonDT.Item(1) = If(String.IsNullOrEmpty(obj.Account.AccountOpenDate), DBNull.Value, obj.Account.AccountOpenDate)
                nnPersonDT.Item(2) = If(String.IsNullOrEmpty(obj.Account.PlacementDate), DBNull.Value, obj.Account.PlacementDate)
                nnPersonDT.Item(3) = If(Not String.IsNullOrEmpty(obj.Account.ChargeOffDate), obj.Account.ChargeOffDate, DBNull.Value)
                nnPersonDT.Item(4) = If(String.IsNullOrEmpty(obj.Account.DateLastWorked), DBNull.Value, obj.Account.DateLastWorked)
                nnPersonDT.Item(5) = If(String.IsNullOrEmpty(obj.Account.DateLastPaid), DBNull.Value, obj.Account.DateLastPaid)
                nnPersonDT.Item(6) = personItem.PersonId
                nnPersonDT.Item(7) = personItem.FirstName
                nnPersonDT.Item(8) = personItem.LastName
                ' In the initial tables, score comes from the person, whereas the return tables
                ' take it from the account.
                nnPersonDT.Item(9) = personItem.Score
                nnPersonDT.Item(10) = If(String.IsNullOrEmpty(personItem.Dob), DBNull.Value, personItem.Dob)
                nnPersonDT.Item(11) = URLSource.SourceId
                nnPersonDT.Item(12) = URLSource.Name
                nnPersonDT.Item(13) = URLSource.Type
                nnPersonDT.Item(14) = URLSource.Focus
                nnPersonDT.Item(15) = URLSource.Direction
                nnPersonDT.Item(16) = If(String.IsNullOrEmpty(URLSource.CreatedAt), DBNull.Value, URLSource.CreatedAt)
                nnPersonDT.Item(17) = URLSet.SetId
                nnPersonDT.Item(18) = URLSet.Name
                nnPersonDT.Item(19) = URLSet.Type
                nnPersonDT.Item(20) = If(String.IsNullOrEmpty(URLSet.CreatedAt), DBNull.Value, URLSet.CreatedAt)
                DatasentInitialDS.Tables(2).Rows.Add(nnPersonDT)

                'PersonInitial
                Dim nnInitialDT As DataRow = DatasentInitialDS.Tables(0).NewRow
                ' The person union row sets every account column except balance at 2, adds expiry,
                ' then fills the person block at 18 to 22. The later entity blocks stay DBNull.
                nnInitialDT.Item(0) = obj.Account.AccountId
                nnInitialDT.Item(1) = If(String.IsNullOrEmpty(obj.Account.AccountOpenDate), DBNull.Value, obj.Account.AccountOpenDate)
                nnInitialDT.Item(3) = If(String.IsNullOrEmpty(obj.Account.PlacementDate), DBNull.Value, obj.Account.PlacementDate)
                nnInitialDT.Item(4) = If(Not String.IsNullOrEmpty(obj.Account.ChargeOffDate), obj.Account.ChargeOffDate, DBNull.Value)
                nnInitialDT.Item(5) = If(String.IsNullOrEmpty(obj.Account.DateLastWorked), DBNull.Value, obj.Account.DateLastWorked)
                nnInitialDT.Item(6) = If(String.IsNullOrEmpty(obj.Account.DateLastPaid), DBNull.Value, obj.Account.DateLastPaid)
                nnInitialDT.Item(7) = If(String.IsNullOrEmpty(obj.Expiry), DBNull.Value, obj.Expiry)
                nnInitialDT.Item(8) = URLSource.SourceId
                nnInitialDT.Item(9) = URLSource.Name
                nnInitialDT.Item(10) = URLSource.Type
                nnInitialDT.Item(11) = URLSource.Focus
                nnInitialDT.Item(12) = URLSource.Direction
                nnInitialDT.Item(13) = If(String.IsNullOrEmpty(URLSource.CreatedAt), DBNull.Value, URLSource.CreatedAt)
                nnInitialDT.Item(14) = URLSet.SetId
                nnInitialDT.Item(15) = URLSet.Name
                nnInitialDT.Item(16) = URLSet.Type
                nnInitialDT.Item(17) = If(String.IsNullOrEmpty(URLSet.CreatedAt), DBNull.Value, URLSet.CreatedAt)
                nnInitialDT.Item(18) = personItem.PersonId
                nnInitialDT.Item(19) = personItem.FirstName
                nnInitialDT.Item(20) = personItem.LastName
                nnInitialDT.Item(21) = personItem.Score
                nnInitialDT.Item(22) = If(String.IsNullOrEmpty(personItem.Dob), DBNull.Value, personItem.Dob)
                DatasentInitialDS.Tables(0).Rows.Add(nnInitialDT)

                'PhoneInitial
                For Each phoneItem As Phone In personItem.Phones

                    ' Phone rows repeat the account dates and person fields, so each row is
                    ' self-contained. The phone fields sit at 11 to 14, and the source block
                    ' starts at 15.
                    Dim nnPhonesDT As DataRow = DatasentInitialDS.Tables(3).NewRow
                    nnPhonesDT.Item(0) = obj.Account.AccountId
                    nnPhonesDT.Item(1) = If(String.IsNullOrEmpty(obj.Account.AccountOpenDate), DBNull.Value, obj.Account.AccountOpenDate)
                    nnPhonesDT.Item(2) = If(String.IsNullOrEmpty(obj.Account.PlacementDate), DBNull.Value, obj.Account.PlacementDate)
                    nnPhonesDT.Item(3) = If(Not String.IsNullOrEmpty(obj.Account.ChargeOffDate), obj.Account.ChargeOffDate, DBNull.Value)
                    nnPhonesDT.Item(4) = If(String.IsNullOrEmpty(obj.Account.DateLastWorked), DBNull.Value, obj.Account.DateLastWorked)
                    nnPhonesDT.Item(5) = If(String.IsNullOrEmpty(obj.Account.DateLastPaid), DBNull.Value, obj.Account.DateLastPaid)
                    nnPhonesDT.Item(6) = personItem.PersonId
                    nnPhonesDT.Item(7) = personItem.FirstName
                    nnPhonesDT.Item(8) = personItem.LastName
                    nnPhonesDT.Item(9) = personItem.Score
                    nnPhonesDT.Item(10) = If(String.IsNullOrEmpty(personItem.Dob), DBNull.Value, personItem.Dob)
                    nnPhonesDT.Item(11) = phoneItem.PhoneId
                    nnPhonesDT.Item(12) = phoneItem.PhoneNumber
                    nnPhonesDT.Item(13) = phoneItem.PhoneNumberExt
                    nnPhonesDT.Item(14) = phoneItem.PhoneNumberType
                    nnPhonesDT.Item(15) = URLSource.SourceId
                    nnPhonesDT.Item(16) = URLSource.Name
                    nnPhonesDT.Item(17) = URLSource.Type
                    nnPhonesDT.Item(18) = URLSource.Focus
                    nnPhonesDT.Item(19) = URLSource.Direction
                    nnPhonesDT.Item(20) = If(String.IsNullOrEmpty(URLSource.CreatedAt), DBNull.Value, URLSource.CreatedAt)
                    nnPhonesDT.Item(21) = URLSet.SetId
                    nnPhonesDT.Item(22) = URLSet.Name
                    nnPhonesDT.Item(23) = URLSet.Type
                    nnPhonesDT.Item(24) = If(String.IsNullOrEmpty(URLSet.CreatedAt), DBNull.Value, URLSet.CreatedAt)
                    DatasentInitialDS.Tables(3).Rows.Add(nnPhonesDT)


                    ' The phone union row repeats the person union row's columns and adds the
                    ' phone block at 23 to 26. Balance and the address and email blocks stay
                    ' DBNull.
                    Dim nnUnionPhoneDT As DataRow = DatasentInitialDS.Tables(0).NewRow
                    nnUnionPhoneDT.Item(0) = obj.Account.AccountId
                    nnUnionPhoneDT.Item(1) = If(String.IsNullOrEmpty(obj.Account.AccountOpenDate), DBNull.Value, obj.Account.AccountOpenDate)
                    nnUnionPhoneDT.Item(3) = If(String.IsNullOrEmpty(obj.Account.PlacementDate), DBNull.Value, obj.Account.PlacementDate)
                    nnUnionPhoneDT.Item(4) = If(Not String.IsNullOrEmpty(obj.Account.ChargeOffDate), obj.Account.ChargeOffDate, DBNull.Value)
                    nnUnionPhoneDT.Item(5) = If(String.IsNullOrEmpty(obj.Account.DateLastWorked), DBNull.Value, obj.Account.DateLastWorked)
                    nnUnionPhoneDT.Item(6) = If(String.IsNullOrEmpty(obj.Account.DateLastPaid), DBNull.Value, obj.Account.DateLastPaid)
                    nnUnionPhoneDT.Item(7) = If(String.IsNullOrEmpty(obj.Expiry), DBNull.Value, obj.Expiry)
                    nnUnionPhoneDT.Item(8) = URLSource.SourceId
                    nnUnionPhoneDT.Item(9) = URLSource.Name
                    nnUnionPhoneDT.Item(10) = URLSource.Type
                    nnUnionPhoneDT.Item(11) = URLSource.Focus
                    nnUnionPhoneDT.Item(12) = URLSource.Direction
                    nnUnionPhoneDT.Item(13) = If(String.IsNullOrEmpty(URLSource.CreatedAt), DBNull.Value, URLSource.CreatedAt)
                    nnUnionPhoneDT.Item(14) = URLSet.SetId
                    nnUnionPhoneDT.Item(15) = URLSet.Name
                    nnUnionPhoneDT.Item(16) = URLSet.Type
                    nnUnionPhoneDT.Item(17) = If(String.IsNullOrEmpty(URLSet.CreatedAt), DBNull.Value, URLSet.CreatedAt)
                    nnUnionPhoneDT.Item(18) = personItem.PersonId
                    nnUnionPhoneDT.Item(19) = personItem.FirstName
                    nnUnionPhoneDT.Item(20) = personItem.LastName
                    nnUnionPhoneDT.Item(21) = personItem.Score
                    nnUnionPhoneDT.Item(22) = If(String.IsNullOrEmpty(personItem.Dob), DBNull.Value, personItem.Dob)
                    nnUnionPhoneDT.Item(23) = phoneItem.PhoneId
                    nnUnionPhoneDT.Item(24) = phoneItem.PhoneNumber
                    nnUnionPhoneDT.Item(25) = phoneItem.PhoneNumberExt
                    nnUnionPhoneDT.Item(26) = phoneItem.PhoneNumberType
                    DatasentInitialDS.Tables(0).Rows.Add(nnUnionPhoneDT)

                Next

                'AddressInitial
                For Each addressItem As Address In personItem.Addresses

                    ' Address rows follow the same pattern, with the address fields at 11 to 17,
                    ' the source block from 18 and the set block from 24.
                    Dim nnAddressDT As DataRow = DatasentInitialDS.Tables(4).NewRow
                    nnAddressDT.Item(0) = obj.Account.AccountId
                    nnAddressDT.Item(1) = If(String.IsNullOrEmpty(obj.Account.AccountOpenDate), DBNull.Value, obj.Account.AccountOpenDate)
                    nnAddressDT.Item(2) = If(String.IsNullOrEmpty(obj.Account.PlacementDate), DBNull.Value, obj.Account.PlacementDate)
                    nnAddressDT.Item(3) = If(Not String.IsNullOrEmpty(obj.Account.ChargeOffDate), obj.Account.ChargeOffDate, DBNull.Value)
                    nnAddressDT.Item(4) = If(String.IsNullOrEmpty(obj.Account.DateLastWorked), DBNull.Value, obj.Account.DateLastWorked)
                    nnAddressDT.Item(5) = If(String.IsNullOrEmpty(obj.Account.DateLastPaid), DBNull.Value, obj.Account.DateLastPaid)
                    nnAddressDT.Item(6) = personItem.PersonId
                    nnAddressDT.Item(7) = personItem.FirstName
                    nnAddressDT.Item(8) = personItem.LastName
                    nnAddressDT.Item(9) = personItem.Score
                    nnAddressDT.Item(10) = If(String.IsNullOrEmpty(personItem.Dob), DBNull.Value, personItem.Dob)
                    nnAddressDT.Item(11) = addressItem.AddressId
                    nnAddressDT.Item(12) = addressItem.Street1
                    nnAddressDT.Item(13) = addressItem.Street2
                    nnAddressDT.Item(14) = addressItem.City
                    nnAddressDT.Item(15) = addressItem.State
                    nnAddressDT.Item(16) = addressItem.Zipcode
                    nnAddressDT.Item(17) = addressItem.Country
                    nnAddressDT.Item(18) = URLSource.SourceId
                    nnAddressDT.Item(19) = URLSource.Name
                    nnAddressDT.Item(20) = URLSource.Type
                    nnAddressDT.Item(21) = URLSource.Focus
                    nnAddressDT.Item(22) = URLSource.Direction
                    nnAddressDT.Item(23) = If(String.IsNullOrEmpty(URLSource.CreatedAt), DBNull.Value, URLSource.CreatedAt)
                    nnAddressDT.Item(24) = URLSet.SetId
                    nnAddressDT.Item(25) = URLSet.Name
                    nnAddressDT.Item(26) = URLSet.Type
                    nnAddressDT.Item(27) = If(String.IsNullOrEmpty(URLSet.CreatedAt), DBNull.Value, URLSet.CreatedAt)
                    DatasentInitialDS.Tables(4).Rows.Add(nnAddressDT)


                    ' Union row for an address. It skips the phone block, so the address values
                    ' land at 27 to 33.
                    Dim nnUnionAddressDT As DataRow = DatasentInitialDS.Tables(0).NewRow
                    nnUnionAddressDT.Item(0) = obj.Account.AccountId
                    nnUnionAddressDT.Item(1) = If(String.IsNullOrEmpty(obj.Account.AccountOpenDate), DBNull.Value, obj.Account.AccountOpenDate)
                    nnUnionAddressDT.Item(3) = If(String.IsNullOrEmpty(obj.Account.PlacementDate), DBNull.Value, obj.Account.PlacementDate)
                    nnUnionAddressDT.Item(4) = If(Not String.IsNullOrEmpty(obj.Account.ChargeOffDate), obj.Account.ChargeOffDate, DBNull.Value)
                    nnUnionAddressDT.Item(5) = If(String.IsNullOrEmpty(obj.Account.DateLastWorked), DBNull.Value, obj.Account.DateLastWorked)
                    nnUnionAddressDT.Item(6) = If(String.IsNullOrEmpty(obj.Account.DateLastPaid), DBNull.Value, obj.Account.DateLastPaid)
                    nnUnionAddressDT.Item(7) = If(String.IsNullOrEmpty(obj.Expiry), DBNull.Value, obj.Expiry)
                    nnUnionAddressDT.Item(8) = URLSource.SourceId
                    nnUnionAddressDT.Item(9) = URLSource.Name
                    nnUnionAddressDT.Item(10) = URLSource.Type
                    nnUnionAddressDT.Item(11) = URLSource.Focus
                    nnUnionAddressDT.Item(12) = URLSource.Direction
                    nnUnionAddressDT.Item(13) = If(String.IsNullOrEmpty(URLSource.CreatedAt), DBNull.Value, URLSource.CreatedAt)
                    nnUnionAddressDT.Item(14) = URLSet.SetId
                    nnUnionAddressDT.Item(15) = URLSet.Name
                    nnUnionAddressDT.Item(16) = URLSet.Type
                    nnUnionAddressDT.Item(17) = If(String.IsNullOrEmpty(URLSet.CreatedAt), DBNull.Value, URLSet.CreatedAt)
                    nnUnionAddressDT.Item(18) = personItem.PersonId
                    nnUnionAddressDT.Item(19) = personItem.FirstName
                    nnUnionAddressDT.Item(20) = personItem.LastName
                    nnUnionAddressDT.Item(21) = personItem.Score
                    nnUnionAddressDT.Item(22) = If(String.IsNullOrEmpty(personItem.Dob), DBNull.Value, personItem.Dob)
                    nnUnionAddressDT.Item(27) = addressItem.AddressId
                    nnUnionAddressDT.Item(28) = addressItem.Street1
                    nnUnionAddressDT.Item(29) = addressItem.Street2
                    nnUnionAddressDT.Item(30) = addressItem.City
                    nnUnionAddressDT.Item(31) = addressItem.State
                    nnUnionAddressDT.Item(32) = addressItem.Zipcode
                    nnUnionAddressDT.Item(33) = addressItem.Country
                    DatasentInitialDS.Tables(0).Rows.Add(nnUnionAddressDT)

                Next

                'EmailInitial
                For Each emailItem As Email In personItem.Emails

                    ' Email rows carry email_id and email at 11 and 12, with source from 13 and
                    ' set from 19.
                    Dim nnEmailDT As DataRow = DatasentInitialDS.Tables(5).NewRow
                    nnEmailDT.Item(0) = obj.Account.AccountId
                    nnEmailDT.Item(1) = If(String.IsNullOrEmpty(obj.Account.AccountOpenDate), DBNull.Value, obj.Account.AccountOpenDate)
                    nnEmailDT.Item(2) = If(String.IsNullOrEmpty(obj.Account.PlacementDate), DBNull.Value, obj.Account.PlacementDate)
                    nnEmailDT.Item(3) = If(Not String.IsNullOrEmpty(obj.Account.ChargeOffDate), obj.Account.ChargeOffDate, DBNull.Value)
                    nnEmailDT.Item(4) = If(String.IsNullOrEmpty(obj.Account.DateLastWorked), DBNull.Value, obj.Account.DateLastWorked)
                    nnEmailDT.Item(5) = If(String.IsNullOrEmpty(obj.Account.DateLastPaid), DBNull.Value, obj.Account.DateLastPaid)
                    nnEmailDT.Item(6) = personItem.PersonId
                    nnEmailDT.Item(7) = personItem.FirstName
                    nnEmailDT.Item(8) = personItem.LastName
                    nnEmailDT.Item(9) = personItem.Score
                    nnEmailDT.Item(10) = If(String.IsNullOrEmpty(personItem.Dob), DBNull.Value, personItem.Dob)
                    nnEmailDT.Item(11) = emailItem.EmailId
                    nnEmailDT.Item(12) = emailItem.Email
                    nnEmailDT.Item(13) = URLSource.SourceId
                    nnEmailDT.Item(14) = URLSource.Name
                    nnEmailDT.Item(15) = URLSource.Type
                    nnEmailDT.Item(16) = URLSource.Focus
                    nnEmailDT.Item(17) = URLSource.Direction
                    nnEmailDT.Item(18) = If(String.IsNullOrEmpty(URLSource.CreatedAt), DBNull.Value, URLSource.CreatedAt)
                    nnEmailDT.Item(19) = URLSet.SetId
                    nnEmailDT.Item(20) = URLSet.Name
                    nnEmailDT.Item(21) = URLSet.Type
                    nnEmailDT.Item(22) = If(String.IsNullOrEmpty(URLSet.CreatedAt), DBNull.Value, URLSet.CreatedAt)
                    DatasentInitialDS.Tables(5).Rows.Add(nnEmailDT)


                    ' Union row for an email. The phone and address blocks at 23 to 33 stay
                    ' DBNull, and the email fields go to the last two columns, 34 and 35.
                    Dim nnUnionEmailDT As DataRow = DatasentInitialDS.Tables(0).NewRow
                    nnUnionEmailDT.Item(0) = obj.Account.AccountId
                    nnUnionEmailDT.Item(1) = If(String.IsNullOrEmpty(obj.Account.AccountOpenDate), DBNull.Value, obj.Account.AccountOpenDate)
                    nnUnionEmailDT.Item(3) = If(String.IsNullOrEmpty(obj.Account.PlacementDate), DBNull.Value, obj.Account.PlacementDate)
                    nnUnionEmailDT.Item(4) = If(Not String.IsNullOrEmpty(obj.Account.ChargeOffDate), obj.Account.ChargeOffDate, DBNull.Value)
                    nnUnionEmailDT.Item(5) = If(String.IsNullOrEmpty(obj.Account.DateLastWorked), DBNull.Value, obj.Account.DateLastWorked)
                    nnUnionEmailDT.Item(6) = If(String.IsNullOrEmpty(obj.Account.DateLastPaid), DBNull.Value, obj.Account.DateLastPaid)
                    nnUnionEmailDT.Item(7) = If(String.IsNullOrEmpty(obj.Expiry), DBNull.Value, obj.Expiry)
                    nnUnionEmailDT.Item(8) = URLSource.SourceId
                    nnUnionEmailDT.Item(9) = URLSource.Name
                    nnUnionEmailDT.Item(10) = URLSource.Type
                    nnUnionEmailDT.Item(11) = URLSource.Focus
                    nnUnionEmailDT.Item(12) = URLSource.Direction
                    nnUnionEmailDT.Item(13) = If(String.IsNullOrEmpty(URLSource.CreatedAt), DBNull.Value, URLSource.CreatedAt)
                    nnUnionEmailDT.Item(14) = URLSet.SetId
                    nnUnionEmailDT.Item(15) = URLSet.Name
                    nnUnionEmailDT.Item(16) = URLSet.Type
                    nnUnionEmailDT.Item(17) = If(String.IsNullOrEmpty(URLSet.CreatedAt), DBNull.Value, URLSet.CreatedAt)
                    nnUnionEmailDT.Item(18) = personItem.PersonId
                    nnUnionEmailDT.Item(19) = personItem.FirstName
                    nnUnionEmailDT.Item(20) = personItem.LastName
                    nnUnionEmailDT.Item(21) = personItem.Score
                    nnUnionEmailDT.Item(22) = If(String.IsNullOrEmpty(personItem.Dob), DBNull.Value, personItem.Dob)
                    nnUnionEmailDT.Item(34) = emailItem.EmailId
                    nnUnionEmailDT.Item(35) = emailItem.Email
                    DatasentInitialDS.Tables(0).Rows.Add(nnUnionEmailDT)

                Next

            Next

        Next


        ' Returns the input DataSet with the new rows appended after any rows it already held.
        Return DatasentInitialDS

    End Function


    ''' <summary>
    ''' One return record as deserialized from JSON. ProcessDataSentReturns turns each one into an
    ''' account row plus one row per payment and per contact. JsonProperty maps each property to a
    ''' snake_case key. Renaming a property leaves the mapping intact, but changing the attribute
    ''' text changes which key is read.
    ''' </summary>
    Public Class RootObject
        <JsonProperty("return_id")>
        Public Property ReturnId As String

        ''' <summary>
        ''' Declared as Date, so Json.NET parses the JSON text into a date during deserialization,
        ''' and a missing key leaves Date's default value.
        ''' </summary>
        <JsonProperty("return_datetime")>
        Public Property ReturnDatetime As Date

        <JsonProperty("person")>
        Public Property Person As Person

        <JsonProperty("account")>
        Public Property Account As Account

        ''' <summary>
        ''' Iterated by ProcessDataSentReturns. A JSON record without this key leaves the property
        ''' Nothing.
        ''' </summary>
        <JsonProperty("payments")>
        Public Property Payments As List(Of Payment)

        <JsonProperty("number_of_payments")>
        Public Property NumberOfPayments As Integer

        <JsonProperty("contacts")>
        Public Property Contacts As List(Of Contact)

        <JsonProperty("contact_attempts")>
        Public Property ContactAttempts As Integer

        <JsonProperty("rpc_count")>
        Public Property RpcCount As Integer

        <JsonProperty("amount_paid")>
        Public Property AmountPaid As Decimal
    End Class

    ''' <summary>
    ''' Shared by both record shapes. A return record carries one Person, and only its PersonId is
    ''' used. An initial record carries a list of them, and their names, score, birth date and
    ''' contact lists fill the person-level tables.
    ''' </summary>
    Public Class Person
        <JsonProperty("person_id")>
        Public Property PersonId As String

        <JsonProperty("first_name")>
        Public Property FirstName As String

        <JsonProperty("last_name")>
        Public Property LastName As String

        ''' <summary>
        ''' Written to the score column of the initial tables only.
        ''' </summary>
        <JsonProperty("score")>
        Public Property Score As Integer

        <JsonProperty("dob")>
        Public Property Dob As Date

        <JsonProperty("phones")>
        Public Property Phones As List(Of Phone)

        <JsonProperty("addresses")>
        Public Property Addresses As List(Of Address)

        <JsonProperty("emails")>
        Public Property Emails As List(Of Email)

    End Class

    ''' <summary>
    ''' Union of the account fields of both record shapes. OriginalBalance and CurrentBalance are
    ''' read only for returns, and Balance only for initial records. Keys absent from a payload keep
    ''' their default of zero.
    ''' </summary>
    Public Class Account
        <JsonProperty("account_id")>
        Public Property AccountId As String

        <JsonProperty("account_open_date")>
        Public Property AccountOpenDate As Date

        <JsonProperty("score")>
        Public Property Score As Integer

        <JsonProperty("original_balance")>
        Public Property OriginalBalance As Decimal

        <JsonProperty("current_balance")>
        Public Property CurrentBalance As Decimal

        <JsonProperty("balance")>
        Public Property Balance As Decimal

        <JsonProperty("placement_date")>
        Public Property PlacementDate As Date

        ''' <summary>
        ''' Unlike the other dates, this is a String. A null or empty charge-off value survives
        ''' deserialization, and the Process functions write it as DBNull.
        ''' </summary>
        <JsonProperty("charge_off_date")>
        Public Property ChargeOffDate As String

        <JsonProperty("date_last_worked")>
        Public Property DateLastWorked As Date

        <JsonProperty("date_last_paid")>
        Public Property DateLastPaid As Date
    End Class

    ''' <summary>
    ''' One payment inside a return record. It is written both to PaymentsReturn and to the payment
    ''' block of UnionReturn.
    ''' </summary>
    Public Class Payment
        <JsonProperty("payment_id")>
        Public Property PaymentID As String

        <JsonProperty("payment_amount")>
        Public Property PaymentAmount As Decimal

        <JsonProperty("payment_channel")>
        Public Property PaymentChannel As String

        <JsonProperty("payment_date")>
        Public Property PaymentDate As Date

    End Class

    ''' <summary>
    ''' One contact inside a return record. It is written both to ContactsReturn and to the contact
    ''' block of UnionReturn.
    ''' </summary>
    Public Class Contact
        <JsonProperty("contact_id")>
        Public Property ContactID As String

        <JsonProperty("contact_type")>
        Public Property ContactType As String

        <JsonProperty("contact_date")>
        Public Property ContactDate As Date

        <JsonProperty("contact_rpc")>
        Public Property ContactRPC As Boolean

    End Class

    ''' <summary>
    ''' Metadata of one source, as returned by the source endpoints. Its six values are copied onto
    ''' every row the Process functions write. An empty instance, as returned on failure, has
    ''' Nothing strings and the default CreatedAt.
    ''' </summary>
    Public Class SourceInfo
        <JsonProperty("source_id")>
        Public Property SourceId As String

        <JsonProperty("name")>
        Public Property Name As String

        <JsonProperty("type")>
        Public Property Type As String

        <JsonProperty("focus")>
        Public Property Focus As String

        <JsonProperty("direction")>
        Public Property Direction As String

        ''' <summary>
        ''' The JSON key here is camelCase createdAt, unlike the snake_case keys used elsewhere.
        ''' </summary>
        <JsonProperty("createdAt")>
        Public Property CreatedAt As Date
    End Class

    ''' <summary>
    ''' Metadata of one set. CreatedAt is what GetSets compares against a range. SetId, Name, Type
    ''' and CreatedAt are copied onto every row. SourceId is deserialized but not read by this
    ''' module.
    ''' </summary>
    Public Class SetInfo
        <JsonProperty("source_id")>
        Public Property SourceId As String

        <JsonProperty("set_id")>
        Public Property SetId As String

        <JsonProperty("name")>
        Public Property Name As String

        <JsonProperty("type")>
        Public Property Type As String

        <JsonProperty("createdAt")>
        Public Property CreatedAt As Date
    End Class


#Region "Initial"
    ''' <summary>
    ''' Extracts the source identifier from a URL containing source/{id} followed later by
    ''' set/{ref}. Both parts must be present for a match, so a URL with a source segment but no set
    ''' segment yields an empty string. Example: "api/source/abc123/set/xyz9" returns "abc123".
    ''' </summary>
    Function GetSource(url As String) As String
        Dim sourceId As String = String.Empty
        Dim setId As String = String.Empty

        ' Group 1 is the run of letters and digits after "source/", so "source/ab-12/set/x" yields
        ' "ab". The ".*" is greedy, so when "set/" appears more than once, the last occurrence
        ' that still matches supplies group 2. Group 2 is either a whole {RANGE:...:ENDRANGE}
        ' token or an alphanumeric identifier. IgnoreCase lets "Source/" or "SET/" match as well.
        Dim pattern As String = "source/([a-zA-Z0-9]+).*set/(\{RANGE:[^}]+:ENDRANGE\}|[a-zA-Z0-9]+)"
        Dim urlRegex As New Regex(pattern, RegexOptions.IgnoreCase)

        Dim urlMatch As Match = urlRegex.Match(url)

        If urlMatch.Success Then

            sourceId = urlMatch.Groups(1).Value

            Return sourceId
        Else

            Return ""
        End If

    End Function

    ''' <summary>
    ''' Applies the same pattern as GetSource and returns group 2, the set reference that GetSets
    ''' interprets. For "source/abc/set/xyz9" it returns "xyz9". For a range, it returns the whole
    ''' brace token including the RANGE and ENDRANGE markers, which GetSets strips. With no match,
    ''' it returns an empty string.
    ''' </summary>
    Function GetSet(url As String) As String
        Dim sourceId As String = String.Empty
        Dim setId As String = String.Empty

        Dim pattern As String = "source/([a-zA-Z0-9]+).*set/(\{RANGE:[^}]+:ENDRANGE\}|[a-zA-Z0-9]+)"
        Dim urlRegex As New Regex(pattern, RegexOptions.IgnoreCase)

        Dim urlMatch As Match = urlRegex.Match(url)

        If urlMatch.Success Then

            sourceId = urlMatch.Groups(1).Value
            setId = urlMatch.Groups(2).Value

            Return setId

        Else

            Return ""
        End If

    End Function

#End Region

    ''' <summary>
    ''' One initial record: an account, the people linked to it, and an expiry.
    ''' ProcessDataSentInitial expands it into account, person, phone, address and email rows.
    ''' </summary>
    Public Class RootObjectInitial
        <JsonProperty("account")>
        Public Property Account As Account

        <JsonProperty("people")>
        Public Property People As List(Of Person)

        ''' <summary>
        ''' Parsed as a Date by Json.NET, and written to the expiry column of AccountInitial and
        ''' UnionInitial.
        ''' </summary>
        <JsonProperty("expiry")>
        Public Property Expiry As Date
    End Class

    ''' <summary>
    ''' Phone entry of a person. All four values are strings and are copied as they are into
    ''' PhoneInitial and the phone block of UnionInitial.
    ''' </summary>
    Public Class Phone
        <JsonProperty("phone_id")>
        Public Property PhoneId As String

        <JsonProperty("phone_number")>
        Public Property PhoneNumber As String

        <JsonProperty("phone_number_ext")>
        Public Property PhoneNumberExt As String

        <JsonProperty("phone_number_type")>
        Public Property PhoneNumberType As String
    End Class

    ''' <summary>
    ''' Address entry of a person. The seven strings map one-to-one onto columns 11 to 17 of
    ''' AddressInitial and 27 to 33 of UnionInitial.
    ''' </summary>
    Public Class Address
        <JsonProperty("address_id")>
        Public Property AddressId As String

        <JsonProperty("street_1")>
        Public Property Street1 As String

        <JsonProperty("street_2")>
        Public Property Street2 As String

        <JsonProperty("city")>
        Public Property City As String

        <JsonProperty("state")>
        Public Property State As String

        <JsonProperty("zipcode")>
        Public Property Zipcode As String

        <JsonProperty("country")>
        Public Property Country As String

    End Class

    ''' <summary>
    ''' Email entry of a person, written to columns 11 and 12 of EmailInitial and to columns 34 and
    ''' 35 of UnionInitial.
    ''' </summary>
    Public Class Email
        <JsonProperty("email_id")>
        Public Property EmailId As String

        <JsonProperty("email")>
        Public Property Email As String
    End Class


End Module
