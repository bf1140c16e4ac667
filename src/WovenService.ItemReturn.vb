Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Xml
Imports CALLAVELLog
Imports Newtonsoft.Json
Imports System.Web.HttpContext
Imports System.Web

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Item Return from Customer"
    ''' <summary>
    ''' Saves a customer item return in one transaction. The header is saved first, and its id, new
    ''' or existing, links five follow-on steps: detail lines, other charges, bill references,
    ''' serial removals and serial additions. Each follow-on table is optional, because an absent
    ''' table only causes a swallowed NullReferenceException. On success the header id is returned
    ''' as text; on failure, the SqlException message.
    ''' </summary>
    <WebMethod(Description:="ItemReturnFromCustomers Save")> _
    Public Function ItemReturnFromCust(ByVal xmlDoc As XmlDocument) As String
        ' HeaderRowIndex is never assigned, so it stays 0 and only the first header row is saved.
        Dim HeaderRowIndex As Long
        Dim cnt As Integer
        Dim cmd As SqlClient.SqlCommand
        ' WarehouseId and SalesId are captured from the header so that both serial steps can use
        ' them, since those steps read only SerialId, ProductId and BranchId from their own rows.
        Dim WarehouseId As Long
        Dim param As New SqlParameter
        Dim lHeader As Long
        Dim SalesId As Long
        Dim ds As New DataSet
        ' cnvtToDs runs before the Try, so a conversion failure is not turned into a returned
        ' message.
        ds = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()

            ' With an empty DataSet, nothing runs, the transaction commits, and lHeader's default
            ' of 0 is returned as "0".
            If ds.Tables.Count <> 0 Then

                cmd = New SqlClient.SqlCommand
                param = New SqlParameter
                With cmd
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "USP_ItemReturnFromCust_Header"
                    .Transaction = sqlTran
                End With
                ' A missing header table throws NullReferenceException here, outside any inner
                ' Try. The call then ends with that exception and no commit.
                With ds.Tables("TBS_Item_RetFromCus_Header").Rows(HeaderRowIndex)
                    param = cmd.Parameters.Add("@Return_no", Val(.Item("Return_no")))
                    ' Trim on a cell first converts the Object to String, which throws
                    ' InvalidCastException for DBNull. Only SqlException is caught, so such a cell
                    ' aborts the whole call.
                    param = cmd.Parameters.Add("@Return_date", Trim(.Item("Return_date")))
                    param = cmd.Parameters.Add("@Company_Id", Val(.Item("Company_Id")))
                    param = cmd.Parameters.Add("@Branch_Id", Val(.Item("Branch_Id")))
                    param = cmd.Parameters.Add("@Customer_id", Val(.Item("Customer_id")))
                    param = cmd.Parameters.Add("@WareHouse_Id", Val(.Item("WareHouse_Id")))
                    WarehouseId = Val(.Item("WareHouse_Id"))
                    param = cmd.Parameters.Add("@Sales_id", Val(.Item("Sales_id")))
                    SalesId = Val(.Item("Sales_id"))
                    param = cmd.Parameters.Add("@Fin_year", Trim(.Item("Fin_year")))
                    param = cmd.Parameters.Add("@Created_by", Val(.Item("Created_by")))
                    param = cmd.Parameters.Add("@Created_on", Trim(.Item("Created_on")))
                    param = cmd.Parameters.Add("@Modified_by", Val(.Item("Modified_by")))
                    param = cmd.Parameters.Add("@Modified_on", Trim(.Item("Modified_on")))
                    param = cmd.Parameters.Add("@CurrencyId", Val(.Item("CurrencyId")))
                    param = cmd.Parameters.Add("@EXCHANGE_RATE", Val(.Item("EXCHANGE_RATE")))
                    param = cmd.Parameters.Add("@VAT_Amount", Val(.Item("VAT_Amount")))
                    param = cmd.Parameters.Add("@Total_Amount", Val(.Item("Total_Amount")))
                    param = cmd.Parameters.Add("@Discount_Amount", Val(.Item("Discount_Amount")))
                    param = cmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    param = cmd.Parameters.Add("@Net_Amount", Val(.Item("Net_Amount")))
                    ' The value is read from the Duty_Amt column and sent as text formatted with
                    ' Gen_Roundoff_Format, not as a number.
                    param = cmd.Parameters.Add("@DutyAmt", Format(Val(.Item("Duty_Amt")), Gen_Roundoff_Format))
                    param = cmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    param = cmd.Parameters.Add("@StateId", Val(.Item("StateId")))
                    param = cmd.Parameters.Add("@PlaceofSupply", Trim(.Item("PlaceofSupply")))
                    param = cmd.Parameters.Add("@StateCode", Trim(.Item("StateCode")))
                    param = cmd.Parameters.Add("@SGSTAmt", Val(.Item("SGSTAmt")))
                    param = cmd.Parameters.Add("@IGSTAmt", Val(.Item("IGSTAmt")))
                    param = cmd.Parameters.Add("@RoundOff", Trim(.Item("RoundOff")))
                    param = cmd.Parameters.Add("@RoundOffAmt", Val(.Item("RoundOffAmt")))
                    param = cmd.Parameters.Add("@RoundOffId", Val(.Item("RoundOffId")))
                    param = cmd.Parameters.Add("@Round_off_status", Trim(.Item("Round_off_status")))
                    param = cmd.Parameters.Add("@SalesBill_id", Val(.Item("SalesBill_id")))
                    param = cmd.Parameters.Add("@OtherCharges", Val(.Item("OtherCharges")))
                    param = cmd.Parameters.Add("@CNType", Trim(.Item("CNType")))
                    param = cmd.Parameters.Add("@OSalesBillNo", Val(.Item("OSalesBillNo")))
                    param = cmd.Parameters.Add("@IGSTApplicable", Trim(.Item("IGSTApplicable")))
                    param = cmd.Parameters.Add("@Return_DiscAmt", Val(.Item("Return_DiscAmt")))
                    param = cmd.Parameters.Add("@Return_Discid", Val(.Item("Return_Discid")))
                    ' Return_Id is added last, so param still refers to it when it is made
                    ' InputOutput Int32 below, and the header procedure can write back the id it
                    ' created.
                    param = cmd.Parameters.Add("@Return_Id", Val(.Item("Return_Id")))

                    param.Direction = ParameterDirection.InputOutput
                    param.DbType = DbType.Int32
                    cmd.ExecuteNonQuery()

                    ' For OpType "New", the id written back by the procedure is used; for any
                    ' other value, the id sent in the row is kept. So a new return sent with
                    ' Return_Id 0 that the procedure numbers 88 gives lHeader 88, and every later
                    ' step links to 88.
                    If Trim(.Item("OpType")) = "New" Then
                        lHeader = param.Value
                    Else
                        lHeader = Val(.Item("Return_Id"))
                    End If
                End With
                Try
                    ' If the DataSet has no table of this name, reading Rows throws
                    ' NullReferenceException. The handler swallows it, and the return is saved
                    ' without detail lines.
                    If ds.Tables("TTBS_Item_RetFromCus_Detail").Rows.Count <> 0 Then
                        With ds.Tables("TTBS_Item_RetFromCus_Detail")
                            For cnt = 0 To .Rows.Count - 1

                                ' A new command for each row keeps every call's parameter list
                                ' limited to that row's values.
                                cmd = New SqlClient.SqlCommand
                                param = New SqlParameter
                                cmd.Connection = SqlCon
                                cmd.CommandText = "USP_ItemReturnFromCust_Details"
                                cmd.CommandType = CommandType.StoredProcedure
                                cmd.Transaction = sqlTran
                                ' Every detail row is tied to lHeader, not to any id of its own.
                                param = cmd.Parameters.Add("@Return_id", Val(lHeader))
                                param = cmd.Parameters.Add("@Product_id", Val(.Rows(cnt)("Product_id")))
                                param = cmd.Parameters.Add("@Pri_Unit_id", Val(.Rows(cnt)("Pri_Unit_id")))
                                param = cmd.Parameters.Add("@Sec_Unit_id", Val(.Rows(cnt)("Sec_Unit_id")))
                                param = cmd.Parameters.Add("@PrimarySold_Qty", Val(.Rows(cnt)("PrimarySold_Qty")))
                                ' Several quantity, rate and percentage values here are sent as
                                ' trimmed text rather than through Val, so their conversion is
                                ' left to the stored procedure's parameter types. The Act, duty
                                ' and tax fields are converted by Val first.
                                param = cmd.Parameters.Add("@SecSold_Qty", Trim(.Rows(cnt)("SecSold_Qty")))
                                param = cmd.Parameters.Add("@RateInAED", Trim(.Rows(cnt)("RateInAED")))
                                param = cmd.Parameters.Add("@Rate", Trim(.Rows(cnt)("Rate")))
                                param = cmd.Parameters.Add("@SecRate", Trim(.Rows(cnt)("SecRate")))
                                param = cmd.Parameters.Add("@VatLed", Trim(.Rows(cnt)("VatLed")))
                                param = cmd.Parameters.Add("@VATPer", Trim(.Rows(cnt)("VATPer")))
                                param = cmd.Parameters.Add("@DiscPer", Trim(.Rows(cnt)("DiscPer")))
                                param = cmd.Parameters.Add("@Amt", Trim(.Rows(cnt)("Amt")))
                                param = cmd.Parameters.Add("@ActUOM_Id", Val(.Rows(cnt)("ActUOM_Id")))
                                param = cmd.Parameters.Add("@ActSold_Qty", Val(.Rows(cnt)("ActSold_Qty")))
                                param = cmd.Parameters.Add("@ActRet_Qty", Val(.Rows(cnt)("ActRet_Qty")))
                                param = cmd.Parameters.Add("@ActRate", Val(.Rows(cnt)("ActRate")))
                                param = cmd.Parameters.Add("@ReturnRate", Val(.Rows(cnt)("ReturnRate")))
                                param = cmd.Parameters.Add("@OpType", Trim(.Rows(cnt)("OpType")))
                                param = cmd.Parameters.Add("@OtherDesc", Trim(.Rows(cnt)("OtherDesc")))
                                param = cmd.Parameters.Add("@DisAmt", Val(.Rows(cnt)("DisAmt")))
                                param = cmd.Parameters.Add("@DutyPer", Val(.Rows(cnt)("DutyPer")))
                                param = cmd.Parameters.Add("@Duty_Id", Val(.Rows(cnt)("Duty_Id")))
                                param = cmd.Parameters.Add("@GSTPer", Val(.Rows(cnt)("GSTPer")))
                                param = cmd.Parameters.Add("@SGSTId", Val(.Rows(cnt)("SGSTId")))
                                param = cmd.Parameters.Add("@SGSTPer", Val(.Rows(cnt)("SGSTPer")))
                                param = cmd.Parameters.Add("@IGSTId", Val(.Rows(cnt)("IGSTId")))
                                param = cmd.Parameters.Add("@IGSTPer", Val(.Rows(cnt)("IGSTPer")))
                                param = cmd.Parameters.Add("@RefDC_No", Trim(.Rows(cnt)("RefDC_No")))
                                param = cmd.Parameters.Add("@PHSNCode", Trim(.Rows(cnt)("PHSNCode")))
                                param = cmd.Parameters.Add("@Sales_Bill_Detail_Id", Val(.Rows(cnt)("Sales_Bill_Detail_Id")))
                                cmd.ExecuteNonQuery()
                            Next
                        End With
                    End If

                Catch ex As System.NullReferenceException

                End Try

                Try
                    ' Other-charge rows follow the same pattern: each becomes one
                    ' USP_ItemReturnFromCust_Other_Save call tied to lHeader, and an absent table
                    ' is skipped.
                    If ds.Tables("tbl_Item_return_customer_Detail_OtherCharges").Rows.Count <> 0 Then
                        With ds.Tables("tbl_Item_return_customer_Detail_OtherCharges")
                            For cnt = 0 To .Rows.Count - 1

                                cmd = New SqlClient.SqlCommand
                                param = New SqlParameter
                                cmd.Connection = SqlCon
                                cmd.CommandText = "USP_ItemReturnFromCust_Other_Save"
                                cmd.CommandType = CommandType.StoredProcedure
                                cmd.Transaction = sqlTran
                                param = cmd.Parameters.Add("@Return_id", Val(lHeader))
                                param = cmd.Parameters.Add("@LedgerId", Val(.Rows(cnt)("LedgerId")))
                                param = cmd.Parameters.Add("@Amount", Val(.Rows(cnt)("Amount")))
                                param = cmd.Parameters.Add("@OpType", Trim(.Rows(cnt)("OpType")))
                                cmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As System.NullReferenceException

                End Try

                Try
                    ' Bill reference rows are saved with one call each, linked to lHeader, and a
                    ' missing table is skipped in the same way.
                    If ds.Tables("tbl_Item_return_customer_BillRef").Rows.Count <> 0 Then
                        With ds.Tables("tbl_Item_return_customer_BillRef")
                            For cnt = 0 To .Rows.Count - 1

                                cmd = New SqlClient.SqlCommand
                                param = New SqlParameter
                                cmd.Connection = SqlCon
                                cmd.CommandText = "USP_ItemReturnFromCust_BillRef_Save"
                                cmd.CommandType = CommandType.StoredProcedure
                                cmd.Transaction = sqlTran
                                param = cmd.Parameters.Add("@Return_id", Val(lHeader))
                                param = cmd.Parameters.Add("@LedgerId", Val(.Rows(cnt)("LedgerId")))
                                param = cmd.Parameters.Add("@BillType", Trim(.Rows(cnt)("BillType")))
                                param = cmd.Parameters.Add("@Sales_Bill_id", Val(.Rows(cnt)("Sales_Bill_id")))
                                param = cmd.Parameters.Add("@Sales_Bill_No", Trim(.Rows(cnt)("Sales_Bill_No")))
                                param = cmd.Parameters.Add("@OpenDtlId", Val(.Rows(cnt)("OpenDtlId")))
                                param = cmd.Parameters.Add("@Remarks", Trim(.Rows(cnt)("Remarks")))
                                param = cmd.Parameters.Add("@Amount", Val(.Rows(cnt)("Amount")))
                                param = cmd.Parameters.Add("@VoucherType", Trim(.Rows(cnt)("VoucherType")))
                                param = cmd.Parameters.Add("@OpType", Trim(.Rows(cnt)("OpType")))
                                cmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As System.NullReferenceException

                End Try

                Try
                    ' Serial removals run before the serial additions below. Unlike the additions,
                    ' they also run when the header OpType is "Delete".
                    If ds.Tables("Tbl_serial_delete").Rows.Count <> 0 Then
                        With ds.Tables("Tbl_serial_delete")
                            For cnt = 0 To .Rows.Count - 1
                                cmd = New SqlClient.SqlCommand
                                param = New SqlParameter
                                cmd.Connection = SqlCon
                                cmd.CommandText = "Usp_ItemReturnFromCust_DELETE"
                                cmd.CommandType = CommandType.StoredProcedure
                                cmd.Transaction = sqlTran
                                param = cmd.Parameters.Add("@Return_Id", Val(lHeader))
                                param = cmd.Parameters.Add("@SerialId", Val(.Rows(cnt)("SerialId")))
                                param = cmd.Parameters.Add("@ProductId", Val(.Rows(cnt)("ProductId")))
                                ' The sales and warehouse values come from the header captured
                                ' earlier, while BranchId comes from each serial row.
                                param = cmd.Parameters.Add("@Sales_id", Val(SalesId))
                                param = cmd.Parameters.Add("@WareHouseId", Val(WarehouseId))
                                param = cmd.Parameters.Add("@BranchId", Val(.Rows(cnt)("BranchId")))
                                cmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As System.NullReferenceException

                End Try


                ' Row 0 is the same row as HeaderRowIndex, since that index stays 0. The
                ' Object-to-String comparison is late-bound: for "Delete" the serial additions are
                ' skipped, and for any other value they run.
                If ds.Tables("TBS_Item_RetFromCus_Header").Rows(0)("OpType") <> "Delete" Then

                    Try
                        If ds.Tables("TblSerialNoHdr").Rows.Count <> 0 Then
                            With ds.Tables("TblSerialNoHdr")
                                For cnt = 0 To .Rows.Count - 1

                                    cmd = New SqlClient.SqlCommand
                                    param = New SqlParameter
                                    cmd.Connection = SqlCon
                                    cmd.CommandText = "Usp_ItemReturnFromCust_SerialNo"
                                    cmd.CommandType = CommandType.StoredProcedure
                                    cmd.Transaction = sqlTran

                                    param = cmd.Parameters.Add("@Return_Id", Val(lHeader))
                                    param = cmd.Parameters.Add("@SerialId", Val(.Rows(cnt)("SerialId")))
                                    param = cmd.Parameters.Add("@ProductId", Val(.Rows(cnt)("ProductId")))
                                    param = cmd.Parameters.Add("@WareHouseId", Val(WarehouseId))
                                    param = cmd.Parameters.Add("@Sales_id", Val(SalesId))
                                    param = cmd.Parameters.Add("@BranchId", Val(.Rows(cnt)("BranchId")))
                                    cmd.ExecuteNonQuery()
                                Next
                            End With
                        End If
                    Catch ex As System.NullReferenceException

                    End Try
                End If
            End If

            ' The commit covers the header and every follow-on step at once; lHeader is then
            ' returned as text, for example "88".
            sqlTran.Commit()
            Return lHeader
        Catch SqlExec As SqlException
            ' Rollback undoes the header and every follow-on call made so far, including a header
            ' just created, so nothing written during this call remains.
            sqlTran.Rollback()
            Return SqlExec.Message
        Finally
            ' Finally runs on every exit path. Clearing the shared sqlTran and calling
            ' DisposeConnect pairs with MakeConnect at the start.
            cmd = Nothing
            param = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region

End Class
