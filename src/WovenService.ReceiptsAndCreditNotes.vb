Imports System.Web.Services
Imports System.Data.SqlClient

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Saves a payment receipt header and its detail rows from an XML document in one transaction.
    ''' It returns the receipt id as text, or the SQL error message if a SqlException is raised. The
    ''' order is: convert, open, begin, header, children, commit.
    ''' </summary>
    <WebMethod(Description:="Payment Receipt Save")> Public Function PaymentReceiptSave(ByVal xmlDoc As System.Xml.XmlDocument) As String
        Dim cmdSave As SqlCommand
        Dim saveprm As New SqlParameter
        Dim ds As New DataSet
        Dim i As Integer
        ' Int64 holds the id because the header procedure's id parameter is typed Int64 below.
        Dim PaymentReceiptId As Int64
        ' cnvtToDs runs before the Try, so a failure while converting the XML is outside the
        ' transaction handling.
        ds = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            ' sqlTran is the class-level transaction that every command below is attached to. It
            ' is begun after MakeConnect because it is started on SqlCon.
            sqlTran = SqlCon.BeginTransaction
            ' An empty DataSet skips all saves, commits, and returns "0", the default value of
            ' PaymentReceiptId.
            If ds.Tables.Count <> 0 Then
                cmdSave = New SqlCommand
                saveprm = New SqlParameter
                With cmdSave
                    .Connection = SqlCon
                    .CommandType = Data.CommandType.StoredProcedure
                    .CommandText = "USP_Payment_Receipt_Header_Save"
                    .Transaction = sqlTran
                End With
                ' Only row 0 of the header table is saved. If the table is absent, the lookup
                ' gives Nothing, and the resulting NullReferenceException is not caught by this
                ' method.
                With ds.Tables("TBS_PAYMENT_RECEIPT_HEADER").Rows(0)
                    ' Val turns numeric fields into Doubles and gives 0 for blank or non-numeric
                    ' text. Trim sends text fields as trimmed strings, so dates such as
                    ' Payment_Receipt_Date reach the procedure as strings.
                    saveprm = cmdSave.Parameters.Add("@Payment_Receipt_No", Val(.Item("Payment_Receipt_No")))
                    saveprm = cmdSave.Parameters.Add("@Payment_Receipt_Date", Trim(.Item("Payment_Receipt_Date")))
                    saveprm = cmdSave.Parameters.Add("@Company_Id", Val(.Item("Company_Id")))
                    saveprm = cmdSave.Parameters.Add("@Customer_Id", Val(.Item("Customer_Id")))
                    saveprm = cmdSave.Parameters.Add("@Mode_Of_Payment", Trim(.Item("Mode_Of_Payment")))
                    saveprm = cmdSave.Parameters.Add("@Payment_Receipt_Amount", Val(.Item("Payment_Receipt_Amount")))
                    saveprm = cmdSave.Parameters.Add("@Mode_Of_Payment_No", Trim(.Item("Mode_Of_Payment_No")))
                    saveprm = cmdSave.Parameters.Add("@Mode_Of_Payment_Date", Trim(.Item("Mode_Of_Payment_Date")))
                    saveprm = cmdSave.Parameters.Add("@Bank_Name", Trim(.Item("Bank_Name")))
                    saveprm = cmdSave.Parameters.Add("@Deposit_Bank_Id", Val(.Item("Deposit_Bank_Id")))
                    saveprm = cmdSave.Parameters.Add("@Type", Trim(.Item("Type")))
                    saveprm = cmdSave.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    saveprm = cmdSave.Parameters.Add("@Branch_Id", Val(.Item("Branch_Id")))
                    saveprm = cmdSave.Parameters.Add("@Created_by", Val(.Item("Created_by")))
                    saveprm = cmdSave.Parameters.Add("@Created_on", Trim(.Item("Created_on")))
                    saveprm = cmdSave.Parameters.Add("@Modified_by", Val(.Item("Modified_by")))
                    saveprm = cmdSave.Parameters.Add("@Modified_on", Trim(.Item("Modified_on")))
                    saveprm = cmdSave.Parameters.Add("@Fiscal_Year", Trim(.Item("Fiscal_Year")))
                    saveprm = cmdSave.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    saveprm = cmdSave.Parameters.Add("@AgainstBill", Val(.Item("AgainstBill")))
                    saveprm = cmdSave.Parameters.Add("@Paymode", Trim(.Item("Paymode")))
                    saveprm = cmdSave.Parameters.Add("@Pdc", Trim(.Item("Pdc")))
                    saveprm = cmdSave.Parameters.Add("@PdcDate", Trim(.Item("PdcDate")))
                    ' The id parameter is added last so that saveprm still refers to it after
                    ' execution. It carries the posted id in and the procedure's id back, typed as
                    ' Int64.
                    saveprm = cmdSave.Parameters.Add("@Payment_Receipt_Id", Val(.Item("Payment_Receipt_Id")))
                    saveprm.Direction = ParameterDirection.InputOutput
                    saveprm.DbType = DbType.Int64
                    cmdSave.ExecuteNonQuery()
                    ' OpType "New" takes the id produced by the procedure. Any other value reuses
                    ' the posted Payment_Receipt_Id, so a receipt posted with id 310 links all its
                    ' detail rows to 310.
                    If Trim(.Item("OpType")) = "New" Then
                        PaymentReceiptId = saveprm.Value
                    Else
                        PaymentReceiptId = Val(.Item("Payment_Receipt_Id"))
                    End If
                End With
                ' A missing TBS_PAYMENT_RECEIPT_DETAIL table makes the Rows access throw
                ' NullReferenceException. That exception is swallowed, so the header alone
                ' commits.
                Try
                    If ds.Tables("TBS_PAYMENT_RECEIPT_DETAIL").Rows.Count <> 0 Then
                        With ds.Tables("TBS_PAYMENT_RECEIPT_DETAIL")
                            ' Each detail row is saved by its own command in the shared
                            ' transaction and is linked to PaymentReceiptId, not to any id in the
                            ' row.
                            For i = 0 To .Rows.Count - 1
                                cmdSave = New SqlCommand
                                saveprm = New SqlParameter
                                With cmdSave
                                    .Connection = SqlCon
                                    .CommandText = "USP_Payment_Receipt_Detail_Save"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With
                                saveprm = cmdSave.Parameters.Add("@Payment_Receipt_Id", Val(PaymentReceiptId))
                                saveprm = cmdSave.Parameters.Add("@LedgerId", Val(.Rows(i)("LedgerId")))
                                saveprm = cmdSave.Parameters.Add("@BillType", Trim(.Rows(i)("BillType")))
                                saveprm = cmdSave.Parameters.Add("@Sales_Bill_Id", Val(.Rows(i)("Sales_Bill_Id")))
                                saveprm = cmdSave.Parameters.Add("@JVdtlId", Val(.Rows(i)("JVdtlId")))
                                saveprm = cmdSave.Parameters.Add("@Bill_Amount_Paid", Val(.Rows(i)("Bill_Amount_Paid")))
                                saveprm = cmdSave.Parameters.Add("@Particulars", Trim(.Rows(i)("Particulars")))
                                saveprm = cmdSave.Parameters.Add("@OpenDtlId", Val(.Rows(i)("OpenDtlId")))
                                saveprm = cmdSave.Parameters.Add("@RefBillNo", Trim(.Rows(i)("RefBillNo")))
                                saveprm = cmdSave.Parameters.Add("@RefBillDate", Trim(.Rows(i)("RefBillDate")))
                                saveprm = cmdSave.Parameters.Add("@VoucherDtlId", Val(.Rows(i)("VoucherDtlId")))
                                saveprm = cmdSave.Parameters.Add("@vouchertype", Trim(.Rows(i)("VoucherType")))
                                saveprm = cmdSave.Parameters.Add("@AmtType", Trim(.Rows(i)("AmtType")))
                                saveprm = cmdSave.Parameters.Add("@OpType", Trim(.Rows(i)("OpType")))
                                cmdSave.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As System.NullReferenceException

                End Try

            End If
            ' The commit runs only when no SqlException occurred, so the header and all detail
            ' rows become durable together.
            sqlTran.Commit()
            PaymentReceiptSave = PaymentReceiptId.ToString
        Catch sqlex As SqlClient.SqlException
            ' A SqlException anywhere rolls back the whole receipt and returns the message text in
            ' place of an id. Other exception types propagate after Finally runs.
            sqlTran.Rollback()
            PaymentReceiptSave = sqlex.Message
        Finally
            ' The shared transaction field is cleared and the connection is released on every
            ' path.
            cmdSave = Nothing : saveprm = Nothing : sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one payment receipt through a single stored procedure inside a transaction. On
    ''' success no return value is assigned, so the caller receives Nothing. On a SqlException the
    ''' caller receives the error message.
    ''' </summary>
    <WebMethod> Public Function PaymentReceiptDelete(ByVal Payment_Receipt_Id As Int64) As String
        Dim cmdDelete As SqlCommand
        Dim deleteprm As New SqlParameter
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            cmdDelete = New SqlCommand
            deleteprm = New SqlParameter
            With cmdDelete
                .Connection = SqlCon
                .CommandText = "USP_PAYMENT_RECEIPT_DELETE"
                .CommandType = Data.CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' The Int64 id is passed through Val, so the parameter is sent as a Double holding the
            ' same whole number.
            deleteprm = cmdDelete.Parameters.Add("@Payment_Receipt_Id", Val(Payment_Receipt_Id))
            SqlDataAdap = New SqlDataAdapter(cmdDelete)
            cmdDelete.ExecuteNonQuery()
            sqlTran.Commit()
        Catch sqlex As SqlClient.SqlException
            sqlTran.Rollback()
            PaymentReceiptDelete = sqlex.Message
            ' Exit Function still runs the Finally block below before the method returns.
            Exit Function
        Finally
            deleteprm = Nothing : cmdDelete = Nothing : sqlTran = Nothing
            DisposeConnect()
        End Try

    End Function
    ''' <summary>
    ''' Saves a credit note header and its detail rows in one transaction, in the same
    ''' header-then-children order as PaymentReceiptSave. It returns the id as text, or the SQL
    ''' error message.
    ''' </summary>
    <WebMethod(Description:="Credit Note Save")> Public Function CreditNoteSave(ByVal xmlDoc As System.Xml.XmlDocument) As String
        Dim cmdSave As SqlCommand
        Dim saveprm As New SqlParameter
        Dim ds As New DataSet
        Dim i As Integer
        Dim CreditNoteId As Int64
        ds = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            ' With no tables, nothing is executed, the empty transaction is committed and "0" is
            ' returned.
            If ds.Tables.Count <> 0 Then
                cmdSave = New SqlCommand
                saveprm = New SqlParameter
                With cmdSave
                    .Connection = SqlCon
                    .CommandType = Data.CommandType.StoredProcedure
                    .CommandText = "USP_Credit_Note_Header_Save"
                    .Transaction = sqlTran
                End With
                ' Only the first row of TBS_CREDIT_NOTE_HEADER is saved. A missing table raises
                ' NullReferenceException, which this method does not catch.
                With ds.Tables("TBS_CREDIT_NOTE_HEADER").Rows(0)
                    saveprm = cmdSave.Parameters.Add("@Credit_Note_No", Val(.Item("Credit_Note_No")))
                    saveprm = cmdSave.Parameters.Add("@Credit_Note_Date", Trim(.Item("Credit_Note_Date")))
                    saveprm = cmdSave.Parameters.Add("@Company_Id", Val(.Item("Company_Id")))
                    saveprm = cmdSave.Parameters.Add("@Customer_Id", Val(.Item("Customer_Id")))
                    saveprm = cmdSave.Parameters.Add("@Type", Trim(.Item("Type")))
                    saveprm = cmdSave.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    saveprm = cmdSave.Parameters.Add("@Approve", Trim(.Item("Approve")))
                    saveprm = cmdSave.Parameters.Add("@ApprovedBy", Val(.Item("ApprovedBy")))
                    saveprm = cmdSave.Parameters.Add("@ApprovedDate", Trim(.Item("ApprovedDate")))
                    saveprm = cmdSave.Parameters.Add("@Branch_Id", Val(.Item("Branch_Id")))
                    saveprm = cmdSave.Parameters.Add("@Created_by", Val(.Item("Created_by")))
                    saveprm = cmdSave.Parameters.Add("@Created_on", Trim(.Item("Created_on")))
                    saveprm = cmdSave.Parameters.Add("@Modified_by", Val(.Item("Modified_by")))
                    saveprm = cmdSave.Parameters.Add("@Modified_on", Trim(.Item("Modified_on")))
                    saveprm = cmdSave.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    ' This parameter is added last so that saveprm refers to it after
                    ' ExecuteNonQuery. It sends the posted id and receives the procedure's id as
                    ' Int64.
                    saveprm = cmdSave.Parameters.Add("@Credit_Note_Id", Val(.Item("Credit_Note_Id")))
                    saveprm.Direction = ParameterDirection.InputOutput
                    saveprm.DbType = DbType.Int64
                    cmdSave.ExecuteNonQuery()
                    ' For OpType "New" the new id comes back from the procedure. Any other value
                    ' keeps the posted Credit_Note_Id for the detail rows.
                    If Trim(.Item("OpType")) = "New" Then
                        CreditNoteId = saveprm.Value
                    Else
                        CreditNoteId = Val(.Item("Credit_Note_Id"))
                    End If
                End With
                ' A missing TBS_CREDIT_NOTE_DETAIL table is skipped through the caught
                ' NullReferenceException, leaving only the header to commit.
                Try
                    If ds.Tables("TBS_CREDIT_NOTE_DETAIL").Rows.Count <> 0 Then
                        With ds.Tables("TBS_CREDIT_NOTE_DETAIL")
                            For i = 0 To .Rows.Count - 1
                                cmdSave = New SqlCommand
                                saveprm = New SqlParameter
                                With cmdSave
                                    .Connection = SqlCon
                                    .CommandText = "USP_Credit_Note_Detail_Save"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With
                                ' Each detail row references a sales bill and is linked to the
                                ' header id computed above.
                                saveprm = cmdSave.Parameters.Add("@Credit_Note_Id", Val(CreditNoteId))
                                saveprm = cmdSave.Parameters.Add("@Sales_Bill_Id", Val(.Rows(i)("Sales_Bill_Id")))
                                saveprm = cmdSave.Parameters.Add("@Narration", Trim(.Rows(i)("Narration")))
                                ' The amount is parsed with Val and then formatted as a string
                                ' with modCommon.Gen_Roundoff_Format. The procedure therefore
                                ' receives text shaped by that format pattern rather than the raw
                                ' Double; for example, "125.456" parses to 125.456 before
                                ' formatting.
                                saveprm = cmdSave.Parameters.Add("@Credit_Note_Amount", Format(Val(.Rows(i)("Credit_Note_Amount")), modCommon.Gen_Roundoff_Format))
                                saveprm = cmdSave.Parameters.Add("@OpType", Trim(.Rows(i)("OpType")))
                                cmdSave.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As System.NullReferenceException

                End Try

            End If
            sqlTran.Commit()
            CreditNoteSave = CreditNoteId.ToString
        Catch sqlex As SqlClient.SqlException
            ' A SqlException rolls back the header and every detail row written so far, and
            ' returns the message text.
            sqlTran.Rollback()
            CreditNoteSave = sqlex.Message
        Finally
            cmdSave = Nothing : saveprm = Nothing : sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one credit note through a single stored procedure in a transaction. Success returns
    ''' Nothing because no value is assigned; a SqlException returns its message.
    ''' </summary>
    <WebMethod> Public Function CreditNoteDelete(ByVal Credit_Note_Id As Int64) As String
        Dim cmdDelete As SqlCommand
        Dim deleteprm As New SqlParameter
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            cmdDelete = New SqlCommand
            deleteprm = New SqlParameter
            With cmdDelete
                .Connection = SqlCon
                .CommandText = "USP_CREDIT_NOTE_DELETE"
                .CommandType = Data.CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            deleteprm = cmdDelete.Parameters.Add("@Credit_Note_Id", Val(Credit_Note_Id))
            SqlDataAdap = New SqlDataAdapter(cmdDelete)
            cmdDelete.ExecuteNonQuery()
            sqlTran.Commit()
        Catch sqlex As SqlClient.SqlException
            ' The delete is rolled back before the message is returned. Finally still releases the
            ' connection and clears sqlTran.
            sqlTran.Rollback()
            CreditNoteDelete = sqlex.Message
            Exit Function
        Finally
            deleteprm = Nothing : cmdDelete = Nothing : sqlTran = Nothing
            DisposeConnect()
        End Try

    End Function
End Class
