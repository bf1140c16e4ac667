Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web
Imports System.Drawing
Imports Newtonsoft.Json


Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Purchase Order"
    ''' <summary>
    ''' Saves one purchase order header and its detail rows inside a single transaction, then
    ''' returns the order id as a string, or the SQL error text when a SqlException is raised.
    ''' </summary>
    <WebMethod(Description:=" Purchase Save")> _
    Public Function POSave(ByVal xmlDoc As XmlDocument) As String
        ' The command variable is reused: one command for the header, then a new one per detail
        ' row. All of them are bound to SqlCon and the shared sqlTran, so they commit or roll back
        ' together.
        Dim POsqlCmd As SqlCommand
        ' Holds whichever parameter was added last. The header code relies on that to reach the
        ' @PO_Id parameter after the procedure has run.
        Dim Sparam As New SqlParameter
        ' Id of the saved header. It is passed as @PO_Id to every detail row and becomes the
        ' method's result; it stays 0 when nothing is saved.
        Dim POId As Long
        Dim PODetailDs As New DataSet
        Dim PODetailRow As DataRow
        Dim i As Integer
        '============================================================================
        Dim POIndex As Long
        '============================================================================
        PODetailDs = cnvtToDs(xmlDoc)
        ' The XML has already been turned into a DataSet here, and its tables are looked up by
        ' name below (TBS_PO_Header and TBS_PO_Detail).
        Try
            ' BeginTransaction is called on SqlCon right after MakeConnect, so the connection must
            ' be open by then. sqlTran is a class-level field that the other save and delete
            ' methods of this class also set and clear.
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            ' With no tables the whole body is skipped. The empty transaction is still committed,
            ' and the returned id is "0".
            If Not PODetailDs.Tables.Count = 0 Then
                '--------------------------------- Open Save -----------------------------------
                POsqlCmd = New SqlCommand
                Sparam = New SqlParameter
                With POsqlCmd
                    .Connection = Me.SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "USP_PO_Header_Save"
                    .Transaction = sqlTran
                End With
                With PODetailDs.Tables("TBS_PO_Header")
                    ' POIndex is never assigned, so it is 0 and only the first header row is read;
                    ' any further rows in TBS_PO_Header are ignored.
                    PODetailRow = .Rows.Item(POIndex)
                    ' Numeric columns go through Val, which reads the leading number of the text
                    ' and gives 0 for blank text; Val("12abc") is 12. Text and date columns go
                    ' through Trim and are passed as strings for the procedure to convert.
                    Sparam = POsqlCmd.Parameters.Add("@PO_No", Val(PODetailRow("PO_No")))
                    Sparam = POsqlCmd.Parameters.Add("@PO_Date", Trim(PODetailRow("PO_Date")))
                    Sparam = POsqlCmd.Parameters.Add("@Company_Id", Val(PODetailRow("Company_Id")))
                    Sparam = POsqlCmd.Parameters.Add("@Supplier_Id", Val(PODetailRow("Supplier_Id")))
                    Sparam = POsqlCmd.Parameters.Add("@Remarks", Trim(PODetailRow("Remarks")))
                    ' Amounts are sent as strings formatted with the shared Gen_Roundoff_Format
                    ' pattern, so any rounding before the save is whatever that format applies.
                    Sparam = POsqlCmd.Parameters.Add("@Total_Amount", Format(Val(PODetailRow("Total_Amount")), Gen_Roundoff_Format))
                    Sparam = POsqlCmd.Parameters.Add("@Discount_Amount", Format(Val(PODetailRow("Discount_Amount")), Gen_Roundoff_Format))
                    Sparam = POsqlCmd.Parameters.Add("@VAT_Amount", Format(Val(PODetailRow("VAT_Amount")), Gen_Roundoff_Format))
                    Sparam = POsqlCmd.Parameters.Add("@CST_Amount", Format(Val(PODetailRow("CST_Amount")), Gen_Roundoff_Format))
                    Sparam = POsqlCmd.Parameters.Add("@Net_Amount", Format(Val(PODetailRow("Net_Amount")), Gen_Roundoff_Format))
                    Sparam = POsqlCmd.Parameters.Add("@Branch_Id", Trim(PODetailRow("Branch_Id")))

                    Sparam = POsqlCmd.Parameters.Add("@Created_by", Val(PODetailRow("Created_by")))
                    Sparam = POsqlCmd.Parameters.Add("@Created_on", Trim(PODetailRow("Created_on")))
                    Sparam = POsqlCmd.Parameters.Add("@Modified_by", Val(PODetailRow("Modified_by")))
                    Sparam = POsqlCmd.Parameters.Add("@Modified_on", Trim(PODetailRow("Modified_on")))
                    ' OpType is sent to the procedure and is also read again below to decide where
                    ' the header id comes from.
                    Sparam = POsqlCmd.Parameters.Add("@OpType", Trim(PODetailRow("OpType")))
                    Sparam = POsqlCmd.Parameters.Add("@CurrencyId", Val(PODetailRow("CurrencyId")))
                    Sparam = POsqlCmd.Parameters.Add("@AmountinAED", Val(PODetailRow("AmountinAED")))
                    Sparam = POsqlCmd.Parameters.Add("@Remarks2", Trim(PODetailRow("Remarks2")))
                    Sparam = POsqlCmd.Parameters.Add("@Remarks3", Trim(PODetailRow("Remarks3")))
                    Sparam = POsqlCmd.Parameters.Add("@Remarks4", Trim(PODetailRow("Remarks4")))
                    Sparam = POsqlCmd.Parameters.Add("@PaymentTerms", Trim(PODetailRow("PaymentTerms")))
                    Sparam = POsqlCmd.Parameters.Add("@DeliveryDate", Trim(PODetailRow("DeliveryDate")))
                    Sparam = POsqlCmd.Parameters.Add("@ExciseAmt", Format(Val(PODetailRow("ExciseAmt")), Gen_Roundoff_Format))
                    Sparam = POsqlCmd.Parameters.Add("@ShipTo", Val(PODetailRow("ShipTo")))
                    Sparam = POsqlCmd.Parameters.Add("@PoType", Trim(PODetailRow("PoType")))
                    Sparam = POsqlCmd.Parameters.Add("@StateId", Val(PODetailRow("StateId")))
                    Sparam = POsqlCmd.Parameters.Add("@PlaceofSupply", Trim(PODetailRow("PlaceofSupply")))
                    Sparam = POsqlCmd.Parameters.Add("@StateCode", Trim(PODetailRow("StateCode")))
                    Sparam = POsqlCmd.Parameters.Add("@SGSTAmt", Val(PODetailRow("SGSTAmt")))
                    Sparam = POsqlCmd.Parameters.Add("@IGSTAmt", Val(PODetailRow("IGSTAmt")))
                    Sparam = POsqlCmd.Parameters.Add("@RoundOff", Trim(PODetailRow("RoundOff")))
                    Sparam = POsqlCmd.Parameters.Add("@RoundOffAmt", Val(PODetailRow("RoundOffAmt")))
                    Sparam = POsqlCmd.Parameters.Add("@Round_off_status", Trim(PODetailRow("Round_off_status")))
                    Sparam = POsqlCmd.Parameters.Add("@APPROVED", Trim(PODetailRow("APPROVED")))
                    Sparam = POsqlCmd.Parameters.Add("@ApprovedDate", Trim(PODetailRow("ApprovedDate")))
                    Sparam = POsqlCmd.Parameters.Add("@ApprovedBy", Val(PODetailRow("ApprovedBy")))
                    Sparam = POsqlCmd.Parameters.Add("@Fiscal_Year", Trim(PODetailRow("Fiscal_Year")))
                    ' @PO_Id must stay the last parameter added. Sparam then refers to it, and the
                    ' next two lines turn it into an InputOutput Int32 value that the procedure
                    ' can write back.
                    Sparam = POsqlCmd.Parameters.Add("@PO_Id", Val(PODetailRow("PO_Id")))
                    Sparam.Direction = ParameterDirection.InputOutput
                    Sparam.DbType = DbType.Int32
                End With
                POsqlCmd.ExecuteNonQuery()

                ' For a "New" header the id written back by USP_PO_Header_Save is used; any other
                ' OpType keeps the PO_Id sent in the row. Example: "New" with 57 written back
                ' gives POId 57, while another OpType with PO_Id "12" gives 12.
                If Trim(PODetailRow("OpType")) = "New" Then
                    POId = Sparam.Value
                Else
                    POId = Val(PODetailRow("PO_Id"))
                End If

                PODetailRow = Nothing

                '--------------------------------- Detail Save -----------------------------------
                Try
                    ' If TBS_PO_Detail is absent, the lookup by name gives Nothing and reading
                    ' Rows throws a NullReferenceException. The empty Catch below swallows it, so
                    ' the header is still committed without details.
                    If Not PODetailDs.Tables("TBS_PO_Detail").Rows.Count = 0 Then
                        With PODetailDs.Tables("TBS_PO_Detail")
                            ' Each detail row gets a fresh command in the same transaction. A row
                            ' that raises a SqlException skips the inner Catch, reaches the outer
                            ' one and rolls back the header as well.
                            For i = 0 To .Rows.Count - 1
                                POsqlCmd = New SqlCommand
                                Sparam = New SqlParameter
                                POsqlCmd.Connection = Me.SqlCon
                                POsqlCmd.CommandText = "USP_PO_Detail_Save"
                                POsqlCmd.CommandType = CommandType.StoredProcedure
                                POsqlCmd.Transaction = sqlTran

                                ' Every detail row is tied to the header id resolved above, even
                                ' for a newly created order whose id the client could not yet
                                ' know.
                                Sparam = POsqlCmd.Parameters.Add("@PO_Id", Val(POId))
                                Sparam = POsqlCmd.Parameters.Add("@Product_Details_Id", Val(.Rows(i)("Product_Details_Id")))
                                Sparam = POsqlCmd.Parameters.Add("@UOM_Id", Val(.Rows(i)("UOM_Id")))
                                Sparam = POsqlCmd.Parameters.Add("@Order_Quantity", Trim(.Rows(i)("Order_Quantity")))
                                Sparam = POsqlCmd.Parameters.Add("@Rate", Val(.Rows(i)("Rate")))
                                Sparam = POsqlCmd.Parameters.Add("@CST_Percentage", Val(.Rows(i)("CST_Percentage")))
                                Sparam = POsqlCmd.Parameters.Add("@TaxId", Val(.Rows(i)("TaxId")))
                                Sparam = POsqlCmd.Parameters.Add("@VAT_Percentage", Val(.Rows(i)("VAT_Percentage")))
                                Sparam = POsqlCmd.Parameters.Add("@Discount_Percentage", Val(.Rows(i)("Discount_Percentage")))
                                Sparam = POsqlCmd.Parameters.Add("@RateinAED", Val(.Rows(i)("RateinAED")))
                                Sparam = POsqlCmd.Parameters.Add("@UOMtype", Trim(.Rows(i)("UOMtype")))
                                Sparam = POsqlCmd.Parameters.Add("@DiscAmt", Val(.Rows(i)("DiscAmt")))
                                Sparam = POsqlCmd.Parameters.Add("@ExciseId", Val(.Rows(i)("ExciseId")))
                                Sparam = POsqlCmd.Parameters.Add("@ExcisePer", Val(.Rows(i)("ExcisePer")))
                                Sparam = POsqlCmd.Parameters.Add("@OtherDesc", Trim(.Rows(i)("OtherDesc")))
                                Sparam = POsqlCmd.Parameters.Add("@GSTPer", Val(.Rows(i)("GSTPer")))
                                Sparam = POsqlCmd.Parameters.Add("@SGSTId", Val(.Rows(i)("SGSTId")))
                                Sparam = POsqlCmd.Parameters.Add("@SGSTPer", Val(.Rows(i)("SGSTPer")))
                                Sparam = POsqlCmd.Parameters.Add("@IGSTId", Val(.Rows(i)("IGSTId")))
                                Sparam = POsqlCmd.Parameters.Add("@IGSTPer", Val(.Rows(i)("IGSTPer")))
                                ' Each detail row carries its own OpType, so USP_PO_Detail_Save
                                ' can treat rows of one order differently.
                                Sparam = POsqlCmd.Parameters.Add("@OpType", Trim(.Rows(i)("OpType")))
                                POsqlCmd.ExecuteNonQuery()
                            Next i
                        End With
                    End If
                Catch ex As NullReferenceException
                End Try
            End If

            '-------------------------------- Commit --------------------------------------
            sqlTran.Commit()
            ' The Long id is converted to its string form for the String result; for example, 57
            ' is returned as "57".
            Return (POId)

        Catch ex As SqlException
            ' Only SqlException is caught here. The transaction is rolled back and the error text
            ' is returned in place of an id, so callers tell success from failure by the content
            ' of the string.
            sqlTran.Rollback()
            Return (ex.Message)

        Finally
            ' Finally runs after success and failure alike. It clears the shared sqlTran so that
            ' the next call starts its own transaction, then calls DisposeConnect.
            POsqlCmd = Nothing
            Sparam = Nothing
            sqlTran = Nothing
            Me.DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Deletes one purchase order by id with a single call to USP_PO_Delete inside its own
    ''' transaction. On a SqlException it rolls back and returns the error message.
    ''' </summary>
    <WebMethod()> _
    Public Function PODelete(ByVal PO_Id As Long) As String
        Dim POsqlCmd As SqlCommand
        Dim Sparam As New SqlParameter
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            POsqlCmd = New SqlCommand
            Sparam = New SqlParameter
            With POsqlCmd
                .Connection = Me.SqlCon
                .CommandText = "USP_PO_Delete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' Val turns the Long id into a Double that holds the same whole number, and that
            ' Double is the value the procedure receives.
            Sparam = POsqlCmd.Parameters.Add("@PO_Id", Val(PO_Id))
            SqlDataAdap = New SqlDataAdapter(POsqlCmd)
            POsqlCmd.ExecuteNonQuery()
            ' The delete commits only if the procedure raised no SqlException; the procedure alone
            ' decides which related rows go with the order.
            sqlTran.Commit()

        Catch ex As SqlException
            ' The rollback undoes whatever the procedure had done before failing, and the message
            ' text becomes the result.
            sqlTran.Rollback()
            Return (ex.Message)
        Finally
            Sparam = Nothing
            POsqlCmd = Nothing
            sqlTran = Nothing
            ' sqlTran is cleared before DisposeConnect, just as in the save methods, so no
            ' transaction object outlives the call.
            Me.DisposeConnect()
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Saves a bill payment header and its detail rows in one transaction, following the same
    ''' header-then-detail steps as POSave, and returns the payment id or the SQL error message.
    ''' </summary>
    <WebMethod(Description:="Bill Payment Save")> _
Public Function BillPaymentSave(ByVal xmlDoc As XmlDocument) As String
        Dim BillPaymentCmd As SqlCommand
        Dim Sparam As New SqlParameter
        Dim BillPaymentId As Long
        Dim BillPaymentDs As New DataSet
        Dim BillPaymentRow As DataRow
        Dim i As Integer
        '============================================================================
        Dim HeaderIndex As Long
        '============================================================================
        BillPaymentDs = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If Not BillPaymentDs.Tables.Count = 0 Then
                '--------------------------------- Open Save -----------------------------------
                BillPaymentCmd = New SqlCommand
                Sparam = New SqlParameter
                With BillPaymentCmd
                    .Connection = Me.SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "USP_Bill_Payment_Header_Save"
                    .Transaction = sqlTran
                End With
                With BillPaymentDs.Tables("TBS_Bill_Payment_Header")
                    ' HeaderIndex is never assigned, so only the first row of
                    ' TBS_Bill_Payment_Header is used.
                    BillPaymentRow = .Rows.Item(HeaderIndex)
                    Sparam = BillPaymentCmd.Parameters.Add("@Bill_Payment_No", Val(BillPaymentRow("Bill_Payment_No")))
                    Sparam = BillPaymentCmd.Parameters.Add("@Bill_Payment_Date", Trim(BillPaymentRow("Bill_Payment_Date")))
                    Sparam = BillPaymentCmd.Parameters.Add("@Company_Id", Val(BillPaymentRow("Company_Id")))
                    Sparam = BillPaymentCmd.Parameters.Add("@Supplier_Id", Val(BillPaymentRow("Supplier_Id")))
                    Sparam = BillPaymentCmd.Parameters.Add("@Mode_Of_Payment", Trim(BillPaymentRow("Mode_Of_Payment")))
                    ' The payment amount goes through Val alone, without the Gen_Roundoff_Format
                    ' step that POSave applies to its amounts.
                    Sparam = BillPaymentCmd.Parameters.Add("@Bill_Payment_Amount", Val(BillPaymentRow("Bill_Payment_Amount")))
                    Sparam = BillPaymentCmd.Parameters.Add("@Mode_Of_Payment_No", Trim(BillPaymentRow("Mode_Of_Payment_No")))
                    Sparam = BillPaymentCmd.Parameters.Add("@Mode_Of_Payment_Date", Trim(BillPaymentRow("Mode_Of_Payment_Date")))
                    Sparam = BillPaymentCmd.Parameters.Add("@Bank_Name", Trim(BillPaymentRow("Bank_Name")))
                    Sparam = BillPaymentCmd.Parameters.Add("@Remarks", Trim(BillPaymentRow("Remarks")))
                    Sparam = BillPaymentCmd.Parameters.Add("@Branch_Id", Val(BillPaymentRow("Branch_Id")))
                    Sparam = BillPaymentCmd.Parameters.Add("@BankId", Val(BillPaymentRow("BankId")))
                    Sparam = BillPaymentCmd.Parameters.Add("@AgainstBill", Trim(BillPaymentRow("AgainstBill")))
                    Sparam = BillPaymentCmd.Parameters.Add("@PDC", Trim(BillPaymentRow("PDC")))
                    Sparam = BillPaymentCmd.Parameters.Add("@PdcDate", Trim(BillPaymentRow("PdcDate")))
                    Sparam = BillPaymentCmd.Parameters.Add("@PaymentReq_Id", Val(BillPaymentRow("PaymentReq_Id")))
                    Sparam = BillPaymentCmd.Parameters.Add("@PaymentReqDate", Trim(BillPaymentRow("PaymentReqDate")))
                    Sparam = BillPaymentCmd.Parameters.Add("@Created_by", Val(BillPaymentRow("Created_by")))
                    Sparam = BillPaymentCmd.Parameters.Add("@Created_on", Trim(BillPaymentRow("Created_on")))
                    Sparam = BillPaymentCmd.Parameters.Add("@Modified_by", Val(BillPaymentRow("Modified_by")))
                    Sparam = BillPaymentCmd.Parameters.Add("@Modified_on", Trim(BillPaymentRow("Modified_on")))
                    Sparam = BillPaymentCmd.Parameters.Add("@Fiscal_Year", Trim(BillPaymentRow("Fiscal_Year")))
                    Sparam = BillPaymentCmd.Parameters.Add("@Paymode", Trim(BillPaymentRow("Paymode")))
                    Sparam = BillPaymentCmd.Parameters.Add("@OpType", Trim(BillPaymentRow("OpType")))
                    ' Added last so that Sparam points at it. Here it is typed Int64, not Int32 as
                    ' for the order header, and its written-back value becomes the id of a "New"
                    ' payment.
                    Sparam = BillPaymentCmd.Parameters.Add("@Bill_Payment_Id", Val(BillPaymentRow("Bill_Payment_Id")))
                    Sparam.Direction = ParameterDirection.InputOutput
                    Sparam.DbType = DbType.Int64
                End With
                BillPaymentCmd.ExecuteNonQuery()

                ' A "New" payment takes the id written back by USP_Bill_Payment_Header_Save; any
                ' other OpType reuses the Bill_Payment_Id column of the row.
                If Trim(BillPaymentRow("OpType")) = "New" Then
                    BillPaymentId = Sparam.Value
                Else
                    BillPaymentId = Val(BillPaymentRow("Bill_Payment_Id"))

                End If

                BillPaymentRow = Nothing
                '--------------------------------- Detail Save -----------------------------------
                Try
                    ' A missing TBS_Bill_Payment_Detail table throws a NullReferenceException on
                    ' Rows. The empty Catch absorbs it, so a payment can be committed with its
                    ' header only.
                    If Not BillPaymentDs.Tables("TBS_Bill_Payment_Detail").Rows.Count = 0 Then
                        With BillPaymentDs.Tables("TBS_Bill_Payment_Detail")
                            For i = 0 To .Rows.Count - 1
                                BillPaymentCmd = New SqlCommand
                                Sparam = New SqlParameter
                                BillPaymentCmd.Connection = Me.SqlCon
                                BillPaymentCmd.CommandText = "USP_Bill_Payment_Detail_Save"
                                BillPaymentCmd.CommandType = CommandType.StoredProcedure
                                BillPaymentCmd.Transaction = sqlTran
                                ' Each detail row is linked to the resolved payment id. Its other
                                ' columns are passed on as given, changed only by Val or Trim.
                                Sparam = BillPaymentCmd.Parameters.Add("@Bill_Payment_Id", Val(BillPaymentId))
                                Sparam = BillPaymentCmd.Parameters.Add("@Ledger_id", Val(.Rows(i)("Ledger_id")))
                                Sparam = BillPaymentCmd.Parameters.Add("@PO_Receipt_Id", Val(.Rows(i)("PO_Receipt_Id")))
                                Sparam = BillPaymentCmd.Parameters.Add("@JVDtlId", Val(.Rows(i)("JVDtlId")))
                                Sparam = BillPaymentCmd.Parameters.Add("@Bill_Amount_Paid", Val(.Rows(i)("Bill_Amount_Paid")))
                                Sparam = BillPaymentCmd.Parameters.Add("@Particulars", Trim(.Rows(i)("Particulars")))
                                Sparam = BillPaymentCmd.Parameters.Add("@BillType", Trim(.Rows(i)("BillType")))
                                Sparam = BillPaymentCmd.Parameters.Add("@OpenDtlId", Val(.Rows(i)("OpenDtlId")))
                                Sparam = BillPaymentCmd.Parameters.Add("@RefBillNo", Trim(.Rows(i)("RefBillNo")))
                                Sparam = BillPaymentCmd.Parameters.Add("@RefBillDate", Trim(.Rows(i)("RefBillDate")))
                                Sparam = BillPaymentCmd.Parameters.Add("@VoucherDtlId", Val(.Rows(i)("VoucherDtlId")))
                                Sparam = BillPaymentCmd.Parameters.Add("@vouchertype", Trim(.Rows(i)("VoucherType")))
                                Sparam = BillPaymentCmd.Parameters.Add("@AmtType", Trim(.Rows(i)("AmtType")))
                                Sparam = BillPaymentCmd.Parameters.Add("@OpType", Trim(.Rows(i)("OpType")))
                                ' Each detail row runs as its own procedure call. A SqlException
                                ' from any row ends the loop and rolls back every earlier row and
                                ' the header.
                                BillPaymentCmd.ExecuteNonQuery()
                            Next i
                        End With
                    End If
                Catch ex As NullReferenceException
                End Try
            End If

            '-------------------------------- Commit --------------------------------------
            sqlTran.Commit()
            ' The Long payment id is returned as its string form, or "0" when the DataSet held no
            ' tables.
            Return (BillPaymentId)

        Catch ex As SqlException
            ' On a SqlException the rollback undoes the header and every detail row already
            ' written, and the message replaces the id.
            sqlTran.Rollback()
            Return (ex.Message)

        Finally
            BillPaymentCmd = Nothing
            Sparam = Nothing
            sqlTran = Nothing
            ' Finally clears the command, the parameter and the shared transaction, then calls
            ' DisposeConnect, whether the save succeeded or not.
            Me.DisposeConnect()
        End Try
    End Function

End Class
