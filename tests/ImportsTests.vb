Imports System.Data
Imports Xunit

' Jobs E1 to E4: spreadsheet rows staged and then made into masters; imports from the old Access database.
Public Class ImportsTests
    ''' <summary>
    ''' One Random shared by every instance; it draws company ids and numeric item codes.
    ''' </summary>
    Private Shared ReadOnly Rnd As New Random()
    ''' <summary>
    ''' The first eight hex digits of a new GUID, appended to codes and names so rows left by
    ''' earlier runs in the same database never match this test's lookups. xUnit builds a new
    ''' instance per test, so each test gets its own value.
    ''' </summary>
    Private ReadOnly U As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' A random company id from 100000 up to just under 2000000000; queries filter on it, so counts
    ''' see only this test's staged and master rows.
    ''' </summary>
    Private ReadOnly Company As Integer = Rnd.Next(100000, 2000000000)

    ' A DataSet argument of one table: its columns, then its rows, all as text, as from the Access tables.
    Private Shared Function Table(name As String, columns As String(), ParamArray rows As Object()()) As DataSet
        Dim ds As New DataSet("NewDataSet")
        Dim t = ds.Tables.Add(name)
        For Each c In columns
            ' Columns added by name alone are String columns, so every value reaches the service
            ' as text, whatever type the row array holds.
            t.Columns.Add(c)
        Next
        For Each r In rows
            ' Each array fills the columns by position; an array longer than the column list makes
            ' Rows.Add throw.
            t.Rows.Add(r)
        Next
        Return ds
    End Function

    ''' <summary>
    ''' The order matters because Customer fills these columns by position.
    ''' </summary>
    Private Shared ReadOnly CustomerColumns As String() = {"psCustomerCode", "sCustomerName", "scontactperson", "SCustype",
        "sAddress1", "sAddress2", "sPinCode", "Scity", "sState", "sCountry", "sPhone", "sFax", "sEmailId", "STinNo"}

    Private Function Customer(code As String, name As String) As Object()
        ' The code carries a CU prefix, as in the Access table, and the TIN ends in U so it can be
        ' checked on the stored customer.
        Return {"CU" & code, name, "Ravi", "Customer", "1 Main Rd", "Anna Nagar", "600040", "Chennai", "TN", "India",
            "044-1234", "044-9999", name & "@x.in", "TIN" & U}
    End Function

    Private Function CustomerIdOf(code As String) As String
        ' Single throws on zero or several rows, so this lookup also asserts that exactly one
        ' customer of that code exists in the company. The code passed here is the one without the
        ' CU prefix.
        Return Soap.Col(Soap.Query("select Customer_Id from TBS_CUSTOMER_MST where Customer_Code = '" & code &
            "' and Company_Id = " & Company).Single(), "Customer_Id")
    End Function

    <Fact>
    Public Sub ExcelProductStagesTheRowsAndMakesProductsWithCategoryUnitsBrandAndOpeningStock()
        ' Gives a pair for Soap.Doc: the element name, then alternating column names and values.
        ' Only the item code and the opening balance vary between rows.
        Dim row = Function(code As String, opening As Integer) {"productUpload", New Object() {"CompanyId", Company,
            "FinYr", "2026-2027", "BranchId", 3, "WareHouseId", 4, "CATEGORY", "Cat" & U, "HsnCode", "8471",
            "ITEM_CODE", code, "PRODUCT_DESCRIPTION", "Desc " & code, "PRI_UNIT", "BOX" & U, "SEC_UNIT", "NOS" & U,
            "CONVERSION_QTY", 12, "BRAND", "Brand" & U, "PURCHASE_RATE", 80.5, "SALES_RATE", 99.25,
            "VAT_PERCENTAGE", 18, "CgstPer", 9, "SgstPer", 9, "OPENING_BALANCE", opening}}
        ' PA opens with 5 and PB with 0; the opening-balance check below depends on that
        ' difference.
        Dim a = row("PA" & U, 5), b = row("PB" & U, 0)
        ' "1" is the success answer; both rows go in one document, and so in one call.
        Assert.Equal("1", Soap.Text("ExcelProduct", "xmlDoc", Soap.Doc(a(0), a(1), b(0), b(1))))

        ' The staging table keeps both rows after the masters are made.
        Assert.Equal(2, Soap.Query("select * from productUpload where CompanyId = " & Company).Count)
        Dim products = Soap.Query("select p.*, c.Category_Description, u.UOM, s.UOM as SndUom, b.Brand " &
            "from TBS_Product_Details_MST p join TBS_Category_MST c on c.Category_Id = p.Category_Id " &
            "join TBS_UOM_MST u on u.UOM_Id = p.UOM_Id join TBS_UOM_MST s on s.UOM_Id = p.Snd_UOM " &
            "join TBS_Brand_MST b on b.Brand_Id = p.Brand_Id where p.ItemCode in ('PA" & U & "', 'PB" & U & "') order by p.ItemCode")
        Assert.Equal(2, products.Count)
        Dim p = products(0)
        Assert.Equal("Desc PA" & U, Soap.Col(p, "Product_Details_Description"))
        Assert.Equal("Cat" & U, Soap.Col(p, "Category_Description"))
        Assert.Equal("BOX" & U, Soap.Col(p, "UOM"))
        Assert.Equal("NOS" & U, Soap.Col(p, "SndUom"))
        Assert.Equal("Brand" & U, Soap.Col(p, "Brand"))
        Assert.Equal(99.25D, Num(p, "Sales_Rate"))
        Assert.Equal(12D, Num(p, "ConQty"))
        ' Both rows name the same category text, so they must end up under one Category_Id rather
        ' than two.
        Assert.Equal(Soap.Col(p, "Category_Id"), Soap.Col(products(1), "Category_Id"))

        ' Single over both product ids: only PA, whose opening balance is 5, gets a row, and the
        ' zero opening of PB makes none.
        Dim stock = Soap.Query("select * from TBS_Branch_Wise_Opening_Balance where Product_Id in (" &
            Soap.Col(p, "Product_Details_Id") & ", " & Soap.Col(products(1), "Product_Details_Id") &
            ") and Company_Id = " & Company).Single()
        Assert.Equal(Soap.Col(p, "Product_Details_Id"), Soap.Col(stock, "Product_Id"))
        Assert.Equal(5D, Num(stock, "Opening_Balance"))
        Assert.Equal("2026-2027", Soap.Col(stock, "FinancialYear"))
        ' The warehouse and financial year come from the staged row's WareHouseId and FinYr.
        Assert.Equal("4", Soap.Col(stock, "WareHouseId"))
    End Sub

    <Fact>
    Public Sub ExcelLedgerStagesTheRowsAndMakesLedgersOfTheCompany()
        ' The ledgers of this test share group 21 and the same figures; only the code and the name
        ' differ.
        Dim row = Function(code As String) {"LedgerUpload", New Object() {"CompanyId", Company, "FinYr", "2026-2027",
            "GroupId", 21, "LedgerCode", code, "Ledger", "Ledger " & code, "ContactPerson", "Mani", "Address1", "2 Bazaar St",
            "Address2", "T Nagar", "City", "Chennai", "State", "TN", "Country", "India", "Zip_Code", "600017",
            "Phone", "044-555", "Area_Code", "044", "Fax", "044-556", "EmailId", "a@b.in", "AccountsMailId", "acc@b.in",
            "PurchaseMailId", "pur@b.in", "GSTNo", "33ABCDE1234F1Z5", "Cur_UserId", 7, "OpeningBal", 1500.5,
            "OpenBalType", "Dr", "CreditLimit", 25000}}
        Dim a = row("LA" & U), b = row("LB" & U)
        Assert.Equal("1", Soap.Text("ExcelLedger", "xmlDoc", Soap.Doc(a(0), a(1), b(0), b(1))))

        Assert.Equal(2, Soap.Query("select * from LedgerUpload where CompanyId = " & Company).Count)
        ' Ledgers land in the customer master, found here by company and code.
        Dim ledger = Soap.Query("select * from TBS_CUSTOMER_MST where Company_Id = " & Company & " and Customer_Code = 'LA" & U & "'").Single()
        Assert.Equal("Ledger LA" & U, Soap.Col(ledger, "Customer_Name"))
        Assert.Equal("21", Soap.Col(ledger, "Group_Id"))
        ' OpeningBal 1500.5 and CreditLimit 25000 come back as the same decimals.
        Assert.Equal(1500.5D, Num(ledger, "OpeningBal"))
        Assert.Equal(25000D, Num(ledger, "CreditLimit"))
        Assert.Equal("33ABCDE1234F1Z5", Soap.Col(ledger, "GSTNo"))
        Assert.NotNull(CustomerIdOf("LB" & U))
    End Sub

    <Fact>
    Public Sub OutstandingBillsAreStagedThenPostedAsTheCustomersOpeningBills()
        ' The customer must exist first, because the posted bills are looked up below by its
        ' customer id.
        Assert.Equal("1", Soap.Text("Import_Customer_From_Access", "Ds", Table("CustomerMaster", CustomerColumns,
            Customer("OB" & U, "Bills " & U)), "CompanyId", Company))
        ' Bill dates are month-first text; the stored BillDate is checked in year-month-day form.
        Dim bill = Function(no As Integer, amount As Double) {"OPEN_DTL_Upload", New Object() {"BillNo", no,
            "BillDate", "03/15/2026", "Balance", amount, "Type", "Dr", "Customer_Code", "OB" & U}}
        Dim a = bill(101, 250.75), b = bill(102, 90)
        ' This call only stages the bills: both appear in the upload table under the customer's
        ' code.
        Assert.Equal("1", Soap.Text("ExcelOutStandingBills", "xmlDoc", Soap.Doc(a(0), a(1), b(0), b(1))))
        Assert.Equal(2, Soap.Query("select * from Customer_Open_Dtl_Upload where Customer_Code = 'OB" & U & "'").Count)

        ' The second call carries just the customer code and the company, and posts that
        ' customer's staged bills.
        Assert.Equal("1", Soap.Text("ExcelOutStandingBills1", "xmlDoc", Soap.Doc("OPEN_DTL_Upload", {"Customer_Code", "OB" & U}),
            "Company_Id", Company))
        Dim bills = Soap.Query("select * from TBS_OPEN_DTL where CustomerId = " & CustomerIdOf("OB" & U) & " order by BillNo")
        ' Ordering by BillNo gives 101 then 102, and the amounts 250.75 and 90 follow the same
        ' order.
        Assert.Equal({"101", "102"}, bills.Select(Function(r) Soap.Col(r, "BillNo")))
        Assert.Equal(250.75D, Num(bills(0), "Amount"))
        Assert.StartsWith("2026-03-15", Soap.Col(bills(0), "BillDate"))
        Assert.Equal("Dr", Soap.Col(bills(1), "Type"))
        ' Posting empties the staging rows for that customer.
        Assert.Empty(Soap.Query("select * from Customer_Open_Dtl_Upload where Customer_Code = 'OB" & U & "'"))
    End Sub

    <Fact>
    Public Sub AccessCustomerImportCountsTheRowsTakenAndStripsTheCodePrefix()
        ' Codes A and B are sent with CU prefixes.
        Dim ds = Table("CustomerMaster", CustomerColumns, Customer("A" & U, "First " & U), Customer("B" & U, "Second " & U))
        ' The answer counts the rows taken, here two.
        Assert.Equal("2", Soap.Text("Import_Customer_From_Access", "Ds", ds, "CompanyId", Company))
        ' CustomerIdOf looks up "A" & U, without the CU prefix the row carried, so this also shows
        ' the prefix was stripped.
        Dim c = Soap.Query("select * from TBS_CUSTOMER_MST where Customer_Id = " & CustomerIdOf("A" & U)).Single()
        Assert.Equal("First " & U, Soap.Col(c, "Customer_Name"))
        Assert.Equal("Chennai", Soap.Col(c, "City"))
        Assert.Equal("600040", Soap.Col(c, "Zip_Code"))
        Assert.Equal("TIN" & U, Soap.Col(c, "TIN_No"))
        Assert.NotNull(CustomerIdOf("B" & U))
        ' The same rows again: their codes are there already, so none is taken.
        Assert.Equal("0", Soap.Text("Import_Customer_From_Access", "Ds", ds, "CompanyId", Company))
    End Sub

    <Fact>
    Public Sub AccessCategoryAndItemImportsCountTheRowsAndFileItemsUnderTheirCategory()
        ' Access category codes are CA followed by U.
        Dim categories = Table("CategoryMaster", {"psCategoryCode", "sDescription"}, {"CA" & U, "Pumps " & U}, {"CB" & U, "Valves " & U})
        Assert.Equal("2", Soap.Text("Import_Category_From_Access", "Ds", categories))
        Dim category = Soap.Query("select * from TBS_Category_MST where AccessCode = 'CA" & U & "'").Single()
        ' The two-letter prefix is dropped: with U = "3f9a0c12", the code "CA3f9a0c12" is kept as
        ' AccessCode while Category_Code is "3f9a0c12".
        Assert.Equal(U, Soap.Col(category, "Category_Code"))
        Assert.Equal("Pumps " & U, Soap.Col(category, "Category_Description"))

        ' code2 is code1 + 1, and the upper bound keeps both within Int32.
        Dim code1 = Rnd.Next(100000, 2000000000), code2 = code1 + 1
        ' The second item has an empty purchase rate; both items point at category CA.
        Dim items = Table("ItemMaster", {"psItemCode", "sDescription", "fsCategoryCode", "sUnit", "sBrand", "nPurchaseRate", "nSalesRate", "nVatPer"},
            {"IT" & code1, "Pump " & U, "CA" & U, "NOS", "Kirlo" & U, "1200.5", "1500", "18"},
            {"IT" & code2, "Valve " & U, "CA" & U, "NOS", "Kirlo" & U, "", "80", "12"})
        Assert.Equal("2", Soap.Text("Import_Item_From_Access", "Ds", items))
        ' Product_Details_Code is compared with the bare number, so "IT" & code1 is stored without
        ' its IT prefix.
        Dim product = Soap.Query("select p.*, u.UOM, b.Brand from TBS_Product_Details_MST p join TBS_UOM_MST u on u.UOM_Id = p.UOM_Id " &
            "join TBS_Brand_MST b on b.Brand_Id = p.Brand_Id where p.Product_Details_Code = " & code1).Single()
        Assert.Equal("Pump " & U, Soap.Col(product, "Product_Details_Description"))
        Assert.Equal(Soap.Col(category, "Category_Id"), Soap.Col(product, "Category_Id"))
        Assert.Equal("NOS", Soap.Col(product, "UOM"))
        Assert.Equal("Kirlo" & U, Soap.Col(product, "Brand"))
        Assert.Equal(1200.5D, Num(product, "Purchase_Rate"))
        Assert.Equal(18D, Num(product, "VAT_Percentage"))
        ' The empty purchase rate is stored as 0.
        Assert.Equal(0D, Num(Soap.Query("select Purchase_Rate from TBS_Product_Details_MST where Product_Details_Code = " & code2).Single(), "Purchase_Rate"))
    End Sub

    <Fact>
    Public Sub AccessQuotationImportStoresItsLinesUnderTheNewQuotation()
        ' The answer is not checked here; the customer only needs to exist for the quotation
        ' lines.
        Soap.Text("Import_Customer_From_Access", "Ds", Table("CustomerMaster", CustomerColumns, Customer("Q" & U, "Quote " & U)), "CompanyId", Company)
        Dim code = Rnd.Next(100000, 2000000000)
        ' An item with no category and no brand is still taken, and counted as one.
        Assert.Equal("1", Soap.Text("Import_Item_From_Access", "Ds", Table("ItemMaster", {"psItemCode", "sDescription", "fsCategoryCode",
            "sUnit", "sBrand", "nPurchaseRate", "nSalesRate", "nVatPer"}, {"IT" & code, "Motor " & U, "", "SET", "", "10", "20", "5"})))
        ' DtToYMD turns an ISO timestamp into eight digits: year, then month, then day.
        Assert.Equal("20260305", Soap.Text("DtToYMD", "dtDate", "2026-03-05T00:00:00"))

        ' Both lines name the same customer and item but different rates and units. The customer
        ' code keeps its CU prefix, as in Access.
        Dim lines = Table("Quotation", {"fsCustomerCode", "psItemCode", "sRate", "sUnit"},
            {"CUQ" & U, "IT" & code, "450.5", "SET"}, {"CUQ" & U, "IT" & code, "460", "BOX"})
        ' The two lines give a single quotation header.
        Assert.Equal("1", Soap.Text("ImportTransactionDataFromAccess", "DS", lines, "Company_ID", Company))
        Dim header = Soap.Query("select * from TBS_Quotation_Header where Customer_Id = " & CustomerIdOf("Q" & U)).Single()
        ' The Quotation table has no date column, and the header is dated today.
        Assert.StartsWith(DateTime.Now.ToString("yyyy-MM-dd"), Soap.Col(header, "Quotation_Date"))
        Assert.Equal(Company.ToString(), Soap.Col(header, "Company_Id"))
        Dim details = Soap.Query("select d.*, u.UOM, p.Product_Details_Code from TBS_Quotation_Detail d join TBS_UOM_MST u on u.UOM_Id = d.UOM_Id " &
            "join TBS_Product_Details_MST p on p.Product_Details_Id = d.Product_Details_Id where d.Quotation_Id = " &
            Soap.Col(header, "Quotation_Id") & " order by d.Rate")
        ' Ordered by rate, 450.5 comes before 460. The units SET then BOX show that each line
        ' keeps its own unit rather than the item's SET.
        Assert.Equal({450.5D, 460D}, details.Select(Function(d) Num(d, "Rate")))
        Assert.Equal({"SET", "BOX"}, details.Select(Function(d) Soap.Col(d, "UOM")))
        ' Both lines resolve to the same product.
        Assert.All(details, Sub(d) Assert.Equal(code.ToString(), Soap.Col(d, "Product_Details_Code")))
    End Sub

    ' A failing procedure rolls back all that the call stored, and its message is the answer.
    <Fact>
    Public Sub AFailingRowRollsBackTheWholeImportAndAnswersTheMessage()
        Dim good = {"OPEN_DTL_Upload", New Object() {"BillNo", 1, "BillDate", "03/15/2026", "Balance", 5, "Type", "Dr", "Customer_Code", "RB" & U}}
        ' Only the bill date differs from the good row: "no date" can't be converted.
        Dim bad = {"OPEN_DTL_Upload", New Object() {"BillNo", 2, "BillDate", "no date", "Balance", 5, "Type", "Dr", "Customer_Code", "RB" & U}}
        ' The conversion error text is the answer, not "1".
        Assert.Contains("Conversion failed", Soap.Text("ExcelOutStandingBills", "xmlDoc", Soap.Doc(good(0), good(1), bad(0), bad(1))))
        ' The good bill, which came before the bad one, is gone too.
        Assert.Empty(Soap.Query("select * from Customer_Open_Dtl_Upload where Customer_Code = 'RB" & U & "'"))

        ' The quotation's header went in before the line whose item code is no number: no quotation stays.
        Soap.Text("Import_Customer_From_Access", "Ds", Table("CustomerMaster", CustomerColumns, Customer("R" & U, "Rollback " & U)), "CompanyId", Company)
        ' "ITX" & U is not a number, so the item code can't become an integer.
        Dim lines = Table("Quotation", {"fsCustomerCode", "psItemCode", "sRate", "sUnit"}, {"CUR" & U, "ITX" & U, "1", "NOS"})
        Assert.Contains("invalid input syntax for type integer", Soap.Text("ImportTransactionDataFromAccess", "DS", lines, "Company_ID", Company))
        Assert.Empty(Soap.Query("select * from TBS_Quotation_Header where Customer_Id = " & CustomerIdOf("R" & U)))
    End Sub
End Class
