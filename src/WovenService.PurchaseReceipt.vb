Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports CALLAVELCommon
Imports System.Data.DataTable
Imports System.Xml
Imports Newtonsoft.Json
Imports Newtonsoft.Json.JsonConvert

Partial Public Class WovenService
    Inherits System.Web.Services.WebService



#Region "Purchase Receipt Webservice for PO"

    ''' <summary>
    ''' Saves a purchase receipt header, its detail lines and its serial number headers in one
    ''' transaction. Before the serial headers are saved, it removes those of this receipt whose
    ''' SerialId is not listed in DeleteNos. It returns the receipt id or an error message.
    ''' </summary>
    <WebMethod(Description:=" Purchase Receipt Save")> _
     Public Function POReceiptSave(ByVal xmlDoc As XmlDocument, ByVal DeleteNos As String) As String
        ' Never assigned, so it stays 0 and selects the first header row.
        Dim j As Integer
        ' Receipt id resolved from the header save. It is used as @PO_Receipt_Id for detail rows,
        ' as GRNId in the serial delete and save, and as the result.
        Dim PoReceipt As Long
        Dim i As Integer
        ' The header's OpType is kept here for the serial number rows, which are saved with the
        ' header's operation rather than one of their own.
        Dim HeaderOpType As String
        Dim Comand As SqlCommand
        Dim Perameter As New SqlParameter
        ' Header values copied for the serial number save, which sends the header's warehouse,
        ' branch and company with every serial row.
        Dim Warehouseid, companyid, Branchid As Integer
        Dim POReceiptDataset As New DataSet
        POReceiptDataset = cnvtToDs(xmlDoc)

        Try
            MakeConnect()
            ' BeginTransaction runs on SqlCon straight after MakeConnect, and every command below
            ' joins the shared sqlTran.
            sqlTran = SqlCon.BeginTransaction()

            ' With no tables nothing runs, the empty transaction commits and the result is "0".
            If POReceiptDataset.Tables.Count <> 0 Then

                ' The outer With names the header table for the whole block, but the later steps
                ' address their tables by full name, so this block only sets the scope for reading
                ' the header row.
                With POReceiptDataset.Tables("TBS_PURCHASE_RECEIPT_HEADER")
                    Comand = New SqlCommand

                    Perameter = New SqlParameter


                    With Comand
                        .Connection = SqlCon
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "USP_PURCHASE_RECEIPT_HEADER_SAVE"
                        .Transaction = sqlTran
                    End With
                    With .Rows(j)
                        Perameter = Comand.Parameters.Add("@PO_Receipt_No", Val(.Item("PO_Receipt_No")))
                        Perameter = Comand.Parameters.Add("@PO_Receipt_Date", Trim(.Item("PO_Receipt_Date")))
                        Perameter = Comand.Parameters.Add("@DC_No", Trim(.Item("DC_No")))
                        Perameter = Comand.Parameters.Add("@DC_Date", Trim(.Item("DC_Date")))
                        Perameter = Comand.Parameters.Add("@Company_Id", Val(.Item("Company_Id")))
                        ' Company, warehouse and branch are copied as they are sent, so the serial
                        ' rows saved later match the header exactly.
                        companyid = Val(.Item("Company_Id"))
                        Perameter = Comand.Parameters.Add("@Warehouse_Id", Val(.Item("Warehouse_Id")))
                        Warehouseid = Val(.Item("Warehouse_Id"))
                        Perameter = Comand.Parameters.Add("@Supplier_Id", Val(.Item("Supplier_Id")))
                        Perameter = Comand.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                        Perameter = Comand.Parameters.Add("@Total_Amount", Format(Val(.Item("Total_Amount")), Gen_Roundoff_Format))
                        Perameter = Comand.Parameters.Add("@Discount_Amount", Format(Val(.Item("Discount_Amount")), Gen_Roundoff_Format))
                        Perameter = Comand.Parameters.Add("@VAT_Amount", Format(Val(.Item("VAT_Amount")), Gen_Roundoff_Format))
                        Perameter = Comand.Parameters.Add("@CST_Amount", Format(Val(.Item("CST_Amount")), Gen_Roundoff_Format))
                        Perameter = Comand.Parameters.Add("@Net_Amount", Format(Val(.Item("Net_Amount")), Gen_Roundoff_Format))
                        Perameter = Comand.Parameters.Add("@Branch_Id", Val(.Item("Branch_Id")))
                        Branchid = Val(.Item("Branch_Id"))
                        Perameter = Comand.Parameters.Add("@Created_by", Val(.Item("Created_by")))
                        Perameter = Comand.Parameters.Add("@Created_on", Trim(.Item("Created_on")))
                        Perameter = Comand.Parameters.Add("@Modified_by", Val(.Item("Modified_by")))
                        Perameter = Comand.Parameters.Add("@Modified_on", Trim(.Item("Modified_on")))
                        Perameter = Comand.Parameters.Add("@CURRENCY_ID", Val(.Item("CURRENCY_ID")))
                        Perameter = Comand.Parameters.Add("@EXCHANGE_RATE", Val(.Item("EXCHANGE_RATE")))
                        Perameter = Comand.Parameters.Add("@GRNType", Trim(.Item("GRNType")))
                        Perameter = Comand.Parameters.Add("@Total_Amount_AED", Val(.Item("Total_Amount_AED")))
                        Perameter = Comand.Parameters.Add("@Discount_Amount_AED", Val(.Item("Discount_Amount_AED")))
                        Perameter = Comand.Parameters.Add("@VAT_Amount_AED", Val(.Item("VAT_Amount_AED")))
                        Perameter = Comand.Parameters.Add("@Net_Amount_AED", Val(.Item("Net_Amount_AED")))
                        Perameter = Comand.Parameters.Add("@PoType", Trim(.Item("PoType")))
                        Perameter = Comand.Parameters.Add("@ExciseAmt", Val(.Item("ExciseAmt")))
                        Perameter = Comand.Parameters.Add("@OpType", Trim(.Item("OpType")))
                        ' Captured once from the header row; every serial row later reuses this
                        ' value.
                        HeaderOpType = Trim(.Item("OpType"))
                        Perameter = Comand.Parameters.Add("@LandingCost", Format(Val(.Item("LandingCost")), Gen_Roundoff_Format))
                        Perameter = Comand.Parameters.Add("@StateId", Val(.Item("StateId")))
                        Perameter = Comand.Parameters.Add("@PlaceofSupply", Trim(.Item("PlaceofSupply")))
                        Perameter = Comand.Parameters.Add("@StateCode", Trim(.Item("StateCode")))
                        Perameter = Comand.Parameters.Add("@SGSTAmt", Val(.Item("SGSTAmt")))
                        Perameter = Comand.Parameters.Add("@IGSTAmt", Val(.Item("IGSTAmt")))
                        Perameter = Comand.Parameters.Add("@RoundOff", Trim(.Item("RoundOff")))
                        Perameter = Comand.Parameters.Add("@RoundOffAmt", Val(.Item("RoundOffAmt")))
                        Perameter = Comand.Parameters.Add("@Round_off_status", Trim(.Item("Round_off_status")))
                        Perameter = Comand.Parameters.Add("@Fiscal_Year", Trim(.Item("Fiscal_Year")))


                        ' @PO_Receipt_Id is added last so that Perameter refers to it. It is made
                        ' an InputOutput Int32 so that the procedure can write back the new id.
                        Perameter = Comand.Parameters.Add("@PO_Receipt_Id", Val(.Item("PO_Receipt_Id")))
                        Perameter.Direction = ParameterDirection.InputOutput
                        Perameter.DbType = DbType.Int32
                        ' The procedure runs inside the row's With block, so the OpType and id
                        ' read just below come from the same header row.
                        Comand.ExecuteNonQuery()
                        ' Example: OpType "New" with 310 written back gives PoReceipt 310; any
                        ' other OpType keeps the row's PO_Receipt_Id.
                        If Trim(.Item("OpType")) = "New" Then
                            PoReceipt = Perameter.Value
                        Else
                            PoReceipt = Val(.Item("PO_Receipt_Id"))
                        End If

                    End With

                    ' A missing TBS_PURCHASE_RECEIPT_DETAIL table makes the Rows access throw a
                    ' NullReferenceException. The empty Catch ignores it, so the serial steps and
                    ' the commit still run.
                    Try
                        'Save Sub Details   
                        If POReceiptDataset.Tables("TBS_PURCHASE_RECEIPT_DETAIL").Rows.Count <> 0 Then
                            With POReceiptDataset.Tables("TBS_PURCHASE_RECEIPT_DETAIL")
                                For i = 0 To .Rows.Count - 1
                                    Comand = New SqlCommand

                                    Perameter = New SqlParameter

                                    With Comand
                                        .Connection = SqlCon
                                        .CommandText = "USP_PURCHASE_RECEIPT_DETAIL_SAVE"
                                        .CommandType = CommandType.StoredProcedure
                                        .Transaction = sqlTran
                                    End With
                                    With .Rows(i)
                                        ' Every detail line is linked to the resolved receipt id,
                                        ' and each line carries its own PO_Detail_Id.
                                        Perameter = Comand.Parameters.Add("@PO_Receipt_Id", Val(PoReceipt))
                                        Perameter = Comand.Parameters.Add("@Product_Details_Id", Val(.Item("Product_Details_Id")))
                                        Perameter = Comand.Parameters.Add("@UOM_Id", Val(.Item("UOM_Id")))
                                        Perameter = Comand.Parameters.Add("@Purchase_Rate", Val(.Item("Purchase_Rate")))
                                        Perameter = Comand.Parameters.Add("@Order_Quantity", Trim(.Item("Order_Quantity")))
                                        Perameter = Comand.Parameters.Add("@Received_Quantity", Val(.Item("Received_Quantity")))
                                        Perameter = Comand.Parameters.Add("@Amount", Val(.Item("Amount")))
                                        Perameter = Comand.Parameters.Add("@TaxId", Val(.Item("TaxId")))
                                        Perameter = Comand.Parameters.Add("@CST_Percentage", Val(.Item("CST_Percentage")))
                                        Perameter = Comand.Parameters.Add("@VAT_Percentage", Val(.Item("VAT_Percentage")))
                                        Perameter = Comand.Parameters.Add("@Discount_Percentage", Val(.Item("Discount_Percentage")))
                                        Perameter = Comand.Parameters.Add("@PO_Detail_Id", Val(.Item("PO_Detail_Id")))
                                        Perameter = Comand.Parameters.Add("@ActualRate", Val(.Item("ActualRate")))
                                        Perameter = Comand.Parameters.Add("@RateinAED", Val(.Item("RateinAED")))
                                        Perameter = Comand.Parameters.Add("@S_Rate", Val(.Item("S_Rate")))
                                        ' The parameter @S_RQty is filled from the column
                                        ' S_Rec_Qty, so the incoming XML must use that column
                                        ' name.
                                        Perameter = Comand.Parameters.Add("@S_RQty", Val(.Item("S_Rec_Qty")))
                                        Perameter = Comand.Parameters.Add("@Snd_UOM", Val(.Item("Snd_UOM")))
                                        Perameter = Comand.Parameters.Add("@ConQty", Val(.Item("ConQty")))
                                        Perameter = Comand.Parameters.Add("@PriSalesRate", Val(.Item("PriSalesRate")))
                                        Perameter = Comand.Parameters.Add("@SecSalesRate", Val(.Item("SecSalesRate")))
                                        Perameter = Comand.Parameters.Add("@Act_Qty", Val(.Item("Act_Qty")))
                                        Perameter = Comand.Parameters.Add("@Act_Rate", Val(.Item("Act_Rate")))
                                        Perameter = Comand.Parameters.Add("@Act_UOM", Val(.Item("Act_UOM")))
                                        Perameter = Comand.Parameters.Add("@Act_SalesRate", Val(.Item("Act_SalesRate")))
                                        Perameter = Comand.Parameters.Add("@OtherDesc", Trim(.Item("OtherDesc")))
                                        Perameter = Comand.Parameters.Add("@DiscAmt", Val(.Item("DiscAmt")))
                                        Perameter = Comand.Parameters.Add("@ExciseId", Val(.Item("ExciseId")))
                                        Perameter = Comand.Parameters.Add("@ExcisePer ", Val(.Item("ExcisePer")))
                                        Perameter = Comand.Parameters.Add("@GSTPer", Val(.Item("GSTPer")))
                                        Perameter = Comand.Parameters.Add("@SGSTId", Val(.Item("SGSTId")))
                                        Perameter = Comand.Parameters.Add("@SGSTPer", Val(.Item("SGSTPer")))
                                        Perameter = Comand.Parameters.Add("@IGSTId", Val(.Item("IGSTId")))
                                        Perameter = Comand.Parameters.Add("@IGSTPer", Val(.Item("IGSTPer")))
                                        Perameter = Comand.Parameters.Add("@PurId", Val(.Item("PurId")))
                                        Perameter = Comand.Parameters.Add("@pur_dtl_id", Val(.Item("pur_dtl_id")))
                                        Perameter = Comand.Parameters.Add("@Billed", Trim(.Item("Billed")))
                                        ' Each detail line carries its own OpType, separate from
                                        ' the header's.
                                        Perameter = Comand.Parameters.Add("@OpType", Trim(.Item("OpType")))



                                        Comand.ExecuteNonQuery()
                                    End With
                                Next
                            End With
                        End If
                    Catch s As NullReferenceException
                    End Try
                    ' This step runs before the serial header save. Serial headers of this receipt
                    ' are pruned first, and the listed or new ones are then written by
                    ' USP_ProductSerialNoHdr_save in the same transaction.
                    Try
                        ' An empty DeleteNos skips the delete entirely and leaves every existing
                        ' serial header of this receipt in place.
                        If Not DeleteNos = "" Then

                            ' DeleteNos is a comma-separated list of SerialId values. Each value
                            ' becomes its own parameter, named @SerialId0, @SerialId1 and so on,
                            ' with surrounding spaces trimmed.
                            Dim DeleteIds() As String = Split(DeleteNos, ",")
                            Dim DeleteParams(DeleteIds.Length - 1) As String
                            Comand = New SqlCommand
                            For n As Integer = 0 To DeleteIds.Length - 1
                                DeleteParams(n) = "@SerialId" & n
                                Comand.Parameters.AddWithValue(DeleteParams(n), Trim(DeleteIds(n)))
                            Next
                            ' Example: PoReceipt 42 and DeleteNos "5, 9" give "Delete from
                            ' TblSerialNoHdr where GRNId =42 and SerialId not in
                            ' (@SerialId0,@SerialId1)". Rows of receipt 42 whose SerialId is
                            ' neither 5 nor 9 are removed. The receipt id is written into the text
                            ' because it is a Long; the serial ids stay parameters.
                            Dim DeleteQuery = " Delete from TblSerialNoHdr where GRNId =" & PoReceipt.ToString & " and SerialId not in (" & Join(DeleteParams, ",") & ")"
                            Comand.CommandText = DeleteQuery
                            Comand.Connection = SqlCon
                            Comand.Transaction = sqlTran
                            Comand.ExecuteNonQuery()

                        End If
                    Catch ex As Exception
                        ' Unlike the other steps, any exception here rolls back the whole
                        ' transaction and returns its message at once; Finally still runs.
                        sqlTran.Rollback()
                        Return ex.Message
                    End Try
                    'Serial No header
                    Try
                        ' Serial headers are saved only when the TblSerialNoHdr table exists and
                        ' has rows. A missing table is again absorbed by the
                        ' NullReferenceException Catch.
                        If POReceiptDataset.Tables("TblSerialNoHdr").Rows.Count <> 0 Then
                            With POReceiptDataset.Tables("TblSerialNoHdr")
                                For i = 0 To .Rows.Count - 1
                                    Comand = New SqlCommand

                                    Perameter = New SqlParameter

                                    With Comand
                                        .Connection = SqlCon
                                        .CommandText = "USP_ProductSerialNoHdr_save"
                                        .CommandType = CommandType.StoredProcedure
                                        .Transaction = sqlTran
                                    End With
                                    With .Rows(i)
                                        ' Each serial row is tied to the resolved receipt id, so
                                        ' rows sent for a "New" receipt attach to the id just
                                        ' written back.
                                        Perameter = Comand.Parameters.Add("@GRNId", Val(PoReceipt))
                                        Perameter = Comand.Parameters.Add("@SerialId", Val(.Item("SerialId")))
                                        Perameter = Comand.Parameters.Add("@SerialNo", Trim(.Item("SerialNo")))
                                        Perameter = Comand.Parameters.Add("@ProductId", Val(.Item("ProductId")))
                                        Perameter = Comand.Parameters.Add("@WareHouseId", Val(Warehouseid))
                                        Perameter = Comand.Parameters.Add("@SerialDate", Trim(.Item("SerialDate")))
                                        Perameter = Comand.Parameters.Add("@ExpiryDate", Trim(.Item("ExpiryDate")))
                                        Perameter = Comand.Parameters.Add("@BranchId", Val(Branchid))
                                        Perameter = Comand.Parameters.Add("@CompanyId", Val(companyid))
                                        ' Every row saved here gets Type "G", and OPType is the
                                        ' header's OpType captured earlier, not a column of the
                                        ' serial row.
                                        Perameter = Comand.Parameters.Add("@Type", "G")
                                        Perameter = Comand.Parameters.Add("@OPType", HeaderOpType)

                                        Comand.ExecuteNonQuery()
                                    End With
                                Next
                            End With
                        End If
                    Catch s As NullReferenceException
                    End Try
                End With

            End If
            ' The commit is reached whenever no SqlException was raised and the delete step did
            ' not return early; skipped optional tables do not stop it.
            sqlTran.Commit()
            ' Assigning to the function name sets the return value; the Long id becomes its string
            ' form.
            POReceiptSave = PoReceipt
        Catch sqlExp As SqlException
            sqlTran.Rollback()
            ' On a SqlException the header, detail and serial changes are all rolled back, and the
            ' message is returned instead of an id.
            POReceiptSave = sqlExp.Message
        Finally
            Comand = Nothing
            Perameter = Nothing
            sqlTran = Nothing
            ' Finally clears the shared transaction and calls DisposeConnect on every path,
            ' including the early return from the delete step.
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Saves every row of TBL_REPORT_SCHEDULER through USP_REPORT_SCHEDULER_SAVE in one
    ''' transaction. On a SqlException it rolls back and returns the error message.
    ''' </summary>
    <WebMethod(Description:=" Purchase Receipt Save")> _
  Public Function ReportSchedularSave(ByVal xmlDoc As XmlDocument, ByVal DeleteNos As String) As String

        Dim PoReceipt As Long

        Dim i As Integer

        Dim Comand As SqlCommand
        Dim Perameter As New SqlParameter

        Dim SchedulerDataset As New DataSet
        SchedulerDataset = cnvtToDs(xmlDoc)

        Try
            MakeConnect()
            ' All scheduler rows share this one transaction, so a failure on any row undoes the
            ' rows already saved.
            sqlTran = SqlCon.BeginTransaction()

            If SchedulerDataset.Tables.Count <> 0 Then

                With SchedulerDataset.Tables("TBL_REPORT_SCHEDULER")
                    Comand = New SqlCommand

                    Perameter = New SqlParameter

                    ' A missing TBL_REPORT_SCHEDULER table makes the Rows access throw a
                    ' NullReferenceException. The exception is swallowed, and the empty
                    ' transaction is still committed.
                    Try
                        'Save Sub Details   

                        If SchedulerDataset.Tables("TBL_REPORT_SCHEDULER").Rows.Count <> 0 Then
                            With SchedulerDataset.Tables("TBL_REPORT_SCHEDULER")
                                ' Each scheduler row gets a fresh command, replacing the one
                                ' created above the Try.
                                For i = 0 To .Rows.Count - 1
                                    Comand = New SqlCommand

                                    Perameter = New SqlParameter

                                    With Comand
                                        .Connection = SqlCon
                                        .CommandText = "USP_REPORT_SCHEDULER_SAVE"
                                        .CommandType = CommandType.StoredProcedure
                                        .Transaction = sqlTran
                                    End With
                                    With .Rows(i)
                                        ' The report id goes through Val and the frequency and
                                        ' monthly day through Trim, so blank ids reach the
                                        ' procedure as 0.
                                        Perameter = Comand.Parameters.Add("@REPORT_ID", Val(.Item("REPORT_ID")))
                                        Perameter = Comand.Parameters.Add("@FREQUENCY", Trim(.Item("FREQUENCY")))
                                        Perameter = Comand.Parameters.Add("@MONTHLY_DAY", Trim(.Item("MONTHLY_DAY")))
                                        ' OCCURS, Mail_CC and Mail_TO are passed as the raw column
                                        ' values without Val or Trim, so their type is whatever
                                        ' the DataSet column holds after reading the XML.
                                        Perameter = Comand.Parameters.Add("@OCCURS", .Item("OCCURS"))
                                        Perameter = Comand.Parameters.Add("@Mail_CC", .Item("Mail_CC"))
                                        Perameter = Comand.Parameters.Add("@Mail_TO", .Item("Mail_TO"))
                                        Comand.ExecuteNonQuery()
                                    End With
                                Next
                            End With
                        End If
                    Catch s As NullReferenceException
                    End Try

                End With

            End If
            ' The commit runs once all rows are saved, or straight away when there was nothing to
            ' save.
            sqlTran.Commit()
            ReportSchedularSave = PoReceipt
        Catch sqlExp As SqlException
            sqlTran.Rollback()
            ' On a SqlException every scheduler row saved so far is rolled back, and the message
            ' text becomes the result.
            ReportSchedularSave = sqlExp.Message
        Finally
            Comand = Nothing
            Perameter = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function


    ''' <summary>
    ''' Deletes one purchase receipt by id with a single call to USP_PURCHASE_RECEIPT_DELETE in its
    ''' own transaction. On a SqlException it rolls back and returns the error message.
    ''' </summary>
    <WebMethod()>
    Public Function POReceiptDelete(ByVal PO_Receipt_Id As Long) As String

        Dim Command As SqlCommand

        Dim Perameter As New SqlParameter
        Dim i As Integer

        Try


            MakeConnect()

            sqlTran = SqlCon.BeginTransaction

            Command = New SqlCommand


            Perameter = New SqlParameter


            With Command
                .Connection = SqlCon
                .CommandText = "USP_PURCHASE_RECEIPT_DELETE"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            ' The Long id goes through Val and reaches the procedure as a Double holding the same
            ' whole number.
            Perameter = Command.Parameters.Add("@PO_Receipt_Id", Val(PO_Receipt_Id))
            SqlDataAdap = New SqlDataAdapter(Command)
            Command.ExecuteNonQuery()

            ' The commit makes the delete final only when the procedure raised no SqlException;
            ' the procedure alone decides what else is removed with the receipt.
            sqlTran.Commit()
        Catch sqlExp As SqlException
            sqlTran.Rollback()
            POReceiptDelete = sqlExp.Message
        Finally
            Perameter = Nothing
            Command = Nothing
            sqlTran = Nothing
            ' Finally clears the shared transaction before DisposeConnect, matching the save
            ' methods, so that the next call begins its own transaction.
            DisposeConnect()
        End Try
    End Function

#End Region
End Class
