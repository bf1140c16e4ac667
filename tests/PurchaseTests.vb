Imports Xunit

' Jobs D1 to D8: purchase order, purchase receipt (GRN) with serial numbers, supplier return delete,
' bill payment, debit note, payment receipt, credit note, payment collection slip.
Public Class PurchaseTests
    ''' <summary>
    ''' Drives the purchase and receipt service methods with one pattern: a header row plus detail
    ''' rows go as one document through Soap.Doc and Soap.Text, then direct table reads check the
    ''' stored values. Saves answer the header id, an Edit with that id answers it again, and a
    ''' Delete answers Nothing with header and details gone. Stamp holds the creation, modification
    ''' and fiscal-year pairs that Cells appends to each header. The base constants carry
    ''' three-decimal amounts so the tests can check rounding to two decimals, and several tests
    ''' check that a failing row leaves nothing of the document behind.
    ''' </summary>
    Private Const Stamp = "Created_by=1|Created_on=01/05/2026|Modified_by=0|Modified_on=|Fiscal_Year=2026"

    ''' <summary>
    ''' Net_Amount 100.456 is stored as 100.46, two decimals with the third digit rounding up.
    ''' </summary>
    Private Const PoHeader = "PO_No=11|PO_Date=01/05/2026|Company_Id=1|Supplier_Id=4|Total_Amount=100.456|Discount_Amount=0|" &
        "VAT_Amount=0|CST_Amount=0|Net_Amount=100.456|Branch_Id=1|CurrencyId=1|AmountinAED=0|Remarks2=|Remarks3=|Remarks4=|" &
        "PaymentTerms=30 days|DeliveryDate=01/20/2026|ExciseAmt=0|ShipTo=1|PoType=L|StateId=1|PlaceofSupply=TN|StateCode=33|" &
        "SGSTAmt=0|IGSTAmt=0|RoundOff=N|RoundOffAmt=0|Round_off_status=N|APPROVED=N|ApprovedDate=|ApprovedBy=0|PO_Id=0|OpType=New"
    ''' <summary>
    ''' Rate 25.114 is stored as 25.11, the third digit rounding down.
    ''' </summary>
    Private Const PoDetail = "Product_Details_Id=3|UOM_Id=1|Order_Quantity=4|Rate=25.114|CST_Percentage=0|TaxId=0|VAT_Percentage=0|" &
        "Discount_Percentage=0|RateinAED=0|UOMtype=P|DiscAmt=0|ExciseId=0|ExcisePer=0|OtherDesc=|GSTPer=18|SGSTId=1|SGSTPer=9|" &
        "IGSTId=0|IGSTPer=0|OpType=New"

    ''' <summary>
    ''' Net_Amount 50.555 reads back as 50.56, so a final 5 rounds up; Warehouse_Id 2, Branch_Id 1
    ''' and Company_Id 1 reappear on the receipt's serial rows.
    ''' </summary>
    Private Const GrnHeader = "PO_Receipt_No=21|PO_Receipt_Date=01/06/2026|DC_No=DC7|DC_Date=01/06/2026|Company_Id=1|Warehouse_Id=2|" &
        "Supplier_Id=4|Total_Amount=50|Discount_Amount=0|VAT_Amount=0|CST_Amount=0|Net_Amount=50.555|Branch_Id=1|CURRENCY_ID=1|" &
        "EXCHANGE_RATE=1|GRNType=P|Total_Amount_AED=0|Discount_Amount_AED=0|VAT_Amount_AED=0|Net_Amount_AED=0|PoType=L|ExciseAmt=0|" &
        "LandingCost=0|StateId=1|PlaceofSupply=TN|StateCode=33|SGSTAmt=0|IGSTAmt=0|RoundOff=N|RoundOffAmt=0|Round_off_status=N|" &
        "PO_Receipt_Id=0|OpType=New"
    ''' <summary>
    ''' Receipt line for product 3 with 2 of 4 ordered received; the edits change Received_Quantity
    ''' to check the line is updated.
    ''' </summary>
    Private Const GrnDetail = "Product_Details_Id=3|UOM_Id=1|Purchase_Rate=25|Order_Quantity=4|Received_Quantity=2|Amount=50|TaxId=0|" &
        "CST_Percentage=0|VAT_Percentage=0|Discount_Percentage=0|PO_Detail_Id=0|ActualRate=25|RateinAED=0|S_Rate=0|S_Rec_Qty=0|" &
        "Snd_UOM=0|ConQty=1|PriSalesRate=30|SecSalesRate=0|Act_Qty=2|Act_Rate=25|Act_UOM=1|Act_SalesRate=30|OtherDesc=|DiscAmt=0|" &
        "ExciseId=0|ExcisePer=0|GSTPer=0|SGSTId=0|SGSTPer=0|IGSTId=0|IGSTPer=0|PurId=0|pur_dtl_id=0|Billed=N|OpType=New"
    ''' <summary>
    ''' Serial row without SerialNo, GRNId, warehouse, branch, company or type; tests add the
    ''' number, and the save fills in the rest from the receipt.
    ''' </summary>
    Private Const Serial = "SerialId=0|ProductId=3|SerialDate=01/06/2026|ExpiryDate=01/06/2028"

    Private Const BillHeader = "Bill_Payment_No=31|Bill_Payment_Date=01/07/2026|Company_Id=1|Supplier_Id=4|Mode_Of_Payment=Cheque|" &
        "Bill_Payment_Amount=75|Mode_Of_Payment_No=000123|Mode_Of_Payment_Date=01/07/2026|Bank_Name=City Bank|Branch_Id=1|BankId=2|" &
        "AgainstBill=Y|PDC=N|PdcDate=|PaymentReq_Id=0|PaymentReqDate=|Paymode=B|Bill_Payment_Id=0|OpType=New"
    Private Const BillDetail = "Ledger_id=4|PO_Receipt_Id=9|JVDtlId=0|Bill_Amount_Paid=75|Particulars=GRN 21|BillType=P|OpenDtlId=0|" &
        "RefBillNo=B-21|RefBillDate=01/06/2026|VoucherDtlId=0|VoucherType=GRN|AmtType=Cr|OpType=New"

    ''' <summary>
    ''' Debit-note header sent with Approve N; the edit test turns it to Y.
    ''' </summary>
    Private Const DebitHeader = "Debit_Note_No=41|Debit_Note_Date=01/08/2026|Company_Id=1|Supplier_Id=4|Branch_Id=1|Approve=N|" &
        "ApproveDate=|Approve_By=0|Debit_Note_Id=0|OpType=New"
    Private Const ReceiptHeader = "Payment_Receipt_No=51|Payment_Receipt_Date=01/09/2026|Company_Id=1|Customer_Id=6|Mode_Of_Payment=Cash|" &
        "Payment_Receipt_Amount=120|Mode_Of_Payment_No=|Mode_Of_Payment_Date=|Bank_Name=|Deposit_Bank_Id=0|Type=R|Branch_Id=1|" &
        "AgainstBill=1|Paymode=C|Pdc=N|PdcDate=|Payment_Receipt_Id=0|OpType=New"
    ''' <summary>
    ''' Receipt line against sales bill 8; the failing-detail theory replaces RefBillDate with text
    ''' that is not a date.
    ''' </summary>
    Private Const ReceiptDetail = "LedgerId=6|BillType=S|Sales_Bill_Id=8|JVdtlId=0|Bill_Amount_Paid=120|Particulars=Bill 8|OpenDtlId=0|" &
        "RefBillNo=S-8|RefBillDate=01/02/2026|VoucherDtlId=0|VoucherType=SB|AmtType=Dr|OpType=New"
    ''' <summary>
    ''' Credit-note header for customer 6; its detail rows are written inline in the test with their
    ''' amounts.
    ''' </summary>
    Private Const CreditHeader = "Credit_Note_No=61|Credit_Note_Date=01/10/2026|Company_Id=1|Customer_Id=6|Type=C|Approve=N|" &
        "ApprovedBy=0|ApprovedDate=|Branch_Id=1|Credit_Note_Id=0|OpType=New"

    ''' <summary>
    ''' Checks POSave rounding on header and line, an Edit that keeps the id and replaces the
    ''' quantity, and PODelete removing the rows of both tables.
    ''' </summary>
    <Fact>
    Public Sub PurchaseOrderSavesRoundedAmountsEditsKeepingItsIdAndDeletes()
        Dim t = Tag()
        ' Cells joins the header, the Stamp pairs and the tagged Remarks; the tag later identifies
        ' the edited header.
        Dim id = Soap.Text("POSave", "xmlDoc", Soap.Doc("TBS_PO_Header", Cells(PoHeader, Stamp, "Remarks=" & t),
            "TBS_PO_Detail", Cells(PoDetail)))
        Assert.True(CInt(id) > 0, id)
        Dim head = Row("select * from TBS_PO_Header where PO_Id = " & id)
        Assert.Equal(t, Soap.Col(head, "Remarks"))
        Assert.Equal(100.46D, Num(head, "Net_Amount"))
        Assert.Equal(25.11D, Num(Row("select * from TBS_PO_Detail where PO_Id = " & id), "Rate"))

        ' The edit resends the header with PO_Id and OpType Edit and a line with quantity 6; the
        ' line found by PO_Id then reads 6.
        Assert.Equal(id, Soap.Text("POSave", "xmlDoc", Soap.Doc("TBS_PO_Header", Cells(PoHeader, Stamp,
            "Remarks=edited " & t & "|PO_Id=" & id & "|OpType=Edit|Modified_by=2|Modified_on=01/06/2026"),
            "TBS_PO_Detail", Cells(PoDetail, "Order_Quantity=6|OpType=Edit"))))
        Assert.Equal("edited " & t, Soap.Col(Row("select * from TBS_PO_Header where PO_Id = " & id), "Remarks"))
        Assert.Equal(6D, Num(Row("select * from TBS_PO_Detail where PO_Id = " & id), "Order_Quantity"))

        ' PODelete answers Nothing and takes the id as a plain parameter.
        Assert.Null(Soap.Text("PODelete", "PO_Id", id))
        Assert.Empty(Soap.Query("select PO_Id from TBS_PO_Header where PO_Id = " & id))
        Assert.Empty(Soap.Query("select PO_Id from TBS_PO_Detail where PO_Id = " & id))
    End Sub

    <Fact>
    Public Sub PurchaseReceiptStoresSerialsKeepsTheListedOnEditAndDeleteRemovesAll()
        Dim t = Tag()
        ' Receipt with one line and serials A and B; DeleteNos is empty, as no serial exists yet
        ' to keep.
        Dim id = Soap.Text("POReceiptSave", "xmlDoc", Soap.Doc("TBS_PURCHASE_RECEIPT_HEADER", Cells(GrnHeader, Stamp, "Remarks=" & t),
            "TBS_PURCHASE_RECEIPT_DETAIL", Cells(GrnDetail),
            "TblSerialNoHdr", Cells(Serial, "SerialNo=A" & t), "TblSerialNoHdr", Cells(Serial, "SerialNo=B" & t)), "DeleteNos", "")
        Assert.True(CInt(id) > 0, id)
        Assert.Equal(50.56D, Num(Row("select * from TBS_PURCHASE_RECEIPT_HEADER where PO_Receipt_Id = " & id), "Net_Amount"))
        Assert.Equal(2D, Num(Row("select * from TBS_PURCHASE_RECEIPT_DETAIL where PO_Receipt_Id = " & id), "Received_Quantity"))
        Dim serials = Soap.Query("select * from TblSerialNoHdr where GRNId = " & id & " order by SerialNo")
        Assert.Equal({"A" & t, "B" & t}, serials.Select(Function(s) Soap.Col(s, "SerialNo")))
        ' Each serial gets WareHouseId 2 from the header's Warehouse_Id, BranchId 1, CompanyId 1
        ' and type G, none of which the serial rows carried.
        Assert.All(serials, Sub(s) Assert.Equal({"2", "1", "1", "G"}, {Soap.Col(s, "WareHouseId"), Soap.Col(s, "BranchId"), Soap.Col(s, "CompanyId"), Soap.Col(s, "Type")}))
        ' Ordered by SerialNo, row 0 is serial A, whose id the edit below keeps.
        Dim keep = Soap.Col(serials(0), "SerialId")

        ' The edit keeps serial A (listed in DeleteNos, renamed), drops B and adds C.
        Assert.Equal(id, Soap.Text("POReceiptSave", "xmlDoc", Soap.Doc("TBS_PURCHASE_RECEIPT_HEADER",
            Cells(GrnHeader, Stamp, "Remarks=edited " & t & "|PO_Receipt_Id=" & id & "|OpType=Edit"),
            "TBS_PURCHASE_RECEIPT_DETAIL", Cells(GrnDetail, "Received_Quantity=3|OpType=Edit"),
            "TblSerialNoHdr", Cells(Serial, "SerialId=" & keep & "|SerialNo=A2" & t),
            "TblSerialNoHdr", Cells(Serial, "SerialNo=C" & t)), "DeleteNos", keep))
        Assert.Equal("edited " & t, Soap.Col(Row("select * from TBS_PURCHASE_RECEIPT_HEADER where PO_Receipt_Id = " & id), "Remarks"))
        Assert.Equal(3D, Num(Row("select * from TBS_PURCHASE_RECEIPT_DETAIL where PO_Receipt_Id = " & id), "Received_Quantity"))
        serials = Soap.Query("select * from TblSerialNoHdr where GRNId = " & id & " order by SerialNo")
        Assert.Equal({"A2" & t, "C" & t}, serials.Select(Function(s) Soap.Col(s, "SerialNo")))
        ' A2 still has A's SerialId, so it was updated in place, not deleted and re-added.
        Assert.Equal(keep, Soap.Col(serials(0), "SerialId"))

        ' DeleteNos with a trailing comma: its empty entry is 0, as SQL Server converts it; A2 stays, C goes.
        Assert.Equal(id, Soap.Text("POReceiptSave", "xmlDoc", Soap.Doc("TBS_PURCHASE_RECEIPT_HEADER",
            Cells(GrnHeader, Stamp, "Remarks=again " & t & "|PO_Receipt_Id=" & id & "|OpType=Edit")), "DeleteNos", keep & ","))
        Assert.Equal("again " & t, Soap.Col(Row("select * from TBS_PURCHASE_RECEIPT_HEADER where PO_Receipt_Id = " & id), "Remarks"))
        ' Only the listed id remains: C, absent from DeleteNos, is removed although the edit sent
        ' no serial rows.
        Assert.Equal({keep}, Soap.Query("select * from TblSerialNoHdr where GRNId = " & id).Select(Function(s) Soap.Col(s, "SerialId")))

        Assert.Null(Soap.Text("POReceiptDelete", "PO_Receipt_Id", id))
        Assert.Empty(Soap.Query("select PO_Receipt_Id from TBS_PURCHASE_RECEIPT_HEADER where PO_Receipt_Id = " & id))
        Assert.Empty(Soap.Query("select PO_Receipt_Id from TBS_PURCHASE_RECEIPT_DETAIL where PO_Receipt_Id = " & id))
        Assert.Empty(Soap.Query("select SerialId from TblSerialNoHdr where GRNId = " & id))
    End Sub

    <Fact>
    Public Sub PurchaseReceiptEditWhoseSerialDeleteFailsAnswersTheErrorAndStoresNothing()
        Dim t = Tag()
        ' A receipt with one serial A, whose id then heads the unreadable DeleteNos.
        Dim id = Soap.Text("POReceiptSave", "xmlDoc", Soap.Doc("TBS_PURCHASE_RECEIPT_HEADER", Cells(GrnHeader, Stamp, "Remarks=" & t),
            "TBS_PURCHASE_RECEIPT_DETAIL", Cells(GrnDetail), "TblSerialNoHdr", Cells(Serial, "SerialNo=A" & t)), "DeleteNos", "")
        Dim keep = Soap.Col(Row("select * from TblSerialNoHdr where GRNId = " & id), "SerialId")

        ' A DeleteNos that the DELETE of the serials can't read fails the edit: the error is the answer, the receipt stays as it was.
        Assert.Contains("'x' to data type int", Soap.Text("POReceiptSave", "xmlDoc", Soap.Doc("TBS_PURCHASE_RECEIPT_HEADER",
            Cells(GrnHeader, Stamp, "Remarks=edited " & t & "|PO_Receipt_Id=" & id & "|OpType=Edit"),
            "TBS_PURCHASE_RECEIPT_DETAIL", Cells(GrnDetail, "Received_Quantity=3|OpType=Edit"),
            "TblSerialNoHdr", Cells(Serial, "SerialNo=C" & t)), "DeleteNos", keep & ",x"))
        ' After the failed edit, the header remark, line quantity and serial list are all as first
        ' saved.
        Assert.Equal(t, Soap.Col(Row("select * from TBS_PURCHASE_RECEIPT_HEADER where PO_Receipt_Id = " & id), "Remarks"))
        Assert.Equal(2D, Num(Row("select * from TBS_PURCHASE_RECEIPT_DETAIL where PO_Receipt_Id = " & id), "Received_Quantity"))
        Assert.Equal({"A" & t}, Soap.Query("select * from TblSerialNoHdr where GRNId = " & id & " order by SerialNo").Select(Function(s) Soap.Col(s, "SerialNo")))
    End Sub

    <Fact>
    Public Sub SupplierReturnDeleteReleasesTheListedSerialsAndRemovesTheReturn()
        Dim t = Tag()
        ' A receipt with two serials and no lines, to which a return is then attached.
        Dim grn = Soap.Text("POReceiptSave", "xmlDoc", Soap.Doc("TBS_PURCHASE_RECEIPT_HEADER", Cells(GrnHeader, Stamp, "Remarks=" & t),
            "TblSerialNoHdr", Cells(Serial, "SerialNo=A" & t), "TblSerialNoHdr", Cells(Serial, "SerialNo=B" & t)), "DeleteNos", "")
        ' The return header is inserted directly, linked to the receipt through PurId.
        Dim ret = Soap.Col(Row("insert into TBS_Suppiler_Return_Header (PurId) values (" & grn & ") returning Return_Id"), "Return_Id")
        ' ExecuteNonQuery answers the number of rows changed, 2 for serials A and B, which now
        ' point at the return.
        Assert.Equal("2", Soap.Text("ExecuteNonQuery", "Query", "update TblSerialNoHdr set SupReturn_Id = " & ret & " where GRNId = " & grn))
        Dim ids = Soap.Query("select SerialId from TblSerialNoHdr where GRNId = " & grn & " order by SerialNo").Select(Function(s) Soap.Col(s, "SerialId")).ToList()

        ' The serial ids go as one comma-and-space list under the parameter name SerailId; the
        ' answer is Nothing.
        Assert.Null(Soap.Text("SuppilerReturnDelete", "SupReturn_Id", ret, "SerailId", ids(0) & ", " & ids(1), "GRN_Id", grn))
        Assert.Empty(Soap.Query("select Return_Id from TBS_Suppiler_Return_Header where Return_Id = " & ret))
        ' No serial of the receipt still points at a return, so the listed serials were released.
        Assert.Empty(Soap.Query("select SerialId from TblSerialNoHdr where GRNId = " & grn & " and SupReturn_Id is not null"))
    End Sub

    <Fact>
    Public Sub BillPaymentSavesEditsKeepingItsIdAndDeletes()
        Dim t = Tag()
        ' Bill payment with one line against receipt 9; CLng reads the answer as a 64-bit id.
        Dim id = Soap.Text("BillPaymentSave", "xmlDoc", Soap.Doc("TBS_Bill_Payment_Header", Cells(BillHeader, Stamp, "Remarks=" & t),
            "TBS_Bill_Payment_Detail", Cells(BillDetail)))
        Assert.True(CLng(id) > 0, id)
        Assert.Equal(75D, Num(Row("select * from TBS_Bill_Payment_Header where Bill_Payment_Id = " & id), "Bill_Payment_Amount"))
        Assert.Equal("GRN", Soap.Col(Row("select * from TBS_Bill_Payment_Detail where Bill_Payment_Id = " & id), "VoucherType"))

        ' The edit raises both the header amount and the line's paid amount to 80 and answers the
        ' same id.
        Assert.Equal(id, Soap.Text("BillPaymentSave", "xmlDoc", Soap.Doc("TBS_Bill_Payment_Header",
            Cells(BillHeader, Stamp, "Remarks=" & t & "|Bill_Payment_Amount=80|Bill_Payment_Id=" & id & "|OpType=Edit"),
            "TBS_Bill_Payment_Detail", Cells(BillDetail, "Bill_Amount_Paid=80|OpType=Edit"))))
        Assert.Equal(80D, Num(Row("select * from TBS_Bill_Payment_Header where Bill_Payment_Id = " & id), "Bill_Payment_Amount"))
        Assert.Equal(80D, Num(Row("select * from TBS_Bill_Payment_Detail where Bill_Payment_Id = " & id), "Bill_Amount_Paid"))

        Assert.Null(Soap.Text("BillPaymentDelete", "Bill_Payment_Id", id))
        Assert.Empty(Soap.Query("select Bill_Payment_Id from TBS_Bill_Payment_Header where Bill_Payment_Id = " & id))
        Assert.Empty(Soap.Query("select Bill_Payment_Id from TBS_Bill_Payment_Detail where Bill_Payment_Id = " & id))
    End Sub

    <Fact>
    Public Sub DebitNoteSavesRoundedAmountsEditsKeepingItsIdAndDeletes()
        Dim t = Tag()
        ' Debit_Note_Amount 12.345 is stored as 12.35.
        Dim id = Soap.Text("DebitNoteSave", "xmlDoc", Soap.Doc("TBS_Debit_Note_Header", Cells(DebitHeader, Stamp, "Remarks=" & t),
            "TBS_Debit_Note_Detail", Cells("PO_Receipt_Id=9|Narration=short|Debit_Note_Amount=12.345|OpType=New")))
        Assert.True(CLng(id) > 0, id)
        Assert.Equal(12.35D, Num(Row("select * from TBS_Debit_Note_Detail where Debit_Note_Id = " & id), "Debit_Note_Amount"))

        ' The edit sets Approve to Y and changes the remark; both are read back from the header.
        Assert.Equal(id, Soap.Text("DebitNoteSave", "xmlDoc", Soap.Doc("TBS_Debit_Note_Header",
            Cells(DebitHeader, Stamp, "Remarks=edited " & t & "|Approve=Y|Debit_Note_Id=" & id & "|OpType=Edit"),
            "TBS_Debit_Note_Detail", Cells("PO_Receipt_Id=9|Narration=short|Debit_Note_Amount=20|OpType=Edit"))))
        Dim head = Row("select * from TBS_Debit_Note_Header where Debit_Note_Id = " & id)
        Assert.Equal({"edited " & t, "Y"}, {Soap.Col(head, "Remarks"), Soap.Col(head, "Approve")})

        Assert.Null(Soap.Text("DebitNoteDelete", "Debit_Note_Id", id))
        Assert.Empty(Soap.Query("select Debit_Note_Id from TBS_Debit_Note_Header where Debit_Note_Id = " & id))
        Assert.Empty(Soap.Query("select Debit_Note_Id from TBS_Debit_Note_Detail where Debit_Note_Id = " & id))
    End Sub

    <Fact>
    Public Sub PaymentReceiptSavesEditsKeepingItsIdAndDeletes()
        Dim t = Tag()
        ' Receipt of 120 against sales bill 8; the line's RefBillNo is checked below.
        Dim id = Soap.Text("PaymentReceiptSave", "xmlDoc", Soap.Doc("TBS_PAYMENT_RECEIPT_HEADER", Cells(ReceiptHeader, Stamp, "Remarks=" & t),
            "TBS_PAYMENT_RECEIPT_DETAIL", Cells(ReceiptDetail)))
        Assert.True(CLng(id) > 0, id)
        Assert.Equal(120D, Num(Row("select * from TBS_PAYMENT_RECEIPT_HEADER where Payment_Receipt_Id = " & id), "Payment_Receipt_Amount"))
        Assert.Equal("S-8", Soap.Col(Row("select * from TBS_PAYMENT_RECEIPT_DETAIL where Payment_Receipt_Id = " & id), "RefBillNo"))

        ' The edit changes Mode_Of_Payment to Card and resends the line as an Edit.
        Assert.Equal(id, Soap.Text("PaymentReceiptSave", "xmlDoc", Soap.Doc("TBS_PAYMENT_RECEIPT_HEADER",
            Cells(ReceiptHeader, Stamp, "Remarks=" & t & "|Mode_Of_Payment=Card|Payment_Receipt_Id=" & id & "|OpType=Edit"),
            "TBS_PAYMENT_RECEIPT_DETAIL", Cells(ReceiptDetail, "OpType=Edit"))))
        Assert.Equal("Card", Soap.Col(Row("select * from TBS_PAYMENT_RECEIPT_HEADER where Payment_Receipt_Id = " & id), "Mode_Of_Payment"))

        Assert.Null(Soap.Text("PaymentReceiptDelete", "Payment_Receipt_Id", id))
        Assert.Empty(Soap.Query("select Payment_Receipt_Id from TBS_PAYMENT_RECEIPT_HEADER where Payment_Receipt_Id = " & id))
        Assert.Empty(Soap.Query("select Payment_Receipt_Id from TBS_PAYMENT_RECEIPT_DETAIL where Payment_Receipt_Id = " & id))
    End Sub

    <Fact>
    Public Sub CreditNoteSavesRoundedAmountsEditsKeepingItsIdAndDeletes()
        Dim t = Tag()
        ' Credit_Note_Amount 9.999 rounds up to 10.
        Dim id = Soap.Text("CreditNoteSave", "xmlDoc", Soap.Doc("TBS_CREDIT_NOTE_HEADER", Cells(CreditHeader, Stamp, "Remarks=" & t),
            "TBS_CREDIT_NOTE_DETAIL", Cells("Sales_Bill_Id=8|Narration=damaged|Credit_Note_Amount=9.999|OpType=New")))
        Assert.True(CLng(id) > 0, id)
        Assert.Equal(10D, Num(Row("select * from TBS_CREDIT_NOTE_DETAIL where Credit_Note_Id = " & id), "Credit_Note_Amount"))

        Assert.Equal(id, Soap.Text("CreditNoteSave", "xmlDoc", Soap.Doc("TBS_CREDIT_NOTE_HEADER",
            Cells(CreditHeader, Stamp, "Remarks=edited " & t & "|Credit_Note_Id=" & id & "|OpType=Edit"),
            "TBS_CREDIT_NOTE_DETAIL", Cells("Sales_Bill_Id=8|Narration=damaged|Credit_Note_Amount=4|OpType=Edit"))))
        Assert.Equal("edited " & t, Soap.Col(Row("select * from TBS_CREDIT_NOTE_HEADER where Credit_Note_Id = " & id), "Remarks"))

        Assert.Null(Soap.Text("CreditNoteDelete", "Credit_Note_Id", id))
        Assert.Empty(Soap.Query("select Credit_Note_Id from TBS_CREDIT_NOTE_HEADER where Credit_Note_Id = " & id))
        Assert.Empty(Soap.Query("select Credit_Note_Id from TBS_CREDIT_NOTE_DETAIL where Credit_Note_Id = " & id))
    End Sub

    <Fact>
    Public Sub PaymentCollectionSlipSavesAndEditsKeepingItsId()
        Dim t = Tag()
        ' Slip with PCSId 0 and OpType New; it has no detail rows.
        Const Slip = "PCSDate=01/11/2026|CompanyId=1|CustomerId=6|BranchId=1|PCSId=0|OpType=New"
        Dim id = Soap.Text("PaymentCollectionSave", "xmlDoc", Soap.Doc("TBSPaymentCollectionSlip", Cells(Slip, Stamp, "Remarks=" & t)))
        Assert.True(CInt(id) > 0, id)
        Assert.Equal("6", Soap.Col(Row("select * from TBSPaymentCollectionSlip where PCSId = " & id), "CustomerId"))

        ' The edit moves the slip to customer 7 and changes its remark under the same PCSId.
        Assert.Equal(id, Soap.Text("PaymentCollectionSave", "xmlDoc", Soap.Doc("TBSPaymentCollectionSlip",
            Cells(Slip, Stamp, "Remarks=edited " & t & "|CustomerId=7|PCSId=" & id & "|OpType=Edit"))))
        Dim slipRow = Row("select * from TBSPaymentCollectionSlip where PCSId = " & id)
        Assert.Equal({"edited " & t, "7"}, {Soap.Col(slipRow, "Remarks"), Soap.Col(slipRow, "CustomerId")})
    End Sub

    ' Rules: every detail row goes under its header's id, and an edit replaces the rows with those sent.
    <Fact>
    Public Sub DetailsAreStoredUnderTheirHeadersIdAndAnEditReplacesThem()
        Dim t = Tag()
        Dim id = Soap.Text("DebitNoteSave", "xmlDoc", Soap.Doc("TBS_Debit_Note_Header", Cells(DebitHeader, Stamp, "Remarks=" & t),
            "TBS_Debit_Note_Detail", Cells("PO_Receipt_Id=1|Narration=one|Debit_Note_Amount=1|OpType=New"),
            "TBS_Debit_Note_Detail", Cells("PO_Receipt_Id=2|Narration=two|Debit_Note_Amount=2|OpType=New")))
        ' A function, so each call re-runs the query and sees the rows as they are at that moment.
        Dim narrations = Function() Soap.Query("select Narration from TBS_Debit_Note_Detail where Debit_Note_Id = " & id & " order by Narration").Select(Function(r) Soap.Col(r, "Narration"))
        Assert.Equal({"one", "two"}, narrations())

        ' The edit's answer is not checked; only its effect on the detail rows is.
        Soap.Text("DebitNoteSave", "xmlDoc", Soap.Doc("TBS_Debit_Note_Header", Cells(DebitHeader, Stamp, "Remarks=" & t & "|Debit_Note_Id=" & id & "|OpType=Edit"),
            "TBS_Debit_Note_Detail", Cells("PO_Receipt_Id=3|Narration=three|Debit_Note_Amount=3|OpType=Edit")))
        ' Lines one and two are gone and three is the only detail, so the edit replaced the lines
        ' rather than adding to them.
        Assert.Equal({"three"}, narrations())
    End Sub

    ' Rules: a detail that the database refuses after the header went in rolls the whole document back,
    ' and the database's message is the answer.
    <Theory>
    <InlineData("PaymentReceiptSave")>
    <InlineData("POReceiptSave")>
    Public Sub AFailingDetailRollsTheDocumentBackAndAnswersTheMessage(method As String)
        Dim t = Tag()
        Dim answer As String, table As String
        ' Each case pairs a valid header with one bad row: a receipt line with an unreadable
        ' RefBillDate, or a serial number of 101 characters.
        If method = "PaymentReceiptSave" Then
            table = "TBS_PAYMENT_RECEIPT_HEADER"
            answer = Soap.Text(method, "xmlDoc", Soap.Doc(table, Cells(ReceiptHeader, Stamp, "Remarks=" & t),
                "TBS_PAYMENT_RECEIPT_DETAIL", Cells(ReceiptDetail, "RefBillDate=not a date")))
        Else
            table = "TBS_PURCHASE_RECEIPT_HEADER"
            answer = Soap.Text(method, "xmlDoc", Soap.Doc(table, Cells(GrnHeader, Stamp, "Remarks=" & t),
                "TBS_PURCHASE_RECEIPT_DETAIL", Cells(GrnDetail), "TblSerialNoHdr", Cells(Serial, "SerialNo=" & New String("x"c, 101))), "DeleteNos", "")
        End If
        ' The answer must not read as a number, so no id came back, and must not be blank, so it
        ' carries the database's text.
        Assert.False(Long.TryParse(answer, Nothing), answer)
        Assert.False(String.IsNullOrWhiteSpace(answer))
        ' The header is looked up by the tag in Remarks; finding none shows it was undone.
        Assert.Empty(Soap.Query("select * from " & table & " where Remarks = '" & t & "'"))
    End Sub
End Class
