Imports System.IO
Imports Xunit

' Jobs B14 to B25: customers with opening bills and contracts, products with their photo, ageing slabs,
' terms and conditions, factory, pay holidays, e-invoice API settings, report scheduler, CRM events,
' opening-stock serial numbers, branch-wise opening balances, user access to companies, branches, customers.
Public Class Masters2Tests
    ''' <summary>
    ''' Drives the master-data service methods end to end. Each test builds a document of
    ''' table-named rows with Soap.Doc and calls a method by name through Soap.Text or Soap.Call
    ''' with parameter pairs. It then reads the tables back with Row, Soap.Query, Soap.Col and Num
    ''' to check what was stored. Base rows are pipe-separated name=value constants like this
    ''' customer, and Cells merges them with per-test pairs, the later pairs replacing earlier ones,
    ''' as the Customer_Name checks rely on. Tag and Unique give each test its own name or number,
    ''' so its queries pick out the rows it wrote.
    ''' </summary>
    Private Const Customer = "Customer_Name=Arun Traders|Contact_Person=Arun|Type=C|Address1=1 Main Road|Address2=|Area_Code=600001|" &
        "City=Chennai|Zip_Code=600001|State=Tamil Nadu|Country=India|Phone=044-1234|Fax=|EmailId=a@t.in|AccountsMailId=acc@t.in|" &
        "PurchaseMailId=pur@t.in|PurchaseMail_Pwd=pw|TIN_No=T1|Exceed_Days=30|Active=Y|bank=City Bank|IssueDate=01/01/2026|" &
        "ExpiryDate=12/31/2026|CreditLimit=5000.5|Created_By=1|Created_Date=01/02/2026|Modify_By=0|Modify_Date=|Company_Id=1|Common=0|" &
        "ZeroSales=0|STNo=ST1|GSTNo=33AAA|PANNo=AAA|Group_Id=4|OpeningBal=1500|OpeningDate=04/01/2026|AccBranch=Anna Nagar|AccNo=123|" &
        "IFSCCode=IF1|SwiftCode=SW1|MICRCode=MI1|GPAY_NO=98|Distance=12.5|CustomerHo_id=0|CustomerHo_Name=|CustomerHO=N|Promotional=N|" &
        "OpenBalType=Dr|WalkIN=N|Prefix=AT|TaxPer=18|TaxType=GST|TaxCat=R|CityId=2|Customer_Code=C-1|RegisterType=Regular|StateId=3|" &
        "CountryId=1|StateCode=33|Holdmail_Status=N|Cur_UserId=1|Cold_Call_Id=0|NatureOfTrans=B2B|TransPer=0|indendreq=N|apprvllevel=1|" &
        "IGSTApplicable=N|Webportal=N|Credit_Limit_Flg=N|ClosingBal=0|ClosingBalType=Dr|ClosingDate=03/31/2027|Customer_Id=0|OpType=New"
    ''' <summary>
    ''' One opening bill of the customer; the first test sends it twice, the second copy with BillNo
    ''' and Amount replaced, so the two amounts add up to the TotAmt it passes.
    ''' </summary>
    Private Const OpenBill = "BillNo=OB-1|BillDate=03/15/2026|Amount=1000|Type=Dr|Optype=New|BranchId=1"

    ''' <summary>
    ''' Base product row; the CheckG=G sent here comes back from the table in the CheckGNL column,
    ''' so the save puts this field into a column of another name.
    ''' </summary>
    Private Const Product = "Product_Details_Description=Steel rod|Product_Details_Code=77|Category_Id=2|PHSNCode=7214|UOM_Id=1|" &
        "Tax_Id=3|Brand_Id=5|Purchase_Rate=80|Sales_Rate=100|VAT_Percentage=18|Openning_Balance=40|Purchase_Qty=0|Sales_Qty=0|" &
        "Qty_On_Hand=40|Active=Y|CheckBoxSerialNo=N|WarrantyYears=1|WarrantyMonths=6|CheckG=G|Snd_UOM=0|ConQty=1|ProcessRate=0|" &
        "ItemCode=SR-1|Created_By=1|Created_Date=01/02/2026|Modify_By=0|Modify_Date=|CGSTPer=9|SGSTPer=9|MRP_Rate=120|Servicetype=N|" &
        "IsValidHSN=Y|Product_Details_Id=0|OpType=New"

    ''' <summary>
    ''' Header row without Inv_Type: each terms test adds its tag as Inv_Type so it can find its
    ''' header even when no id came back, as after a rolled-back save.
    ''' </summary>
    Private Const TermsHeader = "Company_Id=1|Created_By=1|Created_Date=01/02/2026|Modify_by=0|Modify_Date=|TermsAndCondition_Id=0|OpType=New"

    ''' <summary>
    ''' Opening-balance row for product 4; the tests add their own Branch_Id and a WareHouseId, and
    ''' override Product_Id, Opening_Balance or Opening_date per row.
    ''' </summary>
    Private Const Opening = "Company_Id=1|Branch_Id=2|Category_Id=3|Product_Id=4|Opening_Balance=10|Opening_date=04/01/2026|Rate=25|" &
        "FinancialYear=2026-27|UOMId=1|PriOpening_Balance=10|PriRate=25|PriUOMId=1|ConQty=1|ACT_OpenBal=10|Act_Rate=25|Act_UOM=1|" &
        "OtherDes=|OpType=New"

    ''' <summary>
    ''' Runs one customer through New, Edit and Delete: opening bills are stored with the New
    ''' because TotAmt is non-zero, ignored on the Edit because TotAmt is zero, and removed with the
    ''' customer on Delete.
    ''' </summary>
    <Fact>
    Public Sub CustomerSaveStoresItsOpeningBillsOnlyWhenTotAmtIsNotZeroAndDeleteRemovesBoth()
        Dim t = Tag()
        ' TotAmt 1500.25 is the sum of the two bills sent, 1000 from the base bill plus 500.25
        ' from the copy.
        Dim id = Soap.Text("CustomerSave", "xmlDoc", Soap.Doc("TBS_CUSTOMER_MST", Cells(Customer, "Customer_Name=" & t),
            "TBS_OPEN_DTL", Cells(OpenBill), "TBS_OPEN_DTL", Cells(OpenBill, "BillNo=OB-2|Amount=500.25")), "TotAmt", 1500.25)
        ' The answer is the new Customer_Id as text, which CInt must read as a positive number.
        Assert.True(CInt(id) > 0, id)
        Dim stored = Row("select * from TBS_CUSTOMER_MST where Customer_Id = " & id)
        Assert.Equal(t, Soap.Col(stored, "Customer_Name"))
        ' CreditLimit keeps its fraction: 5000.5 is stored without rounding to a whole number.
        Assert.Equal(5000.5D, Num(stored, "CreditLimit"))
        ' OpeningDate is sent month first and read back in year-month-day order; StartsWith leaves
        ' room for a time part after the date.
        Assert.StartsWith("2026-04-01", Soap.Col(stored, "OpeningDate"))
        ' Bills are found through CustomerId, which the save fills in from the new customer, since
        ' the bill rows sent carry no customer id.
        Dim bills = Soap.Query("select * from TBS_OPEN_DTL where CustomerId = " & id & " order by BillNo")
        Assert.Equal({"OB-1", "OB-2"}, bills.Select(Function(b) Soap.Col(b, "BillNo")))
        Assert.Equal(500.25D, Num(bills(1), "Amount"))

        ' The edit sends TotAmt 0 with a new bill OB-3; the count check below shows OB-3 is not
        ' added and the two earlier bills stay, so a zero total leaves the bill rows untouched.
        Assert.Equal(id, Soap.Text("CustomerSave", "xmlDoc", Soap.Doc("TBS_CUSTOMER_MST", Cells(Customer,
            "Customer_Name=edited " & t & "|Customer_Id=" & id & "|OpType=Edit|Modify_By=2|Modify_Date=01/03/2026"),
            "TBS_OPEN_DTL", Cells(OpenBill, "BillNo=OB-3")), "TotAmt", 0))
        stored = Row("select * from TBS_CUSTOMER_MST where Customer_Id = " & id)
        Assert.Equal("edited " & t, Soap.Col(stored, "Customer_Name"))
        Assert.Equal("2", Soap.Col(stored, "Modify_By"))
        Assert.Equal(2, Soap.Query("select * from TBS_OPEN_DTL where CustomerId = " & id).Count)

        ' A delete needs only Customer_Id and OpType=Delete; the other fields ride along from the
        ' base row, and the answer is still the id.
        Assert.Equal(id, Soap.Text("CustomerSave", "xmlDoc", Soap.Doc("TBS_CUSTOMER_MST", Cells(Customer, "Customer_Id=" & id & "|OpType=Delete")),
            "TotAmt", 0))
        ' Row gives Nothing when no row matches, so this checks the customer is gone, and the next
        ' line that its bills went with it.
        Assert.Null(Row("select * from TBS_CUSTOMER_MST where Customer_Id = " & id))
        Assert.Empty(Soap.Query("select * from TBS_OPEN_DTL where CustomerId = " & id))
    End Sub

    <Fact>
    Public Sub CustomerSaveWithAFailingOpeningBillAnswersTheErrorAndStoresNothing()
        Dim t = Tag()
        ' The customer and the first bill are valid; only the second bill's 300-character BillNo
        ' is too long for its column. TotAmt 30 is non-zero, so the bills are processed.
        Dim answer = Soap.Text("CustomerSave", "xmlDoc", Soap.Doc("TBS_CUSTOMER_MST", Cells(Customer, "Customer_Name=" & t),
            "TBS_OPEN_DTL", Cells(OpenBill, "BillNo=" & t), "TBS_OPEN_DTL", Cells(OpenBill, "BillNo=" & New String("X"c, 300))), "TotAmt", 30)
        Assert.Contains("too long", answer)
        ' Neither the customer nor the valid first bill, each found by the tag, is left: one
        ' failing bill undoes the whole save.
        Assert.Null(Row("select * from TBS_CUSTOMER_MST where Customer_Name = '" & t & "'"))
        Assert.Null(Row("select * from TBS_OPEN_DTL where BillNo = '" & t & "'"))
    End Sub

    <Fact>
    Public Sub CustomerDetailsUpdateSetsTheStatusAndContractsSaveAndEdit()
        ' A customer saved with TotAmt 0 and no bills, used as the parent of the contract rows
        ' below.
        Dim cust = Soap.Text("CustomerSave", "xmlDoc", Soap.Doc("TBS_CUSTOMER_MST", Cells(Customer, "Customer_Name=" & Tag())), "TotAmt", 0)
        ' CustomerDetailsUpdate takes its own table name with just the id, Active and OpType,
        ' answers the same id, and changes Active on the customer master row.
        Assert.Equal(cust, Soap.Text("CustomerDetailsUpdate", "xmlDoc",
            Soap.Doc("TBS_Customer_Details_Update_MST", {"Customer_Id", cust, "Active", "N", "OpType", "Edit"})))
        Assert.Equal("N", Soap.Col(Row("select Active from TBS_CUSTOMER_MST where Customer_Id = " & cust), "Active"))

        Const contract = "Contract_date=02/01/2026|Contract_No=9|Contract_Detail_No=CD-9|Contract_from_date=02/01/2026|" &
            "Contract_To_date=01/31/2027|Contract_Value=25000|created_by=1|create_date=02/01/2026|Active=Y|company_id=1|contract_ID=0|OpType=New"
        ' contract_ID 0 with OpType New inserts and answers the new contract id; Customer_id links
        ' it to the customer saved above.
        Dim id = Soap.Text("customerContractdetailsave", "xmlDoc", Soap.Doc("TBS_CUSTOMER_CONTRACT_DETAILS", Cells(contract, "Customer_id=" & cust)))
        Assert.True(CInt(id) > 0, id)
        Dim stored = Row("select * from TBS_CUSTOMER_CONTRACT_DETAILS where contract_ID = " & id)
        Assert.Equal(cust, Soap.Col(stored, "Customer_id"))
        Assert.Equal(25000D, Num(stored, "Contract_Value"))
        ' Sending the same contract_ID with OpType Edit updates that row in place, so the answer
        ' is the same id and the value reads 30000.
        Assert.Equal(id, Soap.Text("customerContractdetailsave", "xmlDoc", Soap.Doc("TBS_CUSTOMER_CONTRACT_DETAILS",
            Cells(contract, "Customer_id=" & cust & "|Contract_Value=30000|contract_ID=" & id & "|OpType=Edit"))))
        Assert.Equal(30000D, Num(Row("select * from TBS_CUSTOMER_CONTRACT_DETAILS where contract_ID = " & id), "Contract_Value"))
    End Sub

    <Fact>
    Public Sub ProductDetailsSavePostsThePhotoToTheImageServiceAndKeepsItAsTheLogo()
        Dim t = Tag()
        ' 700 bytes with value (i*7+1) mod 256, e.g. 1, 8, 15 for i = 0, 1, 2; since 7 and 256
        ' share no factor, the first 256 values all differ, so a cut, shifted or re-encoded copy
        ' fails the byte comparison.
        Dim photo = Enumerable.Range(0, 700).Select(Function(i) CByte((i * 7 + 1) Mod 256)).ToArray()
        ' The photo goes as a separate byte-array parameter next to the document, not as a field
        ' of the product row.
        Dim id = Soap.Text("ProductDetailsSave", "xmlDoc", Soap.Doc("TBS_Product_Details_MST", Cells(Product, "Product_Details_Description=" & t)),
            "Photo", photo)
        Assert.True(CInt(id) > 0, id)
        Dim stored = Row("select * from TBS_Product_Details_MST where Product_Details_Id = " & id)
        Assert.Equal(t, Soap.Col(stored, "Product_Details_Description"))
        Assert.Equal("G", Soap.Col(stored, "CheckGNL"))
        ' The save is expected to leave the photo as the only file in run/images/<id> under the
        ' folder above Soap.SrcDir; Single fails on none or on more than one.
        Dim posted = Directory.GetFiles(Path.Combine(Soap.SrcDir, "..", "run", "images", id)).Single()
        Assert.Equal(photo, File.ReadAllBytes(posted))
        ' ProductLogoRetrieve's answer holds the logo as base64 text in a leaf element named
        ' ProductLogo in any letter case; the HasElements test skips a wrapping element of the
        ' same name.
        Dim logo = Soap.Call("ProductLogoRetrieve", "Product_Details_Id", id).Descendants().
            Single(Function(e) e.Name.LocalName.Equals("ProductLogo", StringComparison.OrdinalIgnoreCase) AndAlso Not e.HasElements)
        Assert.Equal(photo, Convert.FromBase64String(logo.Value))

        ' ProductDetailsUpdate uses its own table name and sends rates, tax, warranty, Margin and
        ' Active but no description; the checks below show the sent fields change and the
        ' description stays.
        Assert.Equal(id, Soap.Text("ProductDetailsUpdate", "xmlDoc", Soap.Doc("TBS_Product_Details_Update_MST", {"MRP_Rate", 130,
            "Purchase_Rate", 85, "Sales_Rate", 110, "VAT_Percentage", 18, "CGSTPer", 9, "SGSTPer", 9, "PHSNCode", "7215", "Tax_Id", 3,
            "Openning_Balance", 40, "Modify_By", 2, "Modify_Date", "01/05/2026", "WarrantyYears", 2, "WarrantyMonths", 0, "OpType", "Edit",
            "Margin", 12.5, "Active", "Y", "Product_Details_Id", id})))
        stored = Row("select * from TBS_Product_Details_MST where Product_Details_Id = " & id)
        Assert.Equal(110D, Num(stored, "Sales_Rate"))
        Assert.Equal(12.5D, Num(stored, "Margin"))
        Assert.Equal("2", Soap.Col(stored, "WarrantyYears"))
        Assert.Equal(t, Soap.Col(stored, "Product_Details_Description"))

        ' A product without a photo is saved and answers its id.
        id = Soap.Text("ProductDetailsSave", "xmlDoc", Soap.Doc("TBS_Product_Details_MST", Cells(Product, "Product_Details_Description=N" & t)),
            "Photo", New Byte() {})
        ' CInt turns the answer into a number for the query, so a non-numeric answer fails here
        ' rather than matching nothing.
        Assert.Equal("N" & t, Soap.Col(Row("select * from TBS_Product_Details_MST where Product_Details_Id = " & CInt(id)), "Product_Details_Description"))
    End Sub

    <Fact>
    Public Sub AgingSlabSaveNumbersTheSlabsAndAgeingSlabDeleteRemovesThem()
        ' A slab type unique to this test, so the rows below and the delete touch only these
        ' slabs.
        Dim slab = "S" & Tag()
        ' The save answers Nothing on success, and the rows carry no SlNo; the stored rows are
        ' numbered 1 and 2 in the order they appear in the document.
        Assert.Null(Soap.Text("AgingSlabSave", "xmlDoc", Soap.Doc(
            "tblInvoiceAgeing", {"CompanyId", 1, "SlabType", slab, "RangeValue", "0-30", "RangeFrom", 0, "RangeTo", 30},
            "tblInvoiceAgeing", {"CompanyId", 1, "SlabType", slab, "RangeValue", "31-60", "RangeFrom", 31, "RangeTo", 60})))
        Dim rows = Soap.Query("select * from tblInvoiceAgeing where SlabType = '" & slab & "' order by SlNo")
        Assert.Equal({"1", "2"}, rows.Select(Function(r) Soap.Col(r, "SlNo")))
        Assert.Equal("60", Soap.Col(rows(1), "RangeTo"))

        ' The delete takes plain parameters, the slab type and company 1, rather than a document,
        ' and no range of that slab type is left after it.
        Assert.Null(Soap.Text("AgeingSlabDelete", "slabType", slab, "gblcomp", 1))
        Assert.Empty(Soap.Query("select * from tblInvoiceAgeing where SlabType = '" & slab & "'"))
    End Sub

    ' Also the rule that details go under their header's id and leave with it.
    <Fact>
    Public Sub TermsAndConditionsKeepTheirLinesUnderTheHeaderIdAndDeleteRemovesBoth()
        Dim t = Tag()
        ' Details carry only Slno, text and Optype; the save fills in the header's new
        ' TermsAndCondition_Id, which the query on the id below depends on.
        Dim id = Soap.Text("TermsandConditionSave", "xmlDoc", Soap.Doc("TBS_TermsAndCondition_Header_MST", Cells(TermsHeader, "Inv_Type=" & t),
            "TBS_TermsAndCondition_Detail_MST", {"Slno", 1, "TermsAndConditions", "Payment in 30 days", "Optype", "New"},
            "TBS_TermsAndCondition_Detail_MST", {"Slno", 2, "TermsAndConditions", "Goods once sold", "Optype", "New"}))
        Assert.True(CInt(id) > 0, id)
        Assert.Equal(t, Soap.Col(Row("select * from TBS_TermsAndCondition_Header_MST where TermsAndCondition_Id = " & id), "Inv_Type"))
        Dim lines = "select * from TBS_TermsAndCondition_Detail_MST where TermsAndCondition_Id = " & id & " order by Slno"
        ' Lines come back in Slno order with the texts sent, under the id the header got.
        Assert.Equal({"Payment in 30 days", "Goods once sold"}, Soap.Query(lines).Select(Function(r) Soap.Col(r, "TermsAndConditions")))

        Assert.Equal(id, Soap.Text("TermsandConditionSave", "xmlDoc", Soap.Doc("TBS_TermsAndCondition_Header_MST",
            Cells(TermsHeader, "Inv_Type=E" & t & "|TermsAndCondition_Id=" & id & "|OpType=Edit|Modify_by=2|Modify_Date=01/04/2026"),
            "TBS_TermsAndCondition_Detail_MST", {"Slno", 2, "TermsAndConditions", "No returns", "Optype", "Edit"})))
        Assert.Equal("E" & t, Soap.Col(Row("select * from TBS_TermsAndCondition_Header_MST where TermsAndCondition_Id = " & id), "Inv_Type"))
        Assert.Equal({"Payment in 30 days", "No returns"}, Soap.Query(lines).Select(Function(r) Soap.Col(r, "TermsAndConditions")))

        ' The delete answers Nothing and takes the header id as a plain parameter; both the header
        ' and its lines go.
        Assert.Null(Soap.Text("TermsAndConditionDelete", "TermsAndCondition_Id", id))
        Assert.Null(Row("select * from TBS_TermsAndCondition_Header_MST where TermsAndCondition_Id = " & id))
        Assert.Empty(Soap.Query(lines))
    End Sub

    <Fact>
    Public Sub AFailingLineRollsTheWholeTermsDocumentBackAndAnswersTheMessage()
        Dim t = Tag()
        Dim answer = Soap.Text("TermsandConditionSave", "xmlDoc", Soap.Doc("TBS_TermsAndCondition_Header_MST", Cells(TermsHeader, "Inv_Type=" & t),
            "TBS_TermsAndCondition_Detail_MST", {"Slno", 1, "TermsAndConditions", "Fits", "Optype", "New"},
            "TBS_TermsAndCondition_Detail_MST", {"Slno", 2, "TermsAndConditions", New String("x"c, 600), "Optype", "New"}))
        Assert.Contains("too long", answer)
        ' The header is looked up by its tag because the failed save gave no id; finding none
        ' shows the header was undone with the failing line.
        Assert.Empty(Soap.Query("select * from TBS_TermsAndCondition_Header_MST where Inv_Type = '" & t & "'"))
    End Sub

    <Fact>
    Public Sub FactoryPasswordUpdateChangesThePasswordThatFactoryRetReads()
        Dim t = Tag()
        ' The factory row is inserted straight into the table, with returning giving back its
        ' generated FactoryId.
        Dim id = Soap.Col(Row("insert into TBS_FACTORY_MST (FactoryName, Password) values ('" & t & "', 'old') returning FactoryId"), "FactoryId")
        ' A successful password change answers Nothing; the call runs inside
        ' Soap.ClosesItsConnections.
        Soap.ClosesItsConnections(Sub() Assert.Null(Soap.Text("FactoryPasswordUpdate", "lngFactoryId", id, "StrPassword", "new " & t)))
        ' A 120-character password is too long and answers the error; the checks below show the
        ' earlier successful change survived it.
        Assert.Contains("too long", Soap.Text("FactoryPasswordUpdate", "lngFactoryId", id, "StrPassword", New String("p"c, 120)))
        ' FactoryRet's answer has exactly one Table element holding the factory's name and
        ' password.
        Dim factory = Soap.Call("FactoryRet", "lngFactoryId", id).Descendants("Table").Single()
        Assert.Equal(t, Soap.Col(factory, "FactoryName"))
        Assert.Equal("new " & t, Soap.Col(factory, "Password"))
    End Sub

    <Fact>
    Public Sub PayHolidaySaveAddsAndChangesAHolidayAndPayHolidayDeleteRemovesIt()
        Dim t = Tag()
        ' HolidayId 0 adds a holiday; the save answers Nothing, so the new id is read back by the
        ' tagged name. The parameter here is spelled XmlDoc.
        Assert.Null(Soap.Text("PayHolidaySave", "XmlDoc", Soap.Doc("TblPayHoliday", {"Date", "01/26/2026", "Name", t, "HolidayId", 0})))
        Dim id = Soap.Col(Row("select * from TblPayHoliday where Name = '" & t & "'"), "HolidayId")
        ' The same call with the existing HolidayId changes that row's date and name instead of
        ' adding another.
        Assert.Null(Soap.Text("PayHolidaySave", "XmlDoc", Soap.Doc("TblPayHoliday", {"Date", "08/15/2026", "Name", "E" & t, "HolidayId", id})))
        Dim holiday = Row("select * from TblPayHoliday where HolidayId = " & id)
        Assert.Equal("E" & t, Soap.Col(holiday, "Name"))
        ' The date, sent month first, reads back in year-month-day order.
        Assert.StartsWith("2026-08-15", Soap.Col(holiday, "Date"))

        ' The delete sends a row under the table name Tbldel holding only HolidayId.
        Assert.Null(Soap.Text("PayHolidayDelete", "XmlDoc", Soap.Doc("Tbldel", {"HolidayId", id})))
        Assert.Null(Row("select * from TblPayHoliday where HolidayId = " & id))
    End Sub

    <Fact>
    Public Sub ApiConfigSaveInsertsThenEditsKeepingTheId()
        ' Settings row with AId 0 and Optype New, so the first save inserts and answers the new
        ' AId.
        Const config = "CompanyID=1|BranchID=2|Productiontype=Sandbox|BillType=B2B|CustomerCode=C1|APIId=id1|APISecret=s1|" &
            "URL=https://einv.example/api|USERName=api|Password=pw|AId=0|Optype=New"
        Dim id = Soap.Text("ApiConfig_Save", "xmlDoc", Soap.Doc("TblApiConfig", Cells(config)))
        Assert.True(CInt(id) > 0, id)
        Assert.Equal("id1", Soap.Col(Row("select * from TblApiConfig where AId = " & id), "APIId"))
        ' Resending with that AId and Optype Edit changes APIId in place and answers the same id;
        ' Productiontype, sent unchanged, stays.
        Soap.ClosesItsConnections(Sub() Assert.Equal(id, Soap.Text("ApiConfig_Save", "xmlDoc", Soap.Doc("TblApiConfig", Cells(config, "APIId=id2|AId=" & id & "|Optype=Edit")))))
        Dim stored = Row("select * from TblApiConfig where AId = " & id)
        Assert.Equal("id2", Soap.Col(stored, "APIId"))
        Assert.Equal("Sandbox", Soap.Col(stored, "Productiontype"))
    End Sub

    <Fact>
    Public Sub ReportSchedularSaveKeepsOneScheduleAReport()
        ' A number of this test's own, used as REPORT_ID and put unquoted into the queries.
        Dim report = Unique()
        Const schedule = "FREQUENCY=Daily|MONTHLY_DAY=1|OCCURS=09:00|Mail_CC=cc@t.in|Mail_TO=to@t.in"
        ' The save answers 0 with DeleteNos sent empty; Cells joins the REPORT_ID pair with the
        ' schedule pairs.
        Assert.Equal("0", Soap.Text("ReportSchedularSave", "xmlDoc", Soap.Doc("TBL_REPORT_SCHEDULER", Cells("REPORT_ID=" & report, schedule)),
            "DeleteNos", ""))
        Assert.Equal("Daily", Soap.Col(Row("select * from TBL_REPORT_SCHEDULER where REPORT_ID = " & report), "FREQUENCY"))
        ' A second save for the same REPORT_ID, with no id or OpType: the row read back carries
        ' the new frequency and day, so a report's schedule is replaced without needing an id.
        Soap.Text("ReportSchedularSave", "xmlDoc", Soap.Doc("TBL_REPORT_SCHEDULER", Cells("REPORT_ID=" & report, schedule,
            "FREQUENCY=Monthly|MONTHLY_DAY=5")), "DeleteNos", "")
        Dim stored = Row("select * from TBL_REPORT_SCHEDULER where REPORT_ID = " & report)
        Assert.Equal("Monthly", Soap.Col(stored, "FREQUENCY"))
        Assert.Equal("5", Soap.Col(stored, "MONTHLY_DAY"))
    End Sub

    <Fact>
    Public Sub EventSaveInsertsEditsKeepingTheIdAndDeletes()
        Dim t = Tag()
        ' EVENT_ID 0 with OpType New inserts and answers the new EVENT_ID.
        Dim id = Soap.Text("EventSave", "xmlDoc", Soap.Doc("TBS_CRM_EVENT_MST", {"EVENT_TITLE", t, "CREATED_BY", 1,
            "CREATED_ON", "02/02/2026", "MODIFIED_BY", 0, "MODIFIED_ON", "", "EVENT_ID", 0, "OpType", "New"}))
        Assert.True(CInt(id) > 0, id)
        Assert.Equal(t, Soap.Col(Row("select * from TBS_CRM_EVENT_MST where EVENT_ID = " & id), "EVENT_TITLE"))
        ' The edit leaves CREATED_BY 0 and CREATED_ON empty; only the title and MODIFIED_BY are
        ' checked after it.
        Dim edit = {"EVENT_TITLE", "E" & t, "CREATED_BY", 0, "CREATED_ON", "", "MODIFIED_BY", 3, "MODIFIED_ON", "02/03/2026",
            "EVENT_ID", id, "OpType", "Edit"}
        Assert.Equal(id, Soap.Text("EventSave", "xmlDoc", Soap.Doc("TBS_CRM_EVENT_MST", edit)))
        Dim stored = Row("select * from TBS_CRM_EVENT_MST where EVENT_ID = " & id)
        Assert.Equal("E" & t, Soap.Col(stored, "EVENT_TITLE"))
        Assert.Equal("3", Soap.Col(stored, "MODIFIED_BY"))
        ' OpType's value is the last array element, so switching it to Delete reuses the same row;
        ' the delete also answers the id.
        edit(edit.Length - 1) = "Delete"
        Assert.Equal(id, Soap.Text("EventSave", "xmlDoc", Soap.Doc("TBS_CRM_EVENT_MST", edit)))
        Assert.Null(Row("select * from TBS_CRM_EVENT_MST where EVENT_ID = " & id))
    End Sub

    <Fact>
    Public Sub OpeningSlNoDeleteRemovesTheWarehousesOpeningSerialsLeftOutOfTheList()
        ' t tags this test's serial numbers, and warehouse is a number of its own, with warehouse
        ' + 1 as a second warehouse.
        Dim t = Tag(), warehouse = Unique()
        ' Builds one serial row: SerialId 0 marks a new serial, and the type is O or G as passed.
        Dim serial = Function(no As String, house As Integer, type As String) New Object() {"SerialId", 0, "GRNId", 0,
            "ProductId", 4, "SerialNo", no & t, "BranchId", 1, "WareHouseId", house, "SerialDate", "04/01/2026",
            "ExpiryDate", "04/01/2028", "CompanyId", 1, "Type", type}
        ' Five serials: A, B and C as type O in the warehouse, G as type G in the same warehouse,
        ' W as type O in the next warehouse. The save answers 0.
        Assert.Equal("0", Soap.Text("OpeningSlNoSAVE", "xmlDoc", Soap.Doc("TblSlnoDtl", serial("A", warehouse, "O"),
            "TblSlnoDtl", serial("B", warehouse, "O"), "TblSlnoDtl", serial("C", warehouse, "O"),
            "TblSlnoDtl", serial("G", warehouse, "G"), "TblSlnoDtl", serial("W", warehouse + 1, "O"))))
        ' Finds a serial's SerialId by its tagged number; the rows sent had SerialId 0, so the ids
        ' come from the table.
        Dim idOf = Function(no As String) Soap.Col(Row("select * from TblSerialNoHdr where SerialNo = '" & no & t & "'"), "SerialId")
        Dim a = idOf("A"), c = idOf("C")

        ' Index 1 is the value after the "SerialId" name, so kept becomes a row with A's id and
        ' the number K.
        Dim kept = serial("K", warehouse, "O")
        kept(1) = a
        Assert.Equal("0", Soap.Text("OpeningSlNoSAVE", "xmlDoc", Soap.Doc("TblSlnoDtl", kept)))
        ' Saving a row with an existing SerialId renames that serial in place: K now has A's id.
        Assert.Equal(a, idOf("K"))

        Dim listed = Function(id As String) New Object() {"SerialId", id, "BranchId", 1, "WareHouseId", warehouse, "Type", "O"}
        ' The list names A's id (now K) and C. The expected rest below shows that B, a type O
        ' serial of the warehouse missing from the list, is deleted, while G (type G) and W (other
        ' warehouse) stay.
        Assert.Equal("0", Soap.Text("OpeningSlNoDELETE", "xmlDoc", Soap.Doc("TblSlnoDtl", listed(a), "TblSlnoDtl", listed(c))))
        ' Matches the serial numbers ending in this test's tag.
        Dim left = Soap.Query("select SerialNo from TblSerialNoHdr where SerialNo like '%" & t & "' order by SerialNo")
        Assert.Equal({"C" & t, "G" & t, "K" & t, "W" & t}, left.Select(Function(r) Soap.Col(r, "SerialNo")))
    End Sub

    <Fact>
    Public Sub BranchWiseOpeningBalanceEditReplacesTheProductsBalance()
        Dim branch = Unique()
        ' Balances of this test's branch, ordered so product 4 comes before product 5.
        Dim balances = "select * from TBS_Branch_Wise_Opening_Balance where Branch_Id = " & branch & " order by Product_Id"
        ' Two rows in warehouse 7: product 4 with the base balance 10 and product 5 with 3.
        Assert.Equal("0", Soap.Text("BranchWiswOpeningBalanceSave", "xmlDoc", Soap.Doc(
            "TBS_Branch_Wise_Opening_Balance", Cells(Opening, "Branch_Id=" & branch & "|WareHouseId=7"),
            "TBS_Branch_Wise_Opening_Balance", Cells(Opening, "Branch_Id=" & branch & "|WareHouseId=7|Product_Id=5|Opening_Balance=3"))))
        Assert.Equal({10D, 3D}, Soap.Query(balances).Select(Function(r) Num(r, "Opening_Balance")))

        ' An Edit for product 4 with balance 12; product 5 is not sent and keeps 3, so the edit
        ' replaces only the sent product's balance.
        Assert.Equal("0", Soap.Text("BranchWiswOpeningBalanceSave", "xmlDoc", Soap.Doc("TBS_Branch_Wise_Opening_Balance",
            Cells(Opening, "Branch_Id=" & branch & "|WareHouseId=7|Opening_Balance=12|OpType=Edit"))))
        Assert.Equal({12D, 3D}, Soap.Query(balances).Select(Function(r) Num(r, "Opening_Balance")))
    End Sub

    <Fact>
    Public Sub ABadRowRollsAllOpeningBalancesOfTheSaveBack()
        Dim branch = Unique()
        ' The first row is valid and the second has an unreadable Opening_date; the answer
        ' mentions the date, and the empty branch below shows the first row was undone too.
        Dim answer = Soap.Text("BranchWiswOpeningBalanceSave", "xmlDoc", Soap.Doc(
            "TBS_Branch_Wise_Opening_Balance", Cells(Opening, "Branch_Id=" & branch & "|WareHouseId=7"),
            "TBS_Branch_Wise_Opening_Balance", Cells(Opening, "Branch_Id=" & branch & "|WareHouseId=7|Opening_date=not a date")))
        Assert.Contains("date", answer)
        Assert.Empty(Soap.Query("select * from TBS_Branch_Wise_Opening_Balance where Branch_Id = " & branch))
    End Sub

    <Fact>
    Public Sub CompanyAndBranchLogsSaveAndEditReplacesTheUsersList()
        Dim user = Unique()
        ' Builds a company-log row for this test's user with the given company and OpType.
        Dim company = Function(id As Integer, op As String) New Object() {"UserId", user, "Company_Id", id,
            "Company_Name", "Co " & id, "Company_Code", "C" & id, "OpType", op}
        Dim companies = "select * from tbl_CompanyLog_dtl where UserId = " & user & " order by Company_Id"
        ' Two New rows add companies 1 and 2 to the user.
        Assert.Equal("0", Soap.Text("CompanyLogsave", "xmlDoc", Soap.Doc("tbl_CompanyLog_dtl", company(1, "New"),
            "tbl_CompanyLog_dtl", company(2, "New"))))
        Assert.Equal({"1", "2"}, Soap.Query(companies).Select(Function(r) Soap.Col(r, "Company_Id")))
        ' An Edit with company 3 alone leaves only company 3: the user's company list is replaced
        ' by the rows sent.
        Assert.Equal("0", Soap.Text("CompanyLogsave", "xmlDoc", Soap.Doc("tbl_CompanyLog_dtl", company(3, "Edit"))))
        Assert.Equal({"Co 3"}, Soap.Query(companies).Select(Function(r) Soap.Col(r, "Company_Name")))

        ' Branch-log rows name the company and the branch; their user key is spelled UserID,
        ' unlike the company log's UserId.
        Dim branch = Function(co As Integer, id As Integer, op As String) New Object() {"UserID", user, "Company_Id", co,
            "Branch_Id", id, "Branch_Name", "Br " & id, "OpType", op}
        Dim branches = "select * from tbl_BranchLog_dtl where UserID = " & user & " order by Branch_Id"
        ' Branches 11 and 12 under company 1, and 21 under company 2.
        Assert.Equal("0", Soap.Text("BranchLogsave", "xmlDoc", Soap.Doc("tbl_BranchLog_dtl", branch(1, 11, "New"),
            "tbl_BranchLog_dtl", branch(1, 12, "New"), "tbl_BranchLog_dtl", branch(2, 21, "New"))))
        Assert.Equal(3, Soap.Query(branches).Count)
        ' An Edit with branch 13 of company 1 leaves 13 and 21: company 1's branches 11 and 12 are
        ' replaced, while company 2's branch stays.
        Assert.Equal("0", Soap.Text("BranchLogsave", "xmlDoc", Soap.Doc("tbl_BranchLog_dtl", branch(1, 13, "Edit"))))
        Assert.Equal({"13", "21"}, Soap.Query(branches).Select(Function(r) Soap.Col(r, "Branch_Id")))
    End Sub

    ' CustomerLogDelete takes a customer-log row, BranchLogDelete a branch-log row whose Customer_Id names the branch.
    <Fact>
    Public Sub CustomerLogDeleteRemovesACustomerAndBranchLogDeleteABranchFromTheUser()
        Dim user = Unique()
        ' Log rows for customers 5 and 6 are inserted directly; returning lets Soap.Query run the
        ' insert as a query.
        Soap.Query("insert into tbl_CustomerLog_dtl (UserID, Customer_Id) values (" & user & ", 5), (" & user & ", 6) returning UserID")
        Soap.Query("insert into tbl_BranchLog_dtl (UserID, Company_Id, Branch_Id) values (" & user & ", 1, 11), (" & user & ", 1, 12) " &
            "returning UserID")
        Assert.Equal("0", Soap.Text("CustomerLogDelete", "xmlDoc", Soap.Doc("tbl_CustomerLog_dtl", {"UserID", user, "Customer_Id", 5, "OpType", "Delete"})))
        Assert.Equal({"6"}, Soap.Query("select * from tbl_CustomerLog_dtl where UserID = " & user).Select(Function(r) Soap.Col(r, "Customer_Id")))
        ' The row's user key is spelled userID here; deleting branch 12 of the user leaves branch
        ' 11.
        Assert.Equal("0", Soap.Text("BranchLogDelete", "xmlDoc", Soap.Doc("tbl_BranchLog_dtl", {"userID", user, "Customer_Id", 12, "OpType", "Delete"})))
        Assert.Equal({"11"}, Soap.Query("select * from tbl_BranchLog_dtl where UserID = " & user).Select(Function(r) Soap.Col(r, "Branch_Id")))
    End Sub
End Class
