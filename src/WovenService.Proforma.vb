Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Web
Imports Newtonsoft.Json

Partial Public Class WovenService
    Inherits System.Web.Services.WebService



    ''' <summary>
    ''' Saves a proforma invoice from an XML document in one transaction: the header first, then
    ''' every detail row and every other-charge row, all keyed by the header's id. On success it
    ''' returns that id as text. On a SqlException it rolls back and returns the error message
    ''' instead, so callers must tell an id from a message by its content.
    ''' </summary>
    <WebMethod(Description:="Quotation Save")> _
    Public Function ProformaInvoiceSave(ByVal xmlDoc As XmlDocument) As String
        Dim SQLCmd As SqlCommand
        Dim SQLParam As New SqlParameter
        Dim DS As New DataSet
        Dim DT As DataTable
        Dim DR As DataRow
        Dim Cnt As Integer
        Dim Quotation_Id As Long

        ' cnvtToDs turns the posted XML into a DataSet, and tables are then looked up by name
        ' (TBS_ProformaInvoice_Header, _Detail, _OtherCharges), so the XML must produce tables
        ' with exactly those names.
        DS = cnvtToDs(xmlDoc)

        Try
            ' The shared connection is opened and the transaction started before any command is
            ' built, because each command below is bound to sqlTran and must run on that same
            ' connection.
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            ' With no tables at all, nothing is written, the empty transaction is committed and
            ' the method returns "0", the default value of Quotation_Id.
            If DS.Tables.Count <> 0 Then
                SQLCmd = New SqlCommand
                SQLParam = New SqlParameter
                With SQLCmd
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "USP_ProformaInvoice_Header_Save"
                    .Transaction = sqlTran
                End With
                ' Only the first header row is read and any further rows are ignored. Numeric
                ' columns go through Val, so a non-numeric text such as "abc" becomes 0. Text
                ' columns go through Trim and are passed as strings for the stored procedure to
                ' convert.
                DR = DS.Tables("TBS_ProformaInvoice_Header").Rows(0)
                SQLParam = SQLCmd.Parameters.Add("@Quotation_No", Val(DR("Quotation_No")))
                SQLParam = SQLCmd.Parameters.Add("@Quotation_Date", Trim(DR("Quotation_Date")))
                SQLParam = SQLCmd.Parameters.Add("@Company_Id", Val(DR("Company_Id")))
                SQLParam = SQLCmd.Parameters.Add("@Bank_Id", Val(DR("Bank_Id")))
                SQLParam = SQLCmd.Parameters.Add("@Customer_Id", Val(DR("Customer_Id")))
                SQLParam = SQLCmd.Parameters.Add("@Branch_Id", Val(DR("Branch_Id")))
                SQLParam = SQLCmd.Parameters.Add("@RefNo", Trim(DR("RefNo")))
                SQLParam = SQLCmd.Parameters.Add("@Remarks", Trim(DR("Remarks")))
                SQLParam = SQLCmd.Parameters.Add("@Payment", Trim(DR("Payment")))
                SQLParam = SQLCmd.Parameters.Add("@Delivery", Trim(DR("Delivery")))
                SQLParam = SQLCmd.Parameters.Add("@Tax", Trim(DR("Tax")))
                SQLParam = SQLCmd.Parameters.Add("@Created_by", Val(DR("Created_by")))
                SQLParam = SQLCmd.Parameters.Add("@Created_on", Trim(DR("Created_on")))
                SQLParam = SQLCmd.Parameters.Add("@Modified_by", Val(DR("Modified_by")))
                SQLParam = SQLCmd.Parameters.Add("@Modified_on", Trim(DR("Modified_on")))
                SQLParam = SQLCmd.Parameters.Add("@EXCHANGE_RATE", Trim(DR("EXCHANGE_RATE")))
                SQLParam = SQLCmd.Parameters.Add("@TotalAmount", Trim(DR("TotalAmount")))
                SQLParam = SQLCmd.Parameters.Add("@VatAmount", Trim(DR("VatAmount")))
                SQLParam = SQLCmd.Parameters.Add("@SalesMan_Id", Trim(DR("SalesMan_Id")))
                SQLParam = SQLCmd.Parameters.Add("@NetAmount", Trim(DR("NetAmount")))
                SQLParam = SQLCmd.Parameters.Add("@BillDisc", Trim(DR("BillDisc")))
                SQLParam = SQLCmd.Parameters.Add("@DiscId", Trim(DR("DiscId")))
                ' The XML columns are spelled OtherChargers and OtherChargersAED while the
                ' procedure parameters are @OtherCharger and @OtherChargerAEd, so keep both
                ' spellings when renaming either side.
                SQLParam = SQLCmd.Parameters.Add("@OtherCharger", Val(DR("OtherChargers")))
                SQLParam = SQLCmd.Parameters.Add("@OtherChargerAEd", Val(DR("OtherChargersAED")))
                SQLParam = SQLCmd.Parameters.Add("@Approve", Trim(DR("Approve")))
                SQLParam = SQLCmd.Parameters.Add("@ApproveDate", Trim(DR("ApproveDate")))
                SQLParam = SQLCmd.Parameters.Add("@Approve_By", Val(DR("Approve_By")))
                SQLParam = SQLCmd.Parameters.Add("@LpoNo", Trim(DR("LpoNo")))
                SQLParam = SQLCmd.Parameters.Add("@LpoDate", Trim(DR("LpoDate")))
                SQLParam = SQLCmd.Parameters.Add("@DiscAmt", Val(DR("DiscAmt")))
                SQLParam = SQLCmd.Parameters.Add("@DutyAmt", Val(DR("DutyAmt")))
                SQLParam = SQLCmd.Parameters.Add("@QuoType", Trim(DR("QuoType")))
                SQLParam = SQLCmd.Parameters.Add("@OpType", Trim(DR("OpType")))
                SQLParam = SQLCmd.Parameters.Add("@CurrencyId", Val(DR("CurrencyId")))
                SQLParam = SQLCmd.Parameters.Add("@StateId", Val(DR("StateId")))
                SQLParam = SQLCmd.Parameters.Add("@PlaceofSupply", Trim(DR("PlaceofSupply")))
                SQLParam = SQLCmd.Parameters.Add("@StateCode", Trim(DR("StateCode")))
                SQLParam = SQLCmd.Parameters.Add("@SGSTAmt", Val(DR("SGSTAmt")))
                SQLParam = SQLCmd.Parameters.Add("@IGSTAmt", Val(DR("IGSTAmt")))
                SQLParam = SQLCmd.Parameters.Add("@PIcusbranchid", Val(DR("PIcusbranchid")))
                SQLParam = SQLCmd.Parameters.Add("@department", Trim(DR("department")))
                SQLParam = SQLCmd.Parameters.Add("@Fiscal_Year", Trim(DR("Fiscal_Year")))
                SQLParam = SQLCmd.Parameters.Add("@RoundOff", Trim(DR("RoundOff")))
                SQLParam = SQLCmd.Parameters.Add("@RoundOffAmt", Val(DR("RoundOffAmt")))
                SQLParam = SQLCmd.Parameters.Add("@Paymode", Trim(DR("Paymode")))
                SQLParam = SQLCmd.Parameters.Add("@Paydetails", Trim(DR("Paydetails")))
                SQLParam = SQLCmd.Parameters.Add("@Warehouse_id", Val(DR("Warehouse_id")))
                SQLParam = SQLCmd.Parameters.Add("@ProfomaInvoice", Trim(DR("ProfomaInvoice")))
                SQLParam = SQLCmd.Parameters.Add("@IGSTApplicable", Trim(DR("IGSTApplicable")))
                SQLParam = SQLCmd.Parameters.Add("@Round_off_status", Trim(DR("Round_off_status")))
                ' This must stay the last parameter added, because SQLParam is read back after
                ' execution and must still point at @Quotation_Id. It is InputOutput so the
                ' procedure can hand back a newly assigned id.
                SQLParam = SQLCmd.Parameters.Add("@Quotation_Id", Val(DR("Quotation_Id")))
                SQLParam.Direction = ParameterDirection.InputOutput
                ' Val yields a Double, so the type is forced to Int32 to match the integer id the
                ' procedure writes back.
                SQLParam.DbType = DbType.Int32
                SQLCmd.ExecuteNonQuery()
                ' For OpType "New" the id comes from the procedure's output, and otherwise the id
                ' sent in the header is reused. For example, a new header sent with Quotation_Id
                ' 0, whose procedure assigns 57, gives 57 here, and every detail and other-charge
                ' row below is saved under 57. An edit of quotation 42 keeps 42.
                If Trim(DR("OpType")) = "New" Then
                    Quotation_Id = CLng(SQLParam.Value)
                Else
                    Quotation_Id = CLng(Val(DR("Quotation_Id")))
                End If
                DR = Nothing
                ' If the XML had no detail table, DS.Tables returns Nothing and reading Rows
                ' throws NullReferenceException. That exception is caught, so the header and other
                ' charges are still saved and committed.
                Try
                    If DS.Tables("TBS_ProformaInvoice_Detail").Rows.Count <> 0 Then
                        DT = DS.Tables("TBS_ProformaInvoice_Detail")
                        ' Each row gets a fresh command with its own parameter list, since a
                        ' parameter name cannot be added twice to one command. The per-row OpType
                        ' is passed on to the procedure with each line.
                        For Cnt = 0 To DT.Rows.Count - 1
                            SQLCmd = New SqlCommand
                            SQLParam = New SqlParameter
                            With SQLCmd
                                .Connection = SqlCon
                                .CommandText = "USP_ProformaInvoice_Detail_Save"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            SQLParam = SQLCmd.Parameters.Add("@Quotation_Id", Val(Quotation_Id))
                            SQLParam = SQLCmd.Parameters.Add("@Product_Details_Id", Val(DT.Rows(Cnt).Item("Product_Details_Id")))
                            SQLParam = SQLCmd.Parameters.Add("@UOM_Id", Val(DT.Rows(Cnt).Item("UOM_Id")))
                            SQLParam = SQLCmd.Parameters.Add("@Rate", Val(DT.Rows(Cnt).Item("Rate")))
                            SQLParam = SQLCmd.Parameters.Add("@RateinAED", Val(DT.Rows(Cnt).Item("RateinAED")))
                            SQLParam = SQLCmd.Parameters.Add("@Quantity", Val(DT.Rows(Cnt).Item("Quantity")))
                            SQLParam = SQLCmd.Parameters.Add("@Vat_Percentage", Val(DT.Rows(Cnt).Item("Vat_Percentage")))
                            SQLParam = SQLCmd.Parameters.Add("@Amount", Val(DT.Rows(Cnt).Item("Amount")))
                            SQLParam = SQLCmd.Parameters.Add("@OpType", Trim(DT.Rows(Cnt).Item("OpType")))
                            SQLParam = SQLCmd.Parameters.Add("@OtherDesc", Trim(DT.Rows(Cnt).Item("OtherDesc")))
                            SQLParam = SQLCmd.Parameters.Add("@UOMtype", Trim(DT.Rows(Cnt).Item("UOMtype")))
                            SQLParam = SQLCmd.Parameters.Add("@DisPer", Val(DT.Rows(Cnt).Item("DisPer")))
                            SQLParam = SQLCmd.Parameters.Add("@DisAmt", Val(DT.Rows(Cnt).Item("DisAmt")))
                            ' The XML's DutyPer and Duty_Id columns feed the procedure's
                            ' @ExcisePer and @ExciseId parameters.
                            SQLParam = SQLCmd.Parameters.Add("@ExcisePer", Val(DT.Rows(Cnt).Item("DutyPer")))
                            SQLParam = SQLCmd.Parameters.Add("@ExciseId", Val(DT.Rows(Cnt).Item("Duty_Id")))
                            SQLParam = SQLCmd.Parameters.Add("@TaxId", Val(DT.Rows(Cnt).Item("TaxId")))
                            SQLParam = SQLCmd.Parameters.Add("@GSTPer", Val(DT.Rows(Cnt).Item("GSTPer")))
                            SQLParam = SQLCmd.Parameters.Add("@SGSTId", Val(DT.Rows(Cnt).Item("SGSTId")))
                            SQLParam = SQLCmd.Parameters.Add("@SGSTPer", Val(DT.Rows(Cnt).Item("SGSTPer")))
                            SQLParam = SQLCmd.Parameters.Add("@IGSTId", Val(DT.Rows(Cnt).Item("IGSTId")))
                            SQLParam = SQLCmd.Parameters.Add("@IGSTPer", Val(DT.Rows(Cnt).Item("IGSTPer")))
                            SQLParam = SQLCmd.Parameters.Add("@Delivery_Chellan_Detail_Id", Val(DT.Rows(Cnt).Item("Delivery_Chellan_Detail_Id")))
                            SQLParam = SQLCmd.Parameters.Add("@Delivery_Chellan_Id", Val(DT.Rows(Cnt).Item("Delivery_Chellan_Id")))
                            SQLParam = SQLCmd.Parameters.Add("@RefDC_No", Trim(DT.Rows(Cnt).Item("RefDC_No")))
                            SQLParam = SQLCmd.Parameters.Add("@MRP_Rate", Val(DT.Rows(Cnt).Item("MRP_Rate")))
                            SQLCmd.ExecuteNonQuery()
                        Next
                        DT = Nothing
                    End If
                Catch ex As NullReferenceException

                End Try
                ' Follows the same pattern as the detail block: a missing other-charges table is
                ' skipped through the NullReferenceException catch, and each present row is saved
                ' under the same header id.
                Try
                    If DS.Tables("TBS_ProformaInvoice_OtherCharges").Rows.Count <> 0 Then
                        DT = DS.Tables("TBS_ProformaInvoice_OtherCharges")
                        For Cnt = 0 To DT.Rows.Count - 1
                            SQLCmd = New SqlCommand
                            SQLParam = New SqlParameter
                            With SQLCmd
                                .Connection = SqlCon
                                .CommandText = "USP_ProformaInvoice_Other_Save"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            SQLParam = SQLCmd.Parameters.Add("@Quotation_Id", Val(Quotation_Id))
                            SQLParam = SQLCmd.Parameters.Add("@LedgerId", Val(DT.Rows(Cnt).Item("LedgerId")))
                            SQLParam = SQLCmd.Parameters.Add("@Amount", Val(DT.Rows(Cnt).Item("Amount")))
                            SQLParam = SQLCmd.Parameters.Add("@OpType", Trim(DT.Rows(Cnt).Item("OpType")))
                            SQLCmd.ExecuteNonQuery()
                        Next
                        DT = Nothing
                    End If
                Catch ex As NullReferenceException

                End Try
            End If
            ' Commit is reached only after every header, detail and other-charge call has run. A
            ' SqlException from any one of them, even the last row, rolls back the whole invoice,
            ' header included.
            sqlTran.Commit()
            ProformaInvoiceSave = CStr(Quotation_Id)

        Catch SqlEx As SqlException
            ' sqlTran is Nothing when the failure came before BeginTransaction returned, since
            ' each call's Finally clears it.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            ProformaInvoiceSave = SqlEx.Message
        Finally
            ' Only SqlException is caught, so any other exception, such as a column name absent
            ' from a row, passes to the caller. This Finally still clears the shared transaction
            ' field and releases the connection through DisposeConnect.
            SQLCmd = Nothing
            SQLParam = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try

    End Function


    ''' <summary>
    ''' Deletes by quotation id through USP_Quotation_Delete inside its own transaction. On a
    ''' SqlException the work is rolled back and the message is returned as the result.
    ''' </summary>
    <WebMethod()> _
    Public Function QuotationDelete(ByVal Quotation_Id As Long) As String
        Dim SQLCmd As SqlCommand
        Dim SQLParam As New SqlParameter

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            SQLCmd = New SqlCommand
            SQLParam = New SqlParameter

            With SQLCmd
                .Connection = SqlCon
                .CommandText = "USP_Quotation_Delete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            SQLParam = SQLCmd.Parameters.Add("@Quotation_Id", Val(Quotation_Id))
            SqlDataAdap = New SqlDataAdapter(SQLCmd)
            ' The procedure runs once through ExecuteNonQuery, and the affected-row count it
            ' returns is not used.
            SQLCmd.ExecuteNonQuery()
            ' Commit happens only if the procedure raised no SqlException, so a failed delete
            ' leaves the data unchanged.
            sqlTran.Commit()
        Catch SqlEx As SqlException
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            QuotationDelete = SqlEx.Message
        Finally
            SQLParam = Nothing
            SQLCmd = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

    <WebMethod()> _
    Public Function ProformaDelete(ByVal Quotation_Id As Long) As String
        Dim SQLCmd As SqlCommand
        Dim SQLParam As New SqlParameter

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            SQLCmd = New SqlCommand
            SQLParam = New SqlParameter

            With SQLCmd
                .Connection = SqlCon
                .CommandText = "USP_ProformaInvoice_Delete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            SQLParam = SQLCmd.Parameters.Add("@Quotation_Id", Val(Quotation_Id))
            SqlDataAdap = New SqlDataAdapter(SQLCmd)
            SQLCmd.ExecuteNonQuery()
            ' Committing here makes the delete permanent. Any SqlException skips this line and
            ' goes to the rollback below.
            sqlTran.Commit()
        Catch SqlEx As SqlException
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            ProformaDelete = SqlEx.Message
        Finally
            ' Clearing the shared sqlTran means a later call starts from Nothing, and
            ' DisposeConnect releases the connection whether the delete succeeded or failed.
            SQLParam = Nothing
            SQLCmd = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

End Class
