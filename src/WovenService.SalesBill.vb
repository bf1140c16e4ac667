Imports SD = System.Data
Imports SDT = System.Data.SqlDbType
Imports Sc = System.Configuration
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Services.Protocols
Imports System.Web.Services
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Web.UI
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Security.Cryptography
Imports System.Math
Imports System.Web.UI.WebControls
Imports System.Configuration

Partial Public Class WovenService
    Inherits System.Web.Services.WebService


#Region "Bill"
    'Bill
#Region "Sales Bill"

    <WebMethod(Description:="Sales Bill Save")> _
    Public Function SalesBillSave(ByVal xmlDoc As System.Xml.XmlDocument) As String
        ' i is never assigned, so it stays 0 and the header block reads only the first row of
        ' TBS_SALES_BILL_HEADER. Any further header rows are ignored.
        Dim i As Long
        ' The bill id that every child section writes against. If the DataSet has no tables, it
        ' stays 0, the empty transaction is committed and the method returns "0".
        Dim salesbillid As Long
        Dim ReturnID As String
        Dim cnt As Integer
        Dim com As SqlClient.SqlCommand
        ' The warehouse is taken once from the header. Both serial passes then reuse it for every
        ' serial row instead of reading a per-row column.
        Dim wareHouse As Long
        Dim exgetdr = New SqlClient.SqlParameter
        Dim dsgetItems = New DataSet
        ' Every section below looks up its table in this DataSet by name. A table that is absent
        ' makes Tables(name) return Nothing, and the NullReferenceException handlers around each
        ' child section turn that into "skip this section".
        dsgetItems = cnvtToDs(xmlDoc)
        Try
            ' MakeConnect opens the class-level SqlCon, and the transaction is kept in the
            ' class-level sqlTran. Every command below is enlisted in it, so a SqlException in any
            ' section undoes the header and all child rows together.
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            ' With no tables at all, nothing is executed, but the commit still runs and
            ' salesbillid (0) is returned.
            If (dsgetItems.Tables.Count <> 0) Then
                com = New SqlClient.SqlCommand
                exgetdr = New SqlClient.SqlParameter
                With com
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    ' With CommandType.StoredProcedure, SqlClient binds parameters by name. The
                    ' order of the Add calls below therefore does not have to match the
                    ' procedure's parameter order, but each name must match exactly.
                    .CommandText = "USP_SalesBill_Header_Save"
                    .Transaction = sqlTran
                End With
                With dsgetItems.Tables("TBS_SALES_BILL_HEADER").Rows(i)
                    ' Parameters.Add(name, value) infers the SQL type from the .NET value. Val
                    ' yields a Double, so numeric fields go as float. Trim yields a String, so
                    ' text and date fields go as strings and the server converts them. Val turns
                    ' unparsable text into 0: "12abc" gives 12 and "" gives 0.
                    exgetdr = com.Parameters.Add("@Sales_Bill_No", Val(.Item("Sales_Bill_No")))
                    exgetdr = com.Parameters.Add("@Sales_Bill_Date", Trim(.Item("Sales_Bill_Date")))
                    exgetdr = com.Parameters.Add("@Company_Id", Val(.Item("Company_Id")))
                    exgetdr = com.Parameters.Add("@Customer_Id", Val(.Item("Customer_Id")))
                    exgetdr = com.Parameters.Add("@Branch_Id", Val(.Item("Branch_Id")))
                    exgetdr = com.Parameters.Add("@Bank_Id", Val(.Item("Bank_Id")))
                    exgetdr = com.Parameters.Add("@Warehouse_Id", Val(.Item("Warehouse_Id")))
                    ' Captured here so that the serial delete and serial save passes, which run
                    ' after the header block has closed, can still use the header's warehouse.
                    wareHouse = Val(.Item("Warehouse_Id"))
                    exgetdr = com.Parameters.Add("@Department", Trim(.Item("Department")))
                    exgetdr = com.Parameters.Add("@Order_Reference_No", Trim(.Item("Order_Reference_No")))
                    exgetdr = com.Parameters.Add("@Order_Reference_Date", Trim(.Item("Order_Reference_Date")))
                    ' These five totals are formatted with Gen_Roundoff_Format before sending, so
                    ' they arrive as strings. Later amounts such as OtherCharges1, ExciseAmt or
                    ' SGSTAmt go unformatted as Doubles from Val.
                    exgetdr = com.Parameters.Add("@Total_Amount", Format(Val(.Item("Total_Amount")), Gen_Roundoff_Format))
                    exgetdr = com.Parameters.Add("@Discount_Amount", Format(Val(.Item("Discount_Amount")), Gen_Roundoff_Format))
                    exgetdr = com.Parameters.Add("@VAT_Amount", Format(Val(.Item("VAT_Amount")), Gen_Roundoff_Format))
                    exgetdr = com.Parameters.Add("@CST_Amount", Format(Val(.Item("CST_Amount")), Gen_Roundoff_Format))
                    exgetdr = com.Parameters.Add("@Net_Amount", Format(Val(.Item("Net_Amount")), Gen_Roundoff_Format))
                    exgetdr = com.Parameters.Add("@Type", Trim(.Item("Type")))
                    exgetdr = com.Parameters.Add("@PayMode", Trim(.Item("PayMode")))
                    exgetdr = com.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    exgetdr = com.Parameters.Add("@CBranch_Id", Val(.Item("CBranch_Id")))
                    exgetdr = com.Parameters.Add("@Created_by", Val(.Item("Created_by")))
                    exgetdr = com.Parameters.Add("@Created_on", Trim(.Item("Created_on")))
                    exgetdr = com.Parameters.Add("@Modified_by", Val(.Item("Modified_by")))
                    exgetdr = com.Parameters.Add("@Modified_on", Trim(.Item("Modified_on")))
                    exgetdr = com.Parameters.Add("@Fiscal_Year", Trim(.Item("Fiscal_Year")))
                    exgetdr = com.Parameters.Add("@Consignee_Id", Val(.Item("Consignee_Id")))
                    exgetdr = com.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    exgetdr = com.Parameters.Add("@Order_Id", Val(.Item("Order_Id")))
                    exgetdr = com.Parameters.Add("@CurrencyId", Val(.Item("CurrencyId")))
                    exgetdr = com.Parameters.Add("@EXCHANGE_RATE", Val(.Item("EXCHANGE_RATE")))
                    exgetdr = com.Parameters.Add("@OtherCharges1", Val(.Item("OtherCharges1")))
                    exgetdr = com.Parameters.Add("@OtherCharges2", Val(.Item("OtherCharges2")))
                    exgetdr = com.Parameters.Add("@OtherCharges3", Val(.Item("OtherCharges3")))
                    exgetdr = com.Parameters.Add("@AmountinAED", Val(.Item("AmountinAED")))
                    exgetdr = com.Parameters.Add("@SalesManId", Val(.Item("SalesManId")))
                    exgetdr = com.Parameters.Add("@Commission", Val(.Item("Commission")))
                    exgetdr = com.Parameters.Add("@paymentTerms", Trim(.Item("paymentTerms")))
                    exgetdr = com.Parameters.Add("@Address1", Trim(.Item("Address1")))
                    exgetdr = com.Parameters.Add("@Address2", Trim(.Item("Address2")))
                    exgetdr = com.Parameters.Add("@PoBox", Trim(.Item("PoBox")))
                    exgetdr = com.Parameters.Add("@City", Trim(.Item("City")))
                    exgetdr = com.Parameters.Add("@Country", Trim(.Item("Country")))
                    exgetdr = com.Parameters.Add("@Phone", Trim(.Item("Phone")))
                    exgetdr = com.Parameters.Add("@Email", Trim(.Item("Email")))
                    exgetdr = com.Parameters.Add("@WalkIN", Trim(.Item("WalkIN")))
                    exgetdr = com.Parameters.Add("@DiscId", Trim(.Item("DiscId")))
                    exgetdr = com.Parameters.Add("@BillDisc", Trim(.Item("BillDisc")))
                    ' DiscId, BillDisc and CommAmt are sent as trimmed text rather than through
                    ' Val, so their conversion is left to the procedure.
                    exgetdr = com.Parameters.Add("@CommAmt", Trim(.Item("CommAmt")))

                    exgetdr = com.Parameters.Add("@InvoiceType", Trim(.Item("InvoiceType")))
                    exgetdr = com.Parameters.Add("@SalesInvoice", Trim(.Item("SalesInvoice")))

                    exgetdr = com.Parameters.Add("@ExciseAmt", Val(.Item("ExciseAmt")))
                    exgetdr = com.Parameters.Add("@ContainerNo", Trim(.Item("ContainerNo")))
                    exgetdr = com.Parameters.Add("@SealNo", Trim(.Item("SealNo")))
                    exgetdr = com.Parameters.Add("@Weight", Trim(.Item("Weight")))
                    exgetdr = com.Parameters.Add("@CountryOfOrigin", Trim(.Item("CountryOfOrigin")))

                    exgetdr = com.Parameters.Add("@StateId", Val(.Item("StateId")))
                    exgetdr = com.Parameters.Add("@PlaceofSupply", Trim(.Item("PlaceofSupply")))
                    exgetdr = com.Parameters.Add("@StateCode", Trim(.Item("StateCode")))

                    exgetdr = com.Parameters.Add("@SGSTAmt", Val(.Item("SGSTAmt")))
                    exgetdr = com.Parameters.Add("@IGSTAmt", Val(.Item("IGSTAmt")))
                    exgetdr = com.Parameters.Add("@SBHDepart", Trim(.Item("SBHDepart")))

                    exgetdr = com.Parameters.Add("@RoundOff", Trim(.Item("RoundOff")))
                    exgetdr = com.Parameters.Add("@RoundOffAmt", Val(.Item("RoundOffAmt")))
                    exgetdr = com.Parameters.Add("@RoundOffId", Val(.Item("RoundOffId")))
                    exgetdr = com.Parameters.Add("@AccLedgerId", Val(.Item("AccLedgerId")))

                    exgetdr = com.Parameters.Add("@Paydetails", Trim(.Item("Paydetails")))
                    exgetdr = com.Parameters.Add("@SCPerson", Trim(.Item("SCPerson")))
                    exgetdr = com.Parameters.Add("@SCContactNo", Trim(.Item("SCContactNo")))
                    exgetdr = com.Parameters.Add("@OrderedBy", Trim(.Item("OrderedBy")))
                    exgetdr = com.Parameters.Add("@DispatchedBy", Trim(.Item("DispatchedBy")))
                    exgetdr = com.Parameters.Add("@APPROVED", Trim(.Item("APPROVED")))
                    exgetdr = com.Parameters.Add("@ApprovedDate", Trim(.Item("ApprovedDate")))
                    exgetdr = com.Parameters.Add("@ApprovedBy", Val(.Item("ApprovedBy")))
                    exgetdr = com.Parameters.Add("@S_NatureofTrans", Trim(.Item("S_NatureofTrans")))
                    exgetdr = com.Parameters.Add("@S_Trans_Per", Val(.Item("S_Trans_Per")))
                    exgetdr = com.Parameters.Add("@IGSTApplicable", Trim(.Item("IGSTApplicable")))
                    exgetdr = com.Parameters.Add("@Round_off_status", Trim(.Item("Round_off_status")))

                    ' The id parameter is added last, then switched to InputOutput and Int32. The
                    ' incoming value is sent in, and whatever the procedure assigns can be read
                    ' back from the same parameter object after ExecuteNonQuery. Setting DbType
                    ' overrides the float type inferred from Val.
                    exgetdr = com.Parameters.Add("@Sales_Bill_Id", Val(.Item("Sales_Bill_Id")))
                    exgetdr.Direction = ParameterDirection.InputOutput
                    exgetdr.DbType = DbType.Int32
                    com.ExecuteNonQuery()
                    ' Example: a header with OpType "New" and Sales_Bill_Id 0. The procedure
                    ' writes, say, 57 into the output parameter, so salesbillid becomes 57. For
                    ' any other OpType, the incoming Sales_Bill_Id is kept and the returned value
                    ' is not read.
                    If (Trim(.Item("OpType")) = "New") Then
                        salesbillid = exgetdr.Value
                    Else
                        salesbillid = Val(.Item("Sales_Bill_Id"))
                    End If
                End With

                Try
                    ' The pattern for each child section is the same. A missing table raises
                    ' NullReferenceException, which is caught and skips the section. An empty
                    ' table is skipped by this test. Otherwise the procedure is called once per
                    ' row. Only NullReferenceException is caught here; a SqlException passes to
                    ' the outer handler and rolls back everything.
                    If (dsgetItems.Tables("TBS_SALES_BILL_DETAIL").Rows.Count <> 0) Then
                        With dsgetItems.Tables("TBS_SALES_BILL_DETAIL")
                            For cnt = 0 To .Rows.Count - 1
                                ' A new command is built for each row, so parameters from the
                                ' previous row never accumulate on it.
                                com = New SqlClient.SqlCommand
                                exgetdr = New SqlClient.SqlParameter
                                com.Connection = SqlCon
                                com.CommandText = "USP_SalesBill_Detail_Save"
                                com.CommandType = CommandType.StoredProcedure
                                com.Transaction = sqlTran

                                ' Each detail row is tied to the header id worked out above, never
                                ' to an id column in the row itself.
                                exgetdr = com.Parameters.Add("@Sales_Bill_Id", Val(salesbillid))
                                exgetdr = com.Parameters.Add("@Product_Details_Id", Val(.Rows(cnt).Item("Product_Details_Id")))
                                exgetdr = com.Parameters.Add("@UOM_Id", Val(.Rows(cnt).Item("UOM_Id")))
                                exgetdr = com.Parameters.Add("@Purchase_Rate", Val(.Rows(cnt).Item("Purchase_Rate")))
                                ' Quantity alone among the detail quantities is sent as trimmed
                                ' text. ConQty, P_Qty, Act_Qty and BalanceQty go through Val.
                                exgetdr = com.Parameters.Add("@Quantity", Trim(.Rows(cnt).Item("Quantity")))
                                exgetdr = com.Parameters.Add("@Rate", Val(.Rows(cnt).Item("Rate")))
                                exgetdr = com.Parameters.Add("@CST_Percentage", Val(.Rows(cnt).Item("CST_Percentage")))
                                exgetdr = com.Parameters.Add("@VAT_Percentage", Val(.Rows(cnt).Item("VAT_Percentage")))
                                exgetdr = com.Parameters.Add("@Discount_Percentage", Val(.Rows(cnt).Item("Discount_Percentage")))
                                exgetdr = com.Parameters.Add("@Amount", Val(.Rows(cnt).Item("Amount")))
                                exgetdr = com.Parameters.Add("@Delivery_Chellan_Detail_Id", Val(.Rows(cnt).Item("Delivery_Chellan_Detail_Id")))
                                exgetdr = com.Parameters.Add("@RefDC_No", Trim(.Rows(cnt).Item("RefDC_No")))
                                exgetdr = com.Parameters.Add("@Delivery_Chellan_Id", Val(.Rows(cnt).Item("Delivery_Chellan_Id")))
                                exgetdr = com.Parameters.Add("@OtherDesc", Trim(.Rows(cnt).Item("OtherDesc")))
                                exgetdr = com.Parameters.Add("@Order_Id", Val(.Rows(cnt).Item("Order_Id")))
                                exgetdr = com.Parameters.Add("@TaxId", Val(.Rows(cnt).Item("TaxId")))
                                exgetdr = com.Parameters.Add("@RateinAED", Val(.Rows(cnt).Item("RateinAED")))
                                exgetdr = com.Parameters.Add("@ConQty", Val(.Rows(cnt).Item("ConQty")))
                                exgetdr = com.Parameters.Add("@ProcRate", Val(.Rows(cnt).Item("ProcRate")))
                                exgetdr = com.Parameters.Add("@ProcRateinAED", Val(.Rows(cnt).Item("ProcRateinAED")))
                                exgetdr = com.Parameters.Add("@P_Rate", Val(.Rows(cnt).Item("P_Rate")))
                                exgetdr = com.Parameters.Add("@P_Qty", Val(.Rows(cnt).Item("P_Qty")))
                                ' The parameter name @Pri_UomId differs from the source column
                                ' PriUOM_Id. Renaming either side must keep this mapping.
                                exgetdr = com.Parameters.Add("@Pri_UomId", Val(.Rows(cnt).Item("PriUOM_Id")))
                                exgetdr = com.Parameters.Add("@Act_UOM", Val(.Rows(cnt).Item("Act_UOM")))
                                exgetdr = com.Parameters.Add("@Act_Rate", Val(.Rows(cnt).Item("Act_Rate")))
                                exgetdr = com.Parameters.Add("@Act_Qty", Val(.Rows(cnt).Item("Act_Qty")))
                                exgetdr = com.Parameters.Add("@Act_PurchaseRate", Val(.Rows(cnt).Item("Act_PurchaseRate")))
                                exgetdr = com.Parameters.Add("@DiscAmt", Val(.Rows(cnt).Item("DiscAmt")))


                                exgetdr = com.Parameters.Add("@ExciseId", Val(.Rows(cnt).Item("ExciseId")))
                                exgetdr = com.Parameters.Add("@ExcisePer", Val(.Rows(cnt).Item("ExcisePer")))

                                exgetdr = com.Parameters.Add("@PIId", Val(.Rows(cnt).Item("PIId")))
                                exgetdr = com.Parameters.Add("@PI_Detail_Id", Val(.Rows(cnt).Item("PI_Detail_Id")))

                                ' Each detail row carries its own OpType, which is independent of
                                ' the header's OpType and is passed straight to the procedure.
                                exgetdr = com.Parameters.Add("@OpType", Trim(.Rows(cnt).Item("OpType")))

                                exgetdr = com.Parameters.Add("@GSTPer", Val(.Rows(cnt).Item("GSTPer")))

                                exgetdr = com.Parameters.Add("@SGSTId", Val(.Rows(cnt).Item("SGSTId")))
                                exgetdr = com.Parameters.Add("@SGSTPer", Val(.Rows(cnt).Item("SGSTPer")))

                                exgetdr = com.Parameters.Add("@IGSTId", Val(.Rows(cnt).Item("IGSTId")))
                                exgetdr = com.Parameters.Add("@IGSTPer", Val(.Rows(cnt).Item("IGSTPer")))

                                exgetdr = com.Parameters.Add("@BalanceQty", Val(.Rows(cnt).Item("BalanceQty")))
                                exgetdr = com.Parameters.Add("@PHSNCode", Trim(.Rows(cnt).Item("PHSNCode")))
                                exgetdr = com.Parameters.Add("@NetRate", Val(.Rows(cnt).Item("NetRate")))

                                exgetdr = com.Parameters.Add("@SO_Dtl_Id", Val(.Rows(cnt).Item("SO_Dtl_Id")))
                                exgetdr = com.Parameters.Add("@MRP_Rate", Val(.Rows(cnt).Item("MRP_Rate")))

                                com.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As System.NullReferenceException
                End Try

                Try
                    ' Other charges: one call per row, sending the header id, a ledger id and an
                    ' amount.
                    If (dsgetItems.Tables("TBS_SALES_BILL_DETAIL_OtherCharges").Rows.Count <> 0) Then
                        With dsgetItems.Tables("TBS_SALES_BILL_DETAIL_OtherCharges")
                            For cnt = 0 To .Rows.Count - 1
                                com = New SqlClient.SqlCommand
                                exgetdr = New SqlClient.SqlParameter
                                com.Connection = SqlCon
                                com.CommandText = "USP_SalesBill_Other_Save"
                                com.CommandType = CommandType.StoredProcedure
                                com.Transaction = sqlTran

                                exgetdr = com.Parameters.Add("@Sales_Bill_Id", Val(salesbillid))
                                exgetdr = com.Parameters.Add("@LedgerId", Val(.Rows(cnt).Item("LedgerId")))
                                exgetdr = com.Parameters.Add("@Amount", Val(.Rows(cnt).Item("Amount")))
                                exgetdr = com.Parameters.Add("@OpType", Trim(.Rows(cnt).Item("OpType")))
                                com.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As System.NullReferenceException

                End Try

                Try
                    ' Tax lines: one call per row, sending the tax id, percentage, type and amount
                    ' against the header id.
                    If (dsgetItems.Tables("TBS_SALES_BILL_DETAIL_Taxes").Rows.Count <> 0) Then
                        With dsgetItems.Tables("TBS_SALES_BILL_DETAIL_Taxes")
                            For cnt = 0 To .Rows.Count - 1
                                com = New SqlClient.SqlCommand
                                exgetdr = New SqlClient.SqlParameter
                                com.Connection = SqlCon
                                com.CommandText = "USP_SalesBill_Taxes_Save"
                                com.CommandType = CommandType.StoredProcedure
                                com.Transaction = sqlTran

                                exgetdr = com.Parameters.Add("@Sales_Bill_Id", Val(salesbillid))
                                exgetdr = com.Parameters.Add("@S_TaxId", Val(.Rows(cnt).Item("S_TaxId")))
                                exgetdr = com.Parameters.Add("@S_TaxPer", Val(.Rows(cnt).Item("S_TaxPer")))
                                exgetdr = com.Parameters.Add("@TaxType", Trim(.Rows(cnt).Item("TaxType")))
                                exgetdr = com.Parameters.Add("@Amount", Val(.Rows(cnt).Item("Amount")))
                                exgetdr = com.Parameters.Add("@OpType", Trim(.Rows(cnt).Item("OpType")))
                                com.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As System.NullReferenceException

                End Try

                Try
                    ' E-way bill transport rows: one call per row of EwbDtls against the header
                    ' id. Most fields are text, while Distance and SubType go through Val.
                    If (dsgetItems.Tables("EwbDtls").Rows.Count <> 0) Then
                        With dsgetItems.Tables("EwbDtls")
                            For cnt = 0 To .Rows.Count - 1
                                com = New SqlClient.SqlCommand
                                exgetdr = New SqlClient.SqlParameter
                                com.Connection = SqlCon
                                com.CommandText = "USP_SalesBill_EWaybill_DEtails"
                                com.CommandType = CommandType.StoredProcedure
                                com.Transaction = sqlTran

                                exgetdr = com.Parameters.Add("@Sales_Bill_Id", Val(salesbillid))
                                exgetdr = com.Parameters.Add("@TransId", Trim(.Rows(cnt).Item("TransId")))
                                exgetdr = com.Parameters.Add("@TransName", Trim(.Rows(cnt).Item("TransName")))
                                exgetdr = com.Parameters.Add("@TransMode", Trim(.Rows(cnt).Item("TransMode")))
                                exgetdr = com.Parameters.Add("@Distance", Val(.Rows(cnt).Item("Distance")))
                                exgetdr = com.Parameters.Add("@TransDocNo", Trim(.Rows(cnt).Item("TransDocNo")))
                                exgetdr = com.Parameters.Add("@TransDocDt", Trim(.Rows(cnt).Item("TransDocDt")))
                                exgetdr = com.Parameters.Add("@VehNo", Trim(.Rows(cnt).Item("VehNo")))
                                exgetdr = com.Parameters.Add("@VehType", Trim(.Rows(cnt).Item("VehType")))
                                exgetdr = com.Parameters.Add("@SupplyType", Trim(.Rows(cnt).Item("SupplyType")))
                                exgetdr = com.Parameters.Add("@SubType", Val(.Rows(cnt).Item("SubType")))
                                exgetdr = com.Parameters.Add("@PinCode", Trim(.Rows(cnt).Item("PinCode")))
                                exgetdr = com.Parameters.Add("@DisCityName", Trim(.Rows(cnt).Item("DisCityName")))
                                exgetdr = com.Parameters.Add("@DisStateName", Trim(.Rows(cnt).Item("DisStateName")))
                                exgetdr = com.Parameters.Add("@DisStateCode", Trim(.Rows(cnt).Item("DisStateCode")))
                                exgetdr = com.Parameters.Add("@Active", Trim(.Rows(cnt).Item("Active")))
                                exgetdr = com.Parameters.Add("@OpType", Trim(.Rows(cnt).Item("OpType")))
                                com.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As System.NullReferenceException

                End Try


                Try
                    ' The serial delete pass always runs before the serial save pass, whatever the
                    ' header OpType is. For a Delete header it is the only serial work done.
                    If (dsgetItems.Tables("Tbl_serial_delete").Rows.Count <> 0) Then
                        With dsgetItems.Tables("Tbl_serial_delete")
                            For cnt = 0 To .Rows.Count - 1
                                com = New SqlClient.SqlCommand
                                exgetdr = New SqlClient.SqlParameter
                                com.Connection = SqlCon
                                com.CommandText = "USP_SALE_SERIAL_DELETE"
                                com.CommandType = CommandType.StoredProcedure
                                com.Transaction = sqlTran

                                exgetdr = com.Parameters.Add("@SerialId", Val(.Rows(cnt).Item("SerialId")))
                                exgetdr = com.Parameters.Add("@ProductId", Val(.Rows(cnt).Item("ProductId")))
                                exgetdr = com.Parameters.Add("@BranchId", Val(.Rows(cnt).Item("BranchId")))
                                ' The warehouse comes from the header captured earlier, not from
                                ' the serial row.
                                exgetdr = com.Parameters.Add("@WareHouse_Id", Val(wareHouse))
                                exgetdr = com.Parameters.Add("@DCId", Val(.Rows(cnt).Item("DCId")))
                                com.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As System.NullReferenceException

                End Try

                ' This reads OpType from row 0 directly, which is the same row the header block
                ' used because i is 0. When the header is "Delete", the serial save pass is
                ' skipped.
                If dsgetItems.Tables("TBS_SALES_BILL_HEADER").Rows(0).Item("OpType") <> "Delete" Then

                    Try
                        If (dsgetItems.Tables("TblSerialNoHdr").Rows.Count <> 0) Then
                            With dsgetItems.Tables("TblSerialNoHdr")
                                For cnt = 0 To .Rows.Count - 1
                                    com = New SqlClient.SqlCommand
                                    exgetdr = New SqlClient.SqlParameter
                                    com.Connection = SqlCon
                                    com.CommandText = "Usp_Serial_Sale_save"
                                    com.CommandType = CommandType.StoredProcedure
                                    com.Transaction = sqlTran

                                    ' The procedure names the bill id parameter @SaleId rather
                                    ' than @Sales_Bill_Id.
                                    exgetdr = com.Parameters.Add("@SaleId", Val(salesbillid))
                                    exgetdr = com.Parameters.Add("@DCId", Val(.Rows(cnt).Item("DCId")))
                                    exgetdr = com.Parameters.Add("@SerialId", Val(.Rows(cnt).Item("SerialId")))
                                    exgetdr = com.Parameters.Add("@ProductId", Val(.Rows(cnt).Item("ProductId")))
                                    exgetdr = com.Parameters.Add("@BranchId", Val(.Rows(cnt).Item("BranchId")))
                                    exgetdr = com.Parameters.Add("@WareHouse_Id", Val(wareHouse))
                                    exgetdr = com.Parameters.Add("@SerialSalesDate", Trim(.Rows(cnt).Item("SerialSalesDate")))
                                    exgetdr = com.Parameters.Add("@SalesExpDate", Trim(.Rows(cnt).Item("SalesExpDate")))
                                    ' SalesRaised is always sent as "Y" for serials saved through
                                    ' this method.
                                    exgetdr = com.Parameters.Add("@SalesRaised", "Y")
                                    com.ExecuteNonQuery()
                                Next
                            End With
                        End If
                    Catch ex As System.NullReferenceException

                    End Try

                End If

            End If
            ' The commit is reached only if every section either completed or was skipped.
            sqlTran.Commit()
            ' The Long is converted implicitly to the String result: 57 becomes "57".
            ReturnID = salesbillid
        Catch ex As SqlClient.SqlException
            ' This handler catches only SqlException. On rollback the caller receives the message
            ' text in place of an id, so it has to tell a numeric result from an error string.
            ' Other exception types, such as a missing header table, leave the method after
            ' Finally runs.
            sqlTran.Rollback()
            ReturnID = ex.Message
        Finally
            ' This runs on success and on failure. sqlTran is reset to Nothing so that the next
            ' call on this instance starts with no transaction, and DisposeConnect releases the
            ' shared connection.
            com = Nothing
            exgetdr = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
        Return ReturnID
    End Function

#End Region

#End Region

End Class
