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
    <WebMethod(Description:=" Purchase Save")> _
    Public Function POSave(ByVal xmlDoc As XmlDocument) As String
        Dim POsqlCmd As SqlCommand
        Dim Sparam As New SqlParameter
        Dim POId As Long
        Dim PODetailDs As New DataSet
        Dim PODetailRow As DataRow
        Dim i As Integer
        '============================================================================
        Dim POIndex As Long
        '============================================================================
        PODetailDs = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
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
                    PODetailRow = .Rows.Item(POIndex)
                    Sparam = POsqlCmd.Parameters.Add("@PO_No", Val(PODetailRow("PO_No")))
                    Sparam = POsqlCmd.Parameters.Add("@PO_Date", Trim(PODetailRow("PO_Date")))
                    Sparam = POsqlCmd.Parameters.Add("@Company_Id", Val(PODetailRow("Company_Id")))
                    Sparam = POsqlCmd.Parameters.Add("@Supplier_Id", Val(PODetailRow("Supplier_Id")))
                    Sparam = POsqlCmd.Parameters.Add("@Remarks", Trim(PODetailRow("Remarks")))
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
                    Sparam = POsqlCmd.Parameters.Add("@PO_Id", Val(PODetailRow("PO_Id")))
                    Sparam.Direction = ParameterDirection.InputOutput
                    Sparam.DbType = DbType.Int32
                End With
                POsqlCmd.ExecuteNonQuery()

                If Trim(PODetailRow("OpType")) = "New" Then
                    POId = Sparam.Value
                Else
                    POId = Val(PODetailRow("PO_Id"))
                End If

                PODetailRow = Nothing

                '--------------------------------- Detail Save -----------------------------------
                Try
                    If Not PODetailDs.Tables("TBS_PO_Detail").Rows.Count = 0 Then
                        With PODetailDs.Tables("TBS_PO_Detail")
                            For i = 0 To .Rows.Count - 1
                                POsqlCmd = New SqlCommand
                                Sparam = New SqlParameter
                                POsqlCmd.Connection = Me.SqlCon
                                POsqlCmd.CommandText = "USP_PO_Detail_Save"
                                POsqlCmd.CommandType = CommandType.StoredProcedure
                                POsqlCmd.Transaction = sqlTran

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
            Return (POId)

        Catch ex As SqlException
            sqlTran.Rollback()
            Return (ex.Message)

        Finally
            POsqlCmd = Nothing
            Sparam = Nothing
            sqlTran = Nothing
            Me.DisposeConnect()
        End Try
    End Function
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
            Sparam = POsqlCmd.Parameters.Add("@PO_Id", Val(PO_Id))
            SqlDataAdap = New SqlDataAdapter(POsqlCmd)
            POsqlCmd.ExecuteNonQuery()
            sqlTran.Commit()

        Catch ex As SqlException
            sqlTran.Rollback()
            Return (ex.Message)
        Finally
            Sparam = Nothing
            POsqlCmd = Nothing
            sqlTran = Nothing
            Me.DisposeConnect()
        End Try
    End Function

#End Region

    <WebMethod(Description:="Bill Payment Save")> _
Public Function BillPaymentSave(ByVal xmlDoc As XmlDocument) As String
        Dim POsqlCmd As SqlCommand
        Dim Sparam As New SqlParameter
        Dim BillPaymentId As Long
        Dim BillPaymentDs As New DataSet
        Dim PODetailRow As DataRow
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
                POsqlCmd = New SqlCommand
                Sparam = New SqlParameter
                With POsqlCmd
                    .Connection = Me.SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "USP_Bill_Payment_Header_Save"
                    .Transaction = sqlTran
                End With
                With BillPaymentDs.Tables("TBS_Bill_Payment_Header")
                    PODetailRow = .Rows.Item(HeaderIndex)
                    Sparam = POsqlCmd.Parameters.Add("@Bill_Payment_No", Val(PODetailRow("Bill_Payment_No")))
                    Sparam = POsqlCmd.Parameters.Add("@Bill_Payment_Date", Trim(PODetailRow("Bill_Payment_Date")))
                    Sparam = POsqlCmd.Parameters.Add("@Company_Id", Val(PODetailRow("Company_Id")))
                    Sparam = POsqlCmd.Parameters.Add("@Supplier_Id", Val(PODetailRow("Supplier_Id")))
                    Sparam = POsqlCmd.Parameters.Add("@Mode_Of_Payment", Trim(PODetailRow("Mode_Of_Payment")))
                    Sparam = POsqlCmd.Parameters.Add("@Bill_Payment_Amount", Val(PODetailRow("Bill_Payment_Amount")))
                    Sparam = POsqlCmd.Parameters.Add("@Mode_Of_Payment_No", Trim(PODetailRow("Mode_Of_Payment_No")))
                    Sparam = POsqlCmd.Parameters.Add("@Mode_Of_Payment_Date", Trim(PODetailRow("Mode_Of_Payment_Date")))
                    Sparam = POsqlCmd.Parameters.Add("@Bank_Name", Trim(PODetailRow("Bank_Name")))
                    Sparam = POsqlCmd.Parameters.Add("@Remarks", Trim(PODetailRow("Remarks")))
                    Sparam = POsqlCmd.Parameters.Add("@Branch_Id", Val(PODetailRow("Branch_Id")))
                    Sparam = POsqlCmd.Parameters.Add("@BankId", Val(PODetailRow("BankId")))
                    Sparam = POsqlCmd.Parameters.Add("@AgainstBill", Trim(PODetailRow("AgainstBill")))
                    Sparam = POsqlCmd.Parameters.Add("@PDC", Trim(PODetailRow("PDC")))
                    Sparam = POsqlCmd.Parameters.Add("@PdcDate", Trim(PODetailRow("PdcDate")))
                    Sparam = POsqlCmd.Parameters.Add("@PaymentReq_Id", Val(PODetailRow("PaymentReq_Id")))
                    Sparam = POsqlCmd.Parameters.Add("@PaymentReqDate", Trim(PODetailRow("PaymentReqDate")))
                    Sparam = POsqlCmd.Parameters.Add("@Created_by", Val(PODetailRow("Created_by")))
                    Sparam = POsqlCmd.Parameters.Add("@Created_on", Trim(PODetailRow("Created_on")))
                    Sparam = POsqlCmd.Parameters.Add("@Modified_by", Val(PODetailRow("Modified_by")))
                    Sparam = POsqlCmd.Parameters.Add("@Modified_on", Trim(PODetailRow("Modified_on")))
                    Sparam = POsqlCmd.Parameters.Add("@Fiscal_Year", Trim(PODetailRow("Fiscal_Year")))
                    Sparam = POsqlCmd.Parameters.Add("@Paymode", Trim(PODetailRow("Paymode")))
                    Sparam = POsqlCmd.Parameters.Add("@OpType", Trim(PODetailRow("OpType")))
                    Sparam = POsqlCmd.Parameters.Add("@Bill_Payment_Id", Val(PODetailRow("Bill_Payment_Id")))
                    Sparam.Direction = ParameterDirection.InputOutput
                    Sparam.DbType = DbType.Int64
                End With
                POsqlCmd.ExecuteNonQuery()

                If Trim(PODetailRow("OpType")) = "New" Then
                    BillPaymentId = Sparam.Value
                Else
                    BillPaymentId = Val(PODetailRow("Bill_Payment_Id"))

                End If

                PODetailRow = Nothing
                '--------------------------------- Detail Save -----------------------------------
                Try
                    If Not BillPaymentDs.Tables("TBS_Bill_Payment_Detail").Rows.Count = 0 Then
                        With BillPaymentDs.Tables("TBS_Bill_Payment_Detail")
                            For i = 0 To .Rows.Count - 1
                                POsqlCmd = New SqlCommand
                                Sparam = New SqlParameter
                                POsqlCmd.Connection = Me.SqlCon
                                POsqlCmd.CommandText = "USP_Bill_Payment_Detail_Save"
                                POsqlCmd.CommandType = CommandType.StoredProcedure
                                POsqlCmd.Transaction = sqlTran
                                Sparam = POsqlCmd.Parameters.Add("@Bill_Payment_Id", Val(BillPaymentId))
                                Sparam = POsqlCmd.Parameters.Add("@Ledger_id", Val(.Rows(i)("Ledger_id")))
                                Sparam = POsqlCmd.Parameters.Add("@PO_Receipt_Id", Val(.Rows(i)("PO_Receipt_Id")))
                                Sparam = POsqlCmd.Parameters.Add("@JVDtlId", Val(.Rows(i)("JVDtlId")))
                                Sparam = POsqlCmd.Parameters.Add("@Bill_Amount_Paid", Val(.Rows(i)("Bill_Amount_Paid")))
                                Sparam = POsqlCmd.Parameters.Add("@Particulars", Trim(.Rows(i)("Particulars")))
                                Sparam = POsqlCmd.Parameters.Add("@BillType", Trim(.Rows(i)("BillType")))
                                Sparam = POsqlCmd.Parameters.Add("@OpenDtlId", Val(.Rows(i)("OpenDtlId")))
                                Sparam = POsqlCmd.Parameters.Add("@RefBillNo", Trim(.Rows(i)("RefBillNo")))
                                Sparam = POsqlCmd.Parameters.Add("@RefBillDate", Trim(.Rows(i)("RefBillDate")))
                                Sparam = POsqlCmd.Parameters.Add("@VoucherDtlId", Val(.Rows(i)("VoucherDtlId")))
                                Sparam = POsqlCmd.Parameters.Add("@vouchertype", Trim(.Rows(i)("VoucherType")))
                                Sparam = POsqlCmd.Parameters.Add("@AmtType", Trim(.Rows(i)("AmtType")))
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
            Return (BillPaymentId)

        Catch ex As SqlException
            sqlTran.Rollback()
            Return (ex.Message)

        Finally
            POsqlCmd = Nothing
            Sparam = Nothing
            sqlTran = Nothing
            Me.DisposeConnect()
        End Try
    End Function

End Class
