Imports Xunit

' Jobs C1 to C14: quotations, proforma invoices, sales bills, delivery challans and their returns, item
' returns, branch transfers and their receipts, with serial numbers; e-invoice and e-way bill data, the
' e-invoice log, portal status, transaction history, follow-ups with a photo, enquiry quotations.
Public Class SalesTests
    ' The columns that each method reads from its rows.
    Private Const QuoHdr As String = "Quotation_No Quotation_Date Company_Id Bank_Id Customer_Id Branch_Id RefNo Remarks Payment Delivery Tax Created_by Created_on Modified_by Modified_on EXCHANGE_RATE TotalAmount VatAmount SalesMan_Id NetAmount OtherChargers OtherChargersAED Approve ApproveDate Approve_By DiscAmt DutyAmt QuoType OpType CurrencyId StateId PlaceofSupply StateCode SGSTAmt IGSTAmt cusbranchId department CRMquoId RoundOff RoundOffAmt BillDisc ContactPerson ContactNo ComContactPerson ComContactNo Fiscal_Year IGSTApplicable Round_off_status Quotation_Id"
    ''' <summary>
    ''' Proforma header and detail rows reuse the quotation lists and append their own columns, so
    ''' any column added to QuoHdr or QuoDtl also goes out in every proforma row.
    ''' </summary>
    Private Const QuoDtl As String = "Product_Details_Id UOM_Id Rate RateinAED Quantity Vat_Percentage Amount OpType OtherDesc UOMtype DisPer DisAmt DutyPer Duty_Id TaxId GSTPer SGSTId SGSTPer IGSTId IGSTPer Withimg MRP_Rate"
    Private Const Other As String = "LedgerId Amount OpType"
    Private Const PiHdr As String = QuoHdr & " DiscId LpoNo LpoDate PIcusbranchid Paymode Paydetails Warehouse_id ProfomaInvoice"
    Private Const PiDtl As String = QuoDtl & " Delivery_Chellan_Detail_Id Delivery_Chellan_Id RefDC_No"
    Private Const SbHdr As String = "Sales_Bill_No Sales_Bill_Date Company_Id Customer_Id Branch_Id Bank_Id Warehouse_Id Department Order_Reference_No Order_Reference_Date Total_Amount Discount_Amount VAT_Amount CST_Amount Net_Amount Type PayMode Remarks CBranch_Id Created_by Created_on Modified_by Modified_on Fiscal_Year Consignee_Id OpType Order_Id CurrencyId EXCHANGE_RATE OtherCharges1 OtherCharges2 OtherCharges3 AmountinAED SalesManId Commission paymentTerms Address1 Address2 PoBox City Country Phone Email WalkIN DiscId BillDisc CommAmt InvoiceType SalesInvoice ExciseAmt ContainerNo SealNo Weight CountryOfOrigin StateId PlaceofSupply StateCode SGSTAmt IGSTAmt SBHDepart RoundOff RoundOffAmt RoundOffId AccLedgerId Paydetails SCPerson SCContactNo OrderedBy DispatchedBy APPROVED ApprovedDate ApprovedBy S_NatureofTrans S_Trans_Per IGSTApplicable Round_off_status Sales_Bill_Id"
    Private Const SbDtl As String = "Product_Details_Id UOM_Id Purchase_Rate Quantity Rate CST_Percentage VAT_Percentage Discount_Percentage Amount Delivery_Chellan_Detail_Id RefDC_No Delivery_Chellan_Id OtherDesc Order_Id TaxId RateinAED ConQty ProcRate ProcRateinAED P_Rate P_Qty PriUOM_Id Act_UOM Act_Rate Act_Qty Act_PurchaseRate DiscAmt ExciseId ExcisePer PIId PI_Detail_Id OpType GSTPer SGSTId SGSTPer IGSTId IGSTPer BalanceQty PHSNCode NetRate SO_Dtl_Id MRP_Rate"
    ''' <summary>
    ''' EwbDtls rows of a sales bill and DCEwbDtls rows of a delivery challan both use this list.
    ''' </summary>
    Private Const Ewb As String = "TransId TransName TransMode Distance TransDocNo TransDocDt VehNo VehType SupplyType SubType PinCode DisCityName DisStateName DisStateCode Active OpType"
    Private Const DcHdr As String = "Delivery_Chellan_Date Delivery_Chellan_No Company_Id Customer_Id Warehouse_Id Branch_Id Remarks Total_Amount Type CBranch_Id Created_by Created_on Modified_by Modified_on Fiscal_Year Department OpType Consignee_Id Order_Id Currency_Id DeliveryNote DeliveryType Order_Ref_Num Order_Ref_date EXCHANGE_RATE Add1 Add2 DC_PO_NO DC_PO_Date RoundOff RoundOffAmt CPerson CContactNo OrderedBy DispatchedBy Get_Product_From_Pi Get_Product_From_Quotation Round_off_status Delivery_Chellan_Id"
    Private Const DcDtl As String = "Order_Id Product_Details_Id UOM_Id Quantity OrderedQty Rate OpType PriUOM_Id PriQuantity PriOrderedQty PriRate ConQty OtherDesc Act_UOM Act_Rate Act_Qty Act_SOQty Act_DelQty SalesInv_Id Discount So_dtl_Id BalanceQty PHSNCode MRP_Rate"
    Private Const DrHdr As String = "Branch_Id Customer_Id DRR_No DRR_Date DC_ID Remarks Created_by Created_on Modified_by Modified_on Fiscal_Year Company_Id WareHouse_Id OpType DCReturn_Id"
    Private Const DrDtl As String = "DCReturn_Detail_Id Product_ID Receive_Qty Remarks OpType"
    Private Const IrHdr As String = "Return_no Return_date Company_Id Branch_Id Customer_id WareHouse_Id Sales_id Fin_year Created_by Created_on Modified_by Modified_on CurrencyId EXCHANGE_RATE VAT_Amount Total_Amount Discount_Amount Remarks Net_Amount Duty_Amt OpType StateId PlaceofSupply StateCode SGSTAmt IGSTAmt RoundOff RoundOffAmt RoundOffId Round_off_status SalesBill_id OtherCharges CNType OSalesBillNo IGSTApplicable Return_DiscAmt Return_Discid Return_Id"
    Private Const IrDtl As String = "Product_id Pri_Unit_id Sec_Unit_id PrimarySold_Qty SecSold_Qty RateInAED Rate SecRate VatLed VATPer DiscPer Amt ActUOM_Id ActSold_Qty ActRet_Qty ActRate ReturnRate OpType OtherDesc DisAmt DutyPer Duty_Id GSTPer SGSTId SGSTPer IGSTId IGSTPer RefDC_No PHSNCode Sales_Bill_Detail_Id"
    Private Const IrRef As String = "LedgerId BillType Sales_Bill_id Sales_Bill_No OpenDtlId Remarks Amount VoucherType OpType"
    Private Const BtHdr As String = "Branch_Id Mtr_No Mtr_Date ToBranch_Id Remarks Fiscal_Year Company_Id Created_By Created_on Modified_by Modified_on OpType WareHouse_Id Return_Id"
    Private Const BtDtl As String = "Product_Id UOM_Id Snd_UOM PriTransfer_Qty Transfer_Qty ConQty Remarks Act_UOM Act_StockQty ActTransQty OpType"
    Private Const MtHdr As String = "Branch_Id FromBranch_Id Tr_Date MTR_No Mtr_Date Remarks Fiscal_Year Company_Id Created_by Created_on Modified_by Modified_on WareHouse_Id OpType Return_Id Mt_Return_Id"
    Private Const MtDtl As String = "Product_Id UOM_Id Snd_UOM ReceiveQty PriReceiveQty ConQty QtyMisMatch Remarks Act_UOM Act_StockQty ActTransQty ActRecQty OpType"
    ''' <summary>
    ''' SerialRow builds every serial row from this list; the serial checks then read other columns,
    ''' such as SaleId, DCId and SalesRaised, straight from the stored serial row.
    ''' </summary>
    Private Const SerialCols As String = "SerialId ProductId BranchId DCId SerialSalesDate SalesExpDate"
    Private Const EInv As String = "SalesBillId AckNo AckDt Irn Company_Id Qrcode Status SignedInv JwtIssuer EwbNo EwbDt EwbValidTill InvType CreatedBy Ewaybilltype Optype"
    ''' <summary>
    ''' Both follow-up tables, TBS_FollowUp_Detail_MST and TBS_Sales_FOLLOW_UP, are written with
    ''' this list.
    ''' </summary>
    Private Const FollowUp As String = "FOLLOW_UP_ID CALL_ID FOLLOW_UP_DATE FOLLOW_UP_TIME EVENT_ID STATUS_DESC REMINDER_DATE REMINDER_TIME UPDATED_BY EcontactPerson EcontactNumber Optype"
    Private Const EqHdr As String = "QUOTATION_NO QUOTATION_DATE ENQUIRY_ID COMPANY_ID BRANCH_ID CUSTOMER_NAME CONTACT_PERSON ADDRESS1 ADDRESS2 PINCODE CITY STATE_ID STATE_CODE STATE_NAME COUNTRY EMAIL_ID REMARKS DELIVERY_TERMS PAYMENT_TERMS PHONE MOBILE GROSS_AMOUNT DISC_AMOUNT GST_AMOUNT CESS_AMOUNT NET_AMOUNT OpType FISCAL_YEAR CREATED_BY CREATED_ON MODIFIED_BY MODIFIED_ON QUOTATION_STATUS S_DATE STATUS_UPDATEDBY FileName FileType Subjects Customer_Id QUOTATION_ID"
    Private Const EqDtl As String = "PRODUCT_ID QTY UNIT_ID RATE DISC_PER GST_PER CESS_PER AMOUNT OpType WithImgg"

    ' A row of a table: every column in cols, empty unless given in the (name, value) pairs that follow.
    Private Shared Function Row(table As String, cols As String, ParamArray values() As Object) As Object()
        ' Cells alternate name and value: index 0 is a column name, index 1 its value, and so on,
        ' so column names sit at even indexes only.
        Dim cells As New List(Of Object)
        ' Splitting on single spaces keeps the order of cols, which is the order the columns go
        ' out in; two spaces in a row would yield an empty column name.
        For Each c In cols.Split(" "c)
            ' Each column starts as an empty string, so a column the caller leaves out is sent
            ' empty rather than left out of the row.
            cells.Add(c) : cells.Add("")
        Next
        ' Values must come as name, value pairs; an odd count makes values(i + 1) run past the end
        ' and throw.
        For i = 0 To values.Length - 1 Step 2
            Dim at = -1
            For j = 0 To cells.Count - 1 Step 2
                ' The comparison is ordinal and case-sensitive, so passing "optype" where the list
                ' has "OpType" adds a second column instead of filling the first one.
                If String.Equals(cells(j), values(i)) Then at = j
            Next
            ' A name missing from cols is appended after the listed columns. For example, Row("T",
            ' "A B", "B", 5, "C", 6) gives {"T", {"A", "", "B", 5, "C", 6}}.
            If at < 0 Then
                cells.Add(values(i)) : cells.Add(values(i + 1))
            Else
                cells(at + 1) = values(i + 1)
            End If
        Next
        ' The result is a two-item array, the table name and the flat cell array, which Save and
        ' Soap.Doc take in that shape.
        Return {table, cells.ToArray()}
    End Function

    ' Calls a save method with its XmlDocument made of the rows given.
    Private Shared Function Save(method As String, ParamArray rows()() As Object) As String
        Dim flat As New List(Of Object)
        ' Each row adds two items, its table name and its cells, so flat holds table, cells,
        ' table, cells in the order the rows were given; the tests always pass the header row
        ' first.
        For Each r In rows
            flat.AddRange(r)
        Next
        ' The whole document goes as the single xmlDoc parameter, and the method's text answer
        ' comes back unchanged: an id, "True", nothing, or an error message, depending on the
        ' method.
        Return Soap.Text(method, "xmlDoc", Soap.Doc(flat.ToArray()))
    End Function

    ''' <summary>
    ''' Runs any SQL text and gives back its result rows; the tests also use it for inserts that end
    ''' in a returning clause.
    ''' </summary>
    Private Shared Function Rows(sql As String) As List(Of XElement)
        Return Soap.Query(sql)
    End Function

    ' The rows of a table whose column key holds value.
    Private Shared Function Rows(table As String, key As String, value As Object) As List(Of XElement)
        Return Soap.Query("select * from " & table & " where " & key & " = " & value)
    End Function

    Private Shared Function One(sql As String) As XElement
        ' Single throws on zero rows and on more than one, so every call to One is also a check
        ' that exactly one row matched.
        Return Soap.Query(sql).Single()
    End Function

    Private Shared Function One(table As String, key As String, value As Object) As XElement
        ' Callers use this to prove a save left exactly one row for the key, for example one
        ' detail row after an edit that sent one.
        Return Rows(table, key, value).Single()
    End Function

    Private Shared Function Stored(table As String, key As String, value As Object, column As String) As String
        ' Gives the column as the text that Soap.Col reads from the row element; numeric checks go
        ' through Num instead.
        Return Soap.Col(One(table, key, value), column)
    End Function

    ' A serial number in stock, as a purchase receipt leaves it.
    Private Shared Function NewSerial() As String
        ' Puts the serial straight into the table with ProductId 5 and BranchId 1, the same values
        ' SerialRow sends, and answers the SerialId the insert returned.
        Return Soap.Col(One("insert into TblSerialNoHdr (SerialNo, ProductId, BranchId) values ('" & Tag() & "', 5, 1) returning SerialId"), "SerialId")
    End Function

    Private Shared Function Serial(id As String) As XElement
        ' Reads the serial row again on each call, so a check made after a save or delete sees the
        ' state that call left.
        Return One("TblSerialNoHdr", "SerialId", id)
    End Function

    Private Shared Function SerialRow(id As String) As Object()
        ' The serial is named by its SerialId alone; DCId is left empty, and the two dates are
        ' month-first text.
        Return Row("TblSerialNoHdr", SerialCols, "SerialId", id, "ProductId", 5, "BranchId", 1, "SerialSalesDate", "12/15/2026", "SalesExpDate", "12/15/2027")
    End Function

    ''' <summary>
    ''' A quotation is saved new with two details and one other charge, then edited, then deleted,
    ''' checking each table after each step.
    ''' </summary>
    <Fact>
    Public Sub QuotationSaveStoresDetailsUnderTheNewIdEditKeepsTheIdAndDeleteRemovesAll()
        Dim id = Save("QuotationSave", Row("TBS_Quotation_Header", QuoHdr, "OpType", "New", "Remarks", "first", "Quotation_Date", "12/15/2026", "NetAmount", "250.5"),
            Row("TBS_Quotation_Detail", QuoDtl, "OpType", "New", "Quantity", 3), Row("TBS_Quotation_Detail", QuoDtl, "OpType", "New", "Quantity", 4),
            Row("TBS_Quoatation_OtherCharges", Other, "OpType", "New", "Amount", 20))
        ' A new save answers the id it assigned, as text; it must convert to a whole number above
        ' zero.
        Assert.True(CInt(id) > 0, id)
        ' NetAmount was sent as the text "250.5" and comes back as the decimal 250.5.
        Assert.Equal(250.5D, Num(One("TBS_Quotation_Header", "Quotation_Id", id), "NetAmount"))
        ' Ordering by Quantity fixes the row order, so the stored details compare as 3 then 4
        ' whatever order they were inserted in.
        Assert.Equal({3D, 4D}, Rows("select Quantity from TBS_Quotation_Detail where Quotation_Id = " & id & " order by Quantity").Select(Function(r) Num(r, "Quantity")))
        Assert.Single(Rows("TBS_Quoatation_OtherCharges", "Quotation_Id", id))

        ' An Edit names the existing Quotation_Id in the header and answers that same id instead
        ' of a new one.
        Assert.Equal(id, Save("QuotationSave", Row("TBS_Quotation_Header", QuoHdr, "OpType", "Edit", "Quotation_Id", id, "Remarks", "second"),
            Row("TBS_Quotation_Detail", QuoDtl, "OpType", "Edit", "Quantity", 7)))
        Assert.Equal("second", Stored("TBS_Quotation_Header", "Quotation_Id", id, "Remarks"))
        ' One proves only one detail is left: the edit sent one detail with Quantity 7, and the
        ' two former details, 3 and 4, are gone rather than kept beside it.
        Assert.Equal(7D, Num(One("select Quantity from TBS_Quotation_Detail where Quotation_Id = " & id), "Quantity"))

        ' The delete method answers nothing on success, then neither the header nor the details
        ' remain.
        Assert.Null(Soap.Text("QuotationDelete", "Quotation_Id", id))
        Assert.Empty(Rows("TBS_Quotation_Header", "Quotation_Id", id))
        Assert.Empty(Rows("TBS_Quotation_Detail", "Quotation_Id", id))
    End Sub

    <Fact>
    Public Sub ProformaInvoiceSaveStoresTheInvoiceAnEditKeepsItsIdAndProformaDeleteRemovesIt()
        ' Proforma rows are keyed by Quotation_Id, the column they take over from the quotation
        ' header list.
        Dim id = Save("ProformaInvoiceSave", Row("TBS_ProformaInvoice_Header", PiHdr, "OpType", "New", "LpoNo", "LPO-9", "LpoDate", "12/14/2026"),
            Row("TBS_ProformaInvoice_Detail", PiDtl, "OpType", "New", "Rate", 12.5, "RefDC_No", "DC-1"), Row("TBS_ProformaInvoice_OtherCharges", Other, "OpType", "New", "LedgerId", 9))
        Assert.True(CInt(id) > 0, id)
        Dim header = One("TBS_ProformaInvoice_Header", "Quotation_Id", id)
        Assert.Equal("LPO-9", Soap.Col(header, "LpoNo"))
        ' LpoDate is sent as month-first text and read back in year-month-day form; StartsWith
        ' lets any time part that follows it pass.
        Assert.StartsWith("2026-12-14", Soap.Col(header, "LpoDate"))
        Assert.Equal(12.5D, Num(One("TBS_ProformaInvoice_Detail", "Quotation_Id", id), "Rate"))
        Assert.Single(Rows("TBS_ProformaInvoice_OtherCharges", "Quotation_Id", id))

        ' An edit that sends only the header still answers the same id and changes the header's
        ' LpoNo.
        Assert.Equal(id, Save("ProformaInvoiceSave", Row("TBS_ProformaInvoice_Header", PiHdr, "OpType", "Edit", "Quotation_Id", id, "LpoNo", "LPO-10")))
        Assert.Equal("LPO-10", Stored("TBS_ProformaInvoice_Header", "Quotation_Id", id, "LpoNo"))
        Assert.Null(Soap.Text("ProformaDelete", "Quotation_Id", id))
        Assert.Empty(Rows("TBS_ProformaInvoice_Header", "Quotation_Id", id))
        Assert.Empty(Rows("TBS_ProformaInvoice_Detail", "Quotation_Id", id))
    End Sub

    <Fact>
    Public Sub SalesBillSaveStoresEveryPartAndMarksItsSerialsAndAnEditReleasesTheSerialsDropped()
        ' Two serials are put in stock first, so the bill can mark both and the edit can then
        ' release one of them.
        Dim s1 = NewSerial(), s2 = NewSerial()
        ' The bill carries one row for each part it stores: header, detail, other charges, taxes
        ' with an inline column list, e-way bill details, and two serial rows.
        Dim id = Save("SalesBillSave", Row("TBS_SALES_BILL_HEADER", SbHdr, "OpType", "New", "Remarks", "bill", "Net_Amount", "118"),
            Row("TBS_SALES_BILL_DETAIL", SbDtl, "OpType", "New", "Quantity", "2", "Rate", "50"),
            Row("TBS_SALES_BILL_DETAIL_OtherCharges", Other, "OpType", "New", "Amount", "10"),
            Row("TBS_SALES_BILL_DETAIL_Taxes", "S_TaxId S_TaxPer TaxType Amount OpType", "OpType", "New", "TaxType", "CGST", "Amount", "9"),
            Row("EwbDtls", Ewb, "OpType", "New", "VehNo", "TN01AB1234", "TransDocDt", "15/12/2026"),
            SerialRow(s1), SerialRow(s2))
        Assert.True(CInt(id) > 0, id)
        Assert.Equal(118D, Num(One("TBS_SALES_BILL_HEADER", "Sales_Bill_Id", id), "Net_Amount"))
        Assert.Equal(2D, Num(One("TBS_SALES_BILL_DETAIL", "Sales_Bill_Id", id), "Quantity"))
        Assert.Equal(10D, Num(One("TBS_SALES_BILL_DETAIL_OtherCharges", "Sales_Bill_Id", id), "Amount"))
        Assert.Equal("CGST", Stored("TBS_SALES_BILL_DETAIL_Taxes", "Sales_Bill_Id", id, "TaxType"))
        Assert.Equal("TN01AB1234", Stored("EwbDtls", "Sales_Bill_Id", id, "VehNo"))
        ' Saving marks each serial sent with the bill: SaleId holds the new bill id and
        ' SalesRaised is "Y".
        For Each s In {s1, s2}
            Assert.Equal(id, Soap.Col(Serial(s), "SaleId"))
            Assert.Equal("Y", Soap.Col(Serial(s), "SalesRaised"))
        Next

        ' The edit lists s2 in a Tbl_serial_delete row and sends s1 again as a serial row.
        Assert.Equal(id, Save("SalesBillSave", Row("TBS_SALES_BILL_HEADER", SbHdr, "OpType", "Edit", "Sales_Bill_Id", id, "Remarks", "edited"),
            Row("TBS_SALES_BILL_DETAIL", SbDtl, "OpType", "Edit", "Quantity", "1"),
            Row("Tbl_serial_delete", "SerialId ProductId BranchId DCId", "SerialId", s2), SerialRow(s1)))
        Assert.Equal("edited", Stored("TBS_SALES_BILL_HEADER", "Sales_Bill_Id", id, "Remarks"))
        Assert.Equal(1D, Num(One("TBS_SALES_BILL_DETAIL", "Sales_Bill_Id", id), "Quantity"))
        Assert.Equal(id, Soap.Col(Serial(s1), "SaleId"))
        ' The serial named in Tbl_serial_delete loses its SaleId and goes back to "N", while s1
        ' keeps the bill id.
        Assert.Null(Soap.Col(Serial(s2), "SaleId"))
        Assert.Equal("N", Soap.Col(Serial(s2), "SalesRaised"))
    End Sub

    <Fact>
    Public Sub SalesBillCancellationMarksTheBillAndSalesBillDeleteRemovesItReleasingItsSerials()
        Dim s = NewSerial()
        ' A bill with only OpType set in its header and detail still saves and marks its serial.
        Dim id = Save("SalesBillSave", Row("TBS_SALES_BILL_HEADER", SbHdr, "OpType", "New"), Row("TBS_SALES_BILL_DETAIL", SbDtl, "OpType", "New"), SerialRow(s))
        ' Cancellation answers nothing and writes "Y" to Cancelled and the given reason to
        ' Cancellation.
        Assert.Null(Soap.Text("SalesBillCancellation", "SalesBillId", id, "InvoiceCancellation", "wrong rate"))
        Dim header = One("TBS_SALES_BILL_HEADER", "Sales_Bill_Id", id)
        Assert.Equal("Y", Soap.Col(header, "Cancelled"))
        Assert.Equal("wrong rate", Soap.Col(header, "Cancellation"))

        ' A cancelled bill can still be deleted; the delete also clears the SaleId of its serial.
        Assert.Null(Soap.Text("SalesBillDelete", "Sales_Bill_Id", id))
        Assert.Empty(Rows("TBS_SALES_BILL_HEADER", "Sales_Bill_Id", id))
        Assert.Empty(Rows("TBS_SALES_BILL_DETAIL", "Sales_Bill_Id", id))
        Assert.Null(Soap.Col(Serial(s), "SaleId"))
    End Sub

    <Fact>
    Public Sub DeliveryChellanSaveMarksItsSerialsEditKeepsTheIdCancellationMarksItAndDeleteReleasesThem()
        Dim s = NewSerial()
        ' The challan's e-way bill details go to DCEwbDtls, its own table, under the challan id.
        Dim id = Save("DeliveryChellanSave", Row("TBS_Delivery_Chellan_Header", DcHdr, "OpType", "New", "Delivery_Chellan_Date", "12/15/2026", "DeliveryNote", "fragile"),
            Row("TBS_Delivery_Chellan_Detail", DcDtl, "OpType", "New", "Quantity", "6", "PHSNCode", "8471"),
            Row("DCEwbDtls", Ewb, "OpType", "New", "TransName", "Speedy"), SerialRow(s))
        Assert.True(CInt(id) > 0, id)
        Assert.Equal("fragile", Stored("TBS_Delivery_Chellan_Header", "Delivery_Chellan_Id", id, "DeliveryNote"))
        Assert.Equal("8471", Stored("TBS_Delivery_Chellan_Detail", "Delivery_Chellan_Id", id, "PHSNCode"))
        Assert.Equal("Speedy", Stored("DCEwbDtls", "Delivery_Chellan_Id", id, "TransName"))
        ' A challan marks its serial with DCId and DCRaised "Y", much as a sales bill marks it
        ' with SaleId and SalesRaised.
        Assert.Equal(id, Soap.Col(Serial(s), "DCId"))
        Assert.Equal("Y", Soap.Col(Serial(s), "DCRaised"))

        Assert.Equal(id, Save("DeliveryChellanSave", Row("TBS_Delivery_Chellan_Header", DcHdr, "OpType", "Edit", "Delivery_Chellan_Id", id, "DeliveryNote", "upright")))
        Assert.Equal("upright", Stored("TBS_Delivery_Chellan_Header", "Delivery_Chellan_Id", id, "DeliveryNote"))
        ' Cancellation takes the challan id and the reason as two parameters, and the reason ends
        ' up in the header's Cancellation column.
        Assert.Null(Soap.Text("DeliveryChellanCancellation", "DeliveryChellanId", id, "DCCancellation", "customer refused"))
        Assert.Equal("customer refused", Stored("TBS_Delivery_Chellan_Header", "Delivery_Chellan_Id", id, "Cancellation"))

        ' Deleting the challan removes header and details, empties DCId and sets DCRaised back to
        ' "N".
        Assert.Null(Soap.Text("DeliveryChellanDelete", "DeliveryChellanId", id))
        Assert.Empty(Rows("TBS_Delivery_Chellan_Header", "Delivery_Chellan_Id", id))
        Assert.Empty(Rows("TBS_Delivery_Chellan_Detail", "Delivery_Chellan_Id", id))
        Assert.Null(Soap.Col(Serial(s), "DCId"))
        Assert.Equal("N", Soap.Col(Serial(s), "DCRaised"))
    End Sub

    <Fact>
    Public Sub DCReturnSaveKeepsTheDetailIdOnAnEditAndDCReturnDeleteReleasesTheSerials()
        Dim s = NewSerial()
        ' A return for a delivery challan stores its header, one detail and a serial row, which
        ' gets DCReturnId.
        Dim id = Save("DCReturnSave", Row("TBS_Delivery_Chellan_Ret_Header", DrHdr, "OpType", "New", "Remarks", "damaged"),
            Row("TBS_Delivery_Chellan_Ret_Detail", DrDtl, "OpType", "New", "Receive_Qty", "2"), SerialRow(s))
        Assert.True(CInt(id) > 0, id)
        ' The detail id is read back so the edit can name that same detail row.
        Dim detailId = Stored("TBS_Delivery_Chellan_Ret_Detail", "DCReturn_Id", id, "DCReturn_Detail_Id")
        Assert.Equal(id, Soap.Col(Serial(s), "DCReturnId"))

        ' The edited detail carries its DCReturn_Detail_Id, and the check below finds the same id
        ' with Receive_Qty changed from 2 to 3.
        Assert.Equal(id, Save("DCReturnSave", Row("TBS_Delivery_Chellan_Ret_Header", DrHdr, "OpType", "Edit", "DCReturn_Id", id, "Remarks", "checked"),
            Row("TBS_Delivery_Chellan_Ret_Detail", DrDtl, "OpType", "Edit", "DCReturn_Detail_Id", detailId, "Receive_Qty", "3")))
        Assert.Equal("checked", Stored("TBS_Delivery_Chellan_Ret_Header", "DCReturn_Id", id, "Remarks"))
        Dim detail = One("TBS_Delivery_Chellan_Ret_Detail", "DCReturn_Id", id)
        Assert.Equal(detailId, Soap.Col(detail, "DCReturn_Detail_Id"))
        Assert.Equal(3D, Num(detail, "Receive_Qty"))

        ' The delete takes the serial id beside the return id, and that serial's DCReturnId is
        ' cleared.
        Assert.Null(Soap.Text("DCReturnDelete", "DCReturn_Id", id, "SerailId", s))
        Assert.Empty(Rows("TBS_Delivery_Chellan_Ret_Header", "DCReturn_Id", id))
        Assert.Empty(Rows("TBS_Delivery_Chellan_Ret_Detail", "DCReturn_Id", id))
        Assert.Null(Soap.Col(Serial(s), "DCReturnId"))
    End Sub

    <Fact>
    Public Sub ItemReturnFromCustStoresItsPartsEditKeepsTheIdAndOpTypeDeleteReleasesTheSerials()
        Dim s = NewSerial()
        ' The item return stores four parts besides its serial: header, detail, other charges and
        ' bill references, each under the new Return_Id.
        Dim id = Save("ItemReturnFromCust", Row("TBS_Item_RetFromCus_Header", IrHdr, "OpType", "New", "Duty_Amt", "4.5", "CNType", "R"),
            Row("TTBS_Item_RetFromCus_Detail", IrDtl, "OpType", "New", "ActRet_Qty", "2"),
            Row("tbl_Item_return_customer_Detail_OtherCharges", Other, "OpType", "New", "Amount", "3"),
            Row("tbl_Item_return_customer_BillRef", IrRef, "OpType", "New", "Sales_Bill_No", "SB-7"), SerialRow(s))
        Assert.True(CInt(id) > 0, id)
        Assert.Equal(4.5D, Num(One("TBS_Item_RetFromCus_Header", "Return_Id", id), "Duty_Amt"))
        Assert.Equal(2D, Num(One("TTBS_Item_RetFromCus_Detail", "Return_id", id), "ActRet_Qty"))
        Assert.Single(Rows("tbl_Item_return_customer_Detail_OtherCharges", "Return_id", id))
        Assert.Equal("SB-7", Stored("tbl_Item_return_customer_BillRef", "Return_id", id, "Sales_Bill_No"))
        ' The serial's Return_Id column takes the id of the return that holds it.
        Assert.Equal(id, Soap.Col(Serial(s), "Return_Id"))

        Assert.Equal(id, Save("ItemReturnFromCust", Row("TBS_Item_RetFromCus_Header", IrHdr, "OpType", "Edit", "Return_Id", id, "CNType", "S")))
        Assert.Equal("S", Stored("TBS_Item_RetFromCus_Header", "Return_Id", id, "CNType"))
        ' Deleting goes through the same save method with OpType "Delete" and answers the id, not
        ' nothing as the separate delete methods do.
        Assert.Equal(id, Save("ItemReturnFromCust", Row("TBS_Item_RetFromCus_Header", IrHdr, "OpType", "Delete", "Return_Id", id)))
        Assert.Empty(Rows("TBS_Item_RetFromCus_Header", "Return_Id", id))
        Assert.Empty(Rows("TTBS_Item_RetFromCus_Detail", "Return_id", id))
        Assert.Null(Soap.Col(Serial(s), "Return_Id"))
    End Sub

    <Fact>
    Public Sub BranchTransferSaveMarksItsSerialsEditKeepsTheIdAndBranchTranferDeleteReleasesThem()
        Dim s = NewSerial()
        ' Transfer headers are keyed by Return_Id, which is also the id the save answers.
        Dim id = Save("BranchTransferSave", Row("TBS_Branch_Trans_Header", BtHdr, "OpType", "New", "ToBranch_Id", "2", "Mtr_Date", "12/15/2026"),
            Row("TBS_Brach_Trans_Detail", BtDtl, "OpType", "New", "Transfer_Qty", "5"), SerialRow(s))
        Assert.True(CInt(id) > 0, id)
        Assert.Equal("2", Stored("TBS_Branch_Trans_Header", "Return_Id", id, "ToBranch_Id"))
        Assert.Equal(5D, Num(One("TBS_Brach_Trans_Detail", "Return_Id", id), "Transfer_Qty"))
        ' The serial gets TransferId set to the transfer id and Transfered set to "Y".
        Assert.Equal(id, Soap.Col(Serial(s), "TransferId"))
        Assert.Equal("Y", Soap.Col(Serial(s), "Transfered"))

        Assert.Equal(id, Save("BranchTransferSave", Row("TBS_Branch_Trans_Header", BtHdr, "OpType", "Edit", "Return_Id", id, "ToBranch_Id", "4")))
        Assert.Equal("4", Stored("TBS_Branch_Trans_Header", "Return_Id", id, "ToBranch_Id"))
        ' The delete takes the serial id beside the transfer id; the check that follows looks only
        ' at Transfered, now "N".
        Assert.Null(Soap.Text("BranchTranferDelete", "Return_Id", id, "Serial_Id", s))
        Assert.Empty(Rows("TBS_Branch_Trans_Header", "Return_Id", id))
        Assert.Empty(Rows("TBS_Brach_Trans_Detail", "Return_Id", id))
        Assert.Equal("N", Soap.Col(Serial(s), "Transfered"))
    End Sub

    <Fact>
    Public Sub MaterialTransferReceiptSaveMarksItsSerialsEditKeepsTheIdAndItsDeleteReleasesThem()
        ' transfer is a transfer id that the receipt points to through Return_Id, while the
        ' receipt's own id is Mt_Return_Id.
        Dim s = NewSerial(), transfer = Unique().ToString()
        Dim id = Save("MaterialTransferReceiptSave", Row("TBS_Material_TransRec_Header", MtHdr, "OpType", "New", "Return_Id", transfer, "FromBranch_Id", "3"),
            Row("TBS_Material_TransRec_Detail", MtDtl, "OpType", "New", "ReceiveQty", "4", "QtyMisMatch", "N"), SerialRow(s))
        Assert.True(CInt(id) > 0, id)
        ' The header looked up by the receipt's own id still holds the transfer id it was given.
        Assert.Equal(transfer, Stored("TBS_Material_TransRec_Header", "Mt_Return_Id", id, "Return_Id"))
        Assert.Equal(4D, Num(One("TBS_Material_TransRec_Detail", "Mt_Return_Id", id), "ReceiveQty"))
        Assert.Equal(id, Soap.Col(Serial(s), "Mt_Return_Id"))

        Assert.Equal(id, Save("MaterialTransferReceiptSave", Row("TBS_Material_TransRec_Header", MtHdr, "OpType", "Edit", "Mt_Return_Id", id, "Return_Id", transfer, "Remarks", "short")))
        Assert.Equal("short", Stored("TBS_Material_TransRec_Header", "Mt_Return_Id", id, "Remarks"))
        ' The delete takes both the receipt id and the transfer id, and clears the serial's
        ' Mt_Return_Id.
        Assert.Null(Soap.Text("USP_MaterialTransRec_Delete", "Mt_Return_Id", id, "Return_Id", transfer))
        Assert.Empty(Rows("TBS_Material_TransRec_Header", "Mt_Return_Id", id))
        Assert.Empty(Rows("TBS_Material_TransRec_Detail", "Mt_Return_Id", id))
        Assert.Null(Soap.Col(Serial(s), "Mt_Return_Id"))
    End Sub

    <Fact>
    Public Sub SalesEinvoiceSaveAndUpdateStoreEachOfTheirRows()
        ' The two bill ids are consecutive and belong to no saved bill; the e-invoice rows are
        ' stored against them anyway.
        Dim b1 = Unique(), b2 = b1 + 1
        Const E = "TBL_SALES_E_Invoice_E_WAY"
        ' One call stores two rows, and it answers nothing on success.
        Assert.Null(Save("SalesEinvoicesave", Row(E, EInv, "SalesBillId", b1, "Irn", "irn-1", "Optype", "New"), Row(E, EInv, "SalesBillId", b2, "Irn", "irn-2", "Optype", "New")))
        Assert.Equal("irn-1", Stored("TBL_SALES_E_Invoice_E_WAY", "SalesBillId", b1, "Irn"))
        Assert.Equal("irn-2", Stored("TBL_SALES_E_Invoice_E_WAY", "SalesBillId", b2, "Irn"))

        ' The update sends a smaller column list; each row is matched to its stored row by
        ' SalesBillId.
        Const U = "SalesBillId AckNo AckDt Irn Optype"
        Assert.Null(Save("SalesEinvoiceUpdate", Row(E, U, "SalesBillId", b1, "AckNo", "ack-1", "Optype", "Edit"), Row(E, U, "SalesBillId", b2, "AckNo", "ack-2", "Optype", "Edit")))
        Assert.Equal("ack-1", Stored("TBL_SALES_E_Invoice_E_WAY", "SalesBillId", b1, "AckNo"))
        Assert.Equal("ack-2", Stored("TBL_SALES_E_Invoice_E_WAY", "SalesBillId", b2, "AckNo"))
    End Sub

    <Fact>
    Public Sub EInvoiceAndEwayBillResponsesWithOpTypeNewCommitAndAnswerTheBillId()
        Dim b1 = Unique(), b2 = b1 + 1
        Const E = "TBL_SALES_E_Invoice_E_WAY"
        ' With OpType "New" the response is stored and the answer is the bill id as text, not a
        ' new row id.
        Assert.Equal(b1.ToString(), Save("UpdateEInvoiceResponse", Row(E, "SalesBillId Irn AckNo AckDt Createdate CreatedBy IsManual Optype",
            "SalesBillId", b1, "Irn", "irn-m", "Createdate", "12/15/2026", "IsManual", "Y", "Optype", "New")))
        Assert.Equal("irn-m", Stored("TBL_SALES_E_Invoice_E_WAY", "SalesBillId", b1, "Irn"))

        Assert.Equal(b2.ToString(), Save("UpdateEwayBillResponse", Row(E, "SalesBillId EwbNo EwbDt EwbValidTill Createdate EwbCreatedBy EwIsManual Optype",
            "SalesBillId", b2, "EwbNo", "ewb-m", "EwbValidTill", "16/12/2026 11:59:00 PM", "Createdate", "12/15/2026", "Optype", "New")))
        Dim got = One("TBL_SALES_E_Invoice_E_WAY", "SalesBillId", b2)
        Assert.Equal("ewb-m", Soap.Col(got, "EwbNo"))
        ' EwbValidTill comes back exactly as the day-first text that was sent, time included.
        Assert.Equal("16/12/2026 11:59:00 PM", Soap.Col(got, "EwbValidTill"))
        ' An Edit response answers the bill id as well; it runs inside Soap.ClosesItsConnections,
        ' like the failing response below.
        Soap.ClosesItsConnections(Sub() Assert.Equal(b2.ToString(), Save("UpdateEwayBillResponse", Row(E, "SalesBillId EwbNo EwbDt EwbValidTill Createdate EwbCreatedBy EwIsManual Optype",
            "SalesBillId", b2, "EwbNo", "ewb-e", "Optype", "Edit"))))

        ' A response that fails answers the error and closes its connection.
        Soap.ClosesItsConnections(Sub() Assert.Contains("Conversion failed", Save("UpdateEInvoiceResponse", Row(E, "SalesBillId Irn AckNo AckDt Createdate CreatedBy IsManual Optype",
            "SalesBillId", b1, "Irn", "irn-x", "Createdate", "25/12/2026", "Optype", "New"))))
        ' The failed response left the former Irn in place, so nothing from it was written.
        Assert.Equal("irn-m", Stored("TBL_SALES_E_Invoice_E_WAY", "SalesBillId", b1, "Irn"))
    End Sub

    <Fact>
    Public Sub SalesEwaySaveAndEwaybillDetailsUpdateStoreTheirValues()
        Dim bill = Unique()
        ' This method answers the text "True" on success, not an id or nothing.
        Assert.Equal("True", Save("SalesEwaysavve", Row("TBL_SALES_E_Invoice_E_WAY", "SalesBillId EwbNo EwbDt EwbValidTill Company_Id Remarks InvType EwbCreatedBy EwayCreateDate Ewaybilltype Optype",
            "SalesBillId", bill, "EwbNo", "331000123456", "EwayCreateDate", "12/15/2026", "Optype", "New")))
        Assert.Equal("331000123456", Stored("TBL_SALES_E_Invoice_E_WAY", "SalesBillId", bill, "EwbNo"))

        ' The EwbDtls row must already exist: the update below changes it, turning VehNo from
        ' "old" to the new number.
        Rows("insert into EwbDtls (Sales_Bill_Id, VehNo) values (" & bill & ", 'old') returning Sales_Bill_Id")
        ' The bill id goes in the lngUserId parameter, and each e-way bill field is a separate
        ' text parameter, not part of an XML document.
        Soap.ClosesItsConnections(Sub() Assert.Null(Soap.Text("UpdateEwaybilldetails", "lngUserId", bill, "StrTransId", "33AAA", "StrTransName", "Speedy", "StrTransMode", "1", "StrDistance", "120",
            "StrTransDocNo", "LR9", "StrTransDocDt", "15/12/2026", "StrVehNo", "TN09Z9", "StrVehType", "R", "StrPincode", "600001", "StrDisCity", "Chennai",
            "StrDisState", "Tamil Nadu", "StrDisStateCode", "33")))
        Dim got = One("EwbDtls", "Sales_Bill_Id", bill)
        Assert.Equal("TN09Z9", Soap.Col(got, "VehNo"))
        ' Distance was sent as the text "120" and is stored as the number 120.
        Assert.Equal(120D, Num(got, "Distance"))
        ' A failing update answers the error.
        Assert.Contains("numeric", Soap.Text("UpdateEwaybilldetails", "lngUserId", bill, "StrDistance", "120 km"))
    End Sub

    <Fact>
    Public Sub EInvoiceLogSaveStoresEachLogRow()
        ' Both log rows share this URL, which carries Tag(), and the queries below pick the rows
        ' out by it.
        Dim url = "https://api.example/" & Tag()
        Const L = "ReqId RequestUrl JsonReq JsonRes EType status_code ErrorMessage SuccessMessage Company_Id RequestBy RequestDate TR_Type Trans_Id Optype"
        Assert.Null(Save("EInvoiceLogSave", Row("tbl_Log_EInv_Eway", L, "RequestUrl", url, "JsonReq", "{""Irn"":1}", "status_code", "200", "RequestDate", "12/15/2026", "Optype", "New"),
            Row("tbl_Log_EInv_Eway", L, "RequestUrl", url, "status_code", "401", "Optype", "New")))
        ' Ordered by ReqId, the codes come back as 200 then 401, the order the rows had in the
        ' document.
        Assert.Equal({"200", "401"}, Rows("select * from tbl_Log_EInv_Eway where RequestUrl = '" & url & "' order by ReqId").Select(Function(r) Soap.Col(r, "status_code")))
        ' The JSON request text is stored with its inner quotes unchanged.
        Assert.Equal("{""Irn"":1}", Soap.Col(Rows("select * from tbl_Log_EInv_Eway where RequestUrl = '" & url & "' order by ReqId")(0), "JsonReq"))
    End Sub

    <Fact>
    Public Sub SalesUpdateInPortalStoresTheStatusAndAnEditChangesIt()
        Dim bill = Unique()
        Const C = "Sales_Bill_Id Customer_Id Status Update_Date Created_Date Created_By Optype"
        ' A New row and a later Edit of the same bill both answer "True", and the Edit replaces
        ' the status.
        Assert.Equal("True", Save("SalesUpdateInPortal", Row("TBS_SALES_PORTAL_UPLOAD", C, "Sales_Bill_Id", bill, "Customer_Id", 4, "Status", "Packed", "Optype", "New")))
        Assert.Equal("Packed", Stored("TBS_SALES_PORTAL_UPLOAD", "Sales_Bill_Id", bill, "Status"))
        Assert.Equal("True", Save("SalesUpdateInPortal", Row("TBS_SALES_PORTAL_UPLOAD", C, "Sales_Bill_Id", bill, "Customer_Id", 4, "Status", "Delivered", "Optype", "Edit")))
        Assert.Equal("Delivered", Stored("TBS_SALES_PORTAL_UPLOAD", "Sales_Bill_Id", bill, "Status"))
    End Sub

    <Fact>
    Public Sub TransHistroySaveAddsOneRecordFromRowZero()
        Dim screen = "Sales" & Tag()
        Const H = "TransId TransNo TranScreen AgainstTranScr Optype createdate createdBy companyid"
        ' Two rows go in, both with OpType "Edit", but only the first is stored: One finds a
        ' single row for the shared prefix, with TransId 77.
        Assert.Null(Save("TransHistroySave", Row("TblTransHistory", H, "TransId", 77, "TranScreen", screen & "a", "Optype", "Edit", "createdate", "12/15/2026", "createdBy", "2"),
            Row("TblTransHistory", H, "TransId", 78, "TranScreen", screen & "b", "Optype", "Edit")))
        Dim got = One("select * from TblTransHistory where TranScreen like '" & screen & "%'")
        Assert.Equal("77", Soap.Col(got, "TransId"))
        Assert.Equal("Edit", Soap.Col(got, "Optype"))
        Assert.Equal("2", Soap.Col(got, "createdBy"))
    End Sub

    <Fact>
    Public Sub FollowUpPhotoComesBackByteForByteFromImgRetrieveAndFollowUpDeleteRemovesTheCallsFollowUps()
        Dim callId = Unique()
        ' 700 bytes cycling through 0 to 255 hold every byte value at least once, so any byte the
        ' round trip lost or altered would show.
        Dim photo = Enumerable.Range(0, 700).Select(Function(i) CByte(i Mod 256)).ToArray()
        ' The photo goes as its own Photo parameter beside xmlDoc, and Soap.Doc is given the one
        ' row directly.
        Assert.Null(Soap.Text("FollowUpSave", "xmlDoc", Soap.Doc(Row("TBS_FollowUp_Detail_MST", FollowUp, "CALL_ID", callId, "STATUS_DESC", "called back", "FOLLOW_UP_TIME", "10:30", "Optype", "New")), "Photo", photo))
        Assert.Equal("called back", Stored("TBS_FollowUp_Detail_MST", "CALL_ID", callId, "STATUS_DESC"))
        ' The Img element is found by local name, ignoring case, and Single requires exactly one
        ' in the answer.
        Dim img = Soap.[Call]("ImgRetrieve", "CALL_ID", callId).Descendants().Single(Function(e) e.Name.LocalName.Equals("Img", StringComparison.OrdinalIgnoreCase))
        ' The photo comes back base64-encoded and decodes to exactly the bytes that were sent.
        Assert.Equal(photo, Convert.FromBase64String(img.Value))

        ' The parameter is named Sales_Bill_Id but carries the call id, and every follow-up with
        ' that CALL_ID is removed.
        Assert.Null(Soap.Text("FollowUpDelete", "Sales_Bill_Id", callId))
        Assert.Empty(Rows("TBS_FollowUp_Detail_MST", "CALL_ID", callId))
    End Sub

    <Fact>
    Public Sub SalesFollowUpSaveStoresTheFollowUpAndQuotationFollowUpDeleteRemovesIt()
        Dim quotation = Unique()
        Assert.Null(Soap.Text("SalesFollowUpSave", "xmlDoc", Soap.Doc(Row("TBS_Sales_FOLLOW_UP", FollowUp, "CALL_ID", quotation, "EcontactPerson", "Ravi", "Optype", "New")), "Photo", New Byte() {1, 2, 3}))
        Dim got = One("TBS_Sales_FOLLOW_UP", "CALL_ID", quotation)
        Assert.Equal("Ravi", Soap.Col(got, "EcontactPerson"))
        ' This table keeps the photo as base64 text: the bytes 1, 2, 3 read back as "AQID".
        Assert.Equal("AQID", Soap.Col(got, "Img"))
        ' The quotation id goes in the Sales_Bill_Id parameter, as with FollowUpDelete above.
        Assert.Null(Soap.Text("QUOTATIONFollowUpDelete", "Sales_Bill_Id", quotation))
        Assert.Empty(Rows("TBS_Sales_FOLLOW_UP", "CALL_ID", quotation))
    End Sub

    <Fact>
    Public Sub EnqQuotationSaveStoresDetailsUnderTheNewIdAndAnEditKeepsTheId()
        ' An enquiry quotation with two details is saved; the new QUOTATION_ID it answers is where
        ' its details are stored.
        Dim id = Save("EnqQuotationSave", Row("TBS_CRM_QUOTATION_HEADER", EqHdr, "OpType", "New", "CUSTOMER_NAME", "Acme", "QUOTATION_DATE", "12/15/2026"),
            Row("TBS_CRM_QUOTATION_DETAIL", EqDtl, "OpType", "New", "QTY", "2", "AMOUNT", "40"), Row("TBS_CRM_QUOTATION_DETAIL", EqDtl, "OpType", "New", "QTY", "3", "AMOUNT", "60"))
        Assert.True(CInt(id) > 0, id)
        Assert.Equal("Acme", Stored("TBS_CRM_QUOTATION_HEADER", "QUOTATION_ID", id, "CUSTOMER_NAME"))
        ' Ordering by AMOUNT makes the two details compare as 40 then 60.
        Assert.Equal({40D, 60D}, Rows("select AMOUNT from TBS_CRM_QUOTATION_DETAIL where QUOTATION_ID = " & id & " order by AMOUNT").Select(Function(r) Num(r, "AMOUNT")))

        ' The edit sends one detail with QTY 5, and One below shows it replaced both former
        ' details.
        Assert.Equal(id, Save("EnqQuotationSave", Row("TBS_CRM_QUOTATION_HEADER", EqHdr, "OpType", "Edit", "QUOTATION_ID", id, "CUSTOMER_NAME", "Acme Ltd"),
            Row("TBS_CRM_QUOTATION_DETAIL", EqDtl, "OpType", "Edit", "QTY", "5")))
        Assert.Equal("Acme Ltd", Stored("TBS_CRM_QUOTATION_HEADER", "QUOTATION_ID", id, "CUSTOMER_NAME"))
        Assert.Equal(5D, Num(One("TBS_CRM_QUOTATION_DETAIL", "QUOTATION_ID", id), "QTY"))
    End Sub

    ' The rules the documents rest on.

    <Fact>
    Public Sub AFailingPartRollsTheWholeSalesBillBackAndItsMessageIsTheAnswer()
        ' The remark carries Tag() and serves as both the header's Remarks and the detail's
        ' OtherDesc, so the checks can look for either row by it.
        Dim remark = "rollback " & Tag(), s = NewSerial()
        ' The e-way bill date is text of at most 50 characters: this one fails after the header and detail went in.
        Dim answer = Save("SalesBillSave", Row("TBS_SALES_BILL_HEADER", SbHdr, "OpType", "New", "Remarks", remark),
            Row("TBS_SALES_BILL_DETAIL", SbDtl, "OpType", "New", "OtherDesc", remark), Row("EwbDtls", Ewb, "OpType", "New", "TransDocDt", New String("9"c, 60)),
            SerialRow(s))
        ' Instead of an id, the save answers the database's error text about the 50-character
        ' column.
        Assert.Contains("character varying(50)", answer)
        ' The header and detail that went in before the failure are both gone, and the serial has
        ' no SaleId, so the whole save was undone.
        Assert.Empty(Rows("select * from TBS_SALES_BILL_HEADER where Remarks = '" & remark & "'"))
        Assert.Empty(Rows("select * from TBS_SALES_BILL_DETAIL where OtherDesc = '" & remark & "'"))
        Assert.Null(Soap.Col(Serial(s), "SaleId"))
    End Sub

    <Fact>
    Public Sub AFailingDetailRollsAQuotationEditBackLeavingTheFormerDetails()
        ' The quotation starts with Remarks "kept" and one detail of Quantity 3.
        Dim id = Save("QuotationSave", Row("TBS_Quotation_Header", QuoHdr, "OpType", "New", "Remarks", "kept"), Row("TBS_Quotation_Detail", QuoDtl, "OpType", "New", "Quantity", 3))
        ' The header edit clears the details, then the detail's type text is longer than its column.
        Dim answer = Save("QuotationSave", Row("TBS_Quotation_Header", QuoHdr, "OpType", "Edit", "Quotation_Id", id, "Remarks", "lost"),
            Row("TBS_Quotation_Detail", QuoDtl, "OpType", "Edit", "UOMtype", New String("x"c, 150)))
        ' The answer is the database's error text about a value too long for its column.
        Assert.Contains("too long", answer)
        ' The header edit and the clearing of the details were both undone, leaving the former
        ' Remarks and the former detail.
        Assert.Equal("kept", Stored("TBS_Quotation_Header", "Quotation_Id", id, "Remarks"))
        Assert.Equal(3D, Num(One("TBS_Quotation_Detail", "Quotation_Id", id), "Quantity"))
    End Sub
End Class
