Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Web.Services
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Math
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports System.Web

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    <WebMethod(Description:="Quotation Save")> _
    Public Function QuotationSave(ByVal xmlDoc As XmlDocument) As String
        ' lngHeaderRow is never assigned, so it stays 0 and only the first header row is saved.
        ' lngTbsHeader carries the id that links every child row to the header.
        Dim lngHeaderRow, lngTbsHeader As Long
        Dim intloop As Integer
        Dim Cmd As SqlCommand
        ' myparam is reassigned by every Parameters.Add call, so after a block of adds it points
        ' to the last parameter added.
        Dim myparam As New SqlParameter
        Dim dsTemp As New DataSet
        Dim drow As DataRow

        ' cnvtToDs turns the posted XML into a DataSet. The tables are then looked up by name,
        ' such as TBS_Quotation_Header.
        dsTemp = cnvtToDs(xmlDoc)
        '-----------Transaction should begin here
        Try
            ' The connection is opened before BeginTransaction because the transaction is started
            ' on SqlCon. sqlTran is a class-level field that every command below is bound to, so
            ' the header and child saves commit or roll back together.
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()

            ' With no tables at all, nothing is executed, the empty transaction is committed and
            ' the method returns "0", the default value of lngTbsHeader.
            If dsTemp.Tables.Count <> 0 Then

                '-----------Table-1
                'Quotation Header
                '-----------------

                Cmd = New SqlCommand
                myparam = New SqlParameter

                With Cmd
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "USP_Quotation_Header_Save" 'Stored proc name 
                    .Transaction = sqlTran
                End With

                ' The header row is fetched by table name. A missing column throws an exception
                ' that is not a SqlException, so it is not caught by this method.
                drow = dsTemp.Tables("TBS_Quotation_Header").Rows(lngHeaderRow)
                With drow
                    ' Val parses the leading number of a value and gives 0 for text without one,
                    ' so " 12.50 " becomes 12.5 and "" becomes 0. Trim sends text as a trimmed
                    ' string. The SQL type of each parameter is inferred from the .NET value: a
                    ' Double for Val and a string for Trim.
                    myparam = Cmd.Parameters.Add("@Quotation_No", Val(.Item("Quotation_No")))
                    myparam = Cmd.Parameters.Add("@Quotation_Date", Trim(.Item("Quotation_Date")))
                    myparam = Cmd.Parameters.Add("@Company_Id", Val(.Item("Company_Id")))
                    myparam = Cmd.Parameters.Add("@Bank_Id", Val(.Item("Bank_Id")))
                    myparam = Cmd.Parameters.Add("@Customer_Id", Val(.Item("Customer_Id")))
                    myparam = Cmd.Parameters.Add("@Branch_Id", Val(.Item("Branch_Id")))
                    myparam = Cmd.Parameters.Add("@RefNo", Trim(.Item("RefNo")))
                    myparam = Cmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))  'required
                    myparam = Cmd.Parameters.Add("@Payment", Trim(.Item("Payment")))
                    myparam = Cmd.Parameters.Add("@Delivery", Trim(.Item("Delivery")))
                    myparam = Cmd.Parameters.Add("@Tax", Trim(.Item("Tax")))
                    myparam = Cmd.Parameters.Add("@Created_by", Val(.Item("Created_by")))
                    myparam = Cmd.Parameters.Add("@Created_on", Trim(.Item("Created_on")))
                    myparam = Cmd.Parameters.Add("@Modified_by", Val(.Item("Modified_by")))
                    myparam = Cmd.Parameters.Add("@Modified_on", Trim(.Item("Modified_on")))
                    myparam = Cmd.Parameters.Add("@EXCHANGE_RATE", Trim(.Item("EXCHANGE_RATE")))  'required
                    myparam = Cmd.Parameters.Add("@TotalAmount", Trim(.Item("TotalAmount")))
                    myparam = Cmd.Parameters.Add("@VatAmount", Trim(.Item("VatAmount")))
                    myparam = Cmd.Parameters.Add("@SalesMan_Id", Trim(.Item("SalesMan_Id")))
                    myparam = Cmd.Parameters.Add("@NetAmount", Trim(.Item("NetAmount")))
                    ' Column names and procedure parameter names differ here: the OtherChargers
                    ' column feeds @OtherCharger and OtherChargersAED feeds @OtherChargerAEd.
                    myparam = Cmd.Parameters.Add("@OtherCharger", Val(.Item("OtherChargers")))
                    myparam = Cmd.Parameters.Add("@OtherChargerAEd", Val(.Item("OtherChargersAED")))
                    myparam = Cmd.Parameters.Add("@Approve", Trim(.Item("Approve")))
                    myparam = Cmd.Parameters.Add("@ApproveDate", Trim(.Item("ApproveDate")))
                    myparam = Cmd.Parameters.Add("@Approve_By", Val(.Item("Approve_By")))
                    myparam = Cmd.Parameters.Add("@DiscAmt", Val(.Item("DiscAmt")))
                    myparam = Cmd.Parameters.Add("@DutyAmt", Val(.Item("DutyAmt")))
                    myparam = Cmd.Parameters.Add("@QuoType", Trim(.Item("QuoType")))
                    myparam = Cmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    myparam = Cmd.Parameters.Add("@CurrencyId", Val(.Item("CurrencyId")))
                    myparam = Cmd.Parameters.Add("@StateId", Val(.Item("StateId")))
                    myparam = Cmd.Parameters.Add("@PlaceofSupply", Trim(.Item("PlaceofSupply")))
                    myparam = Cmd.Parameters.Add("@StateCode", Trim(.Item("StateCode")))
                    myparam = Cmd.Parameters.Add("@SGSTAmt", Val(.Item("SGSTAmt")))
                    myparam = Cmd.Parameters.Add("@IGSTAmt", Val(.Item("IGSTAmt")))
                    myparam = Cmd.Parameters.Add("@cusbranchId", Val(.Item("cusbranchId")))
                    myparam = Cmd.Parameters.Add("@department", Trim(.Item("department")))
                    myparam = Cmd.Parameters.Add("@CRMquoId", Val(.Item("CRMquoId")))
                    myparam = Cmd.Parameters.Add("@RoundOff", Trim(.Item("RoundOff")))
                    myparam = Cmd.Parameters.Add("@RoundOffAmt", Val(.Item("RoundOffAmt")))
                    myparam = Cmd.Parameters.Add("@BillDisc", Val(.Item("BillDisc")))
                    myparam = Cmd.Parameters.Add("@ContactPerson", Trim(.Item("ContactPerson")))
                    myparam = Cmd.Parameters.Add("@ContactNo", Trim(.Item("ContactNo")))
                    myparam = Cmd.Parameters.Add("@ComContactPerson", Trim(.Item("ComContactPerson")))
                    myparam = Cmd.Parameters.Add("@ComContactNo", Trim(.Item("ComContactNo")))

                    myparam = Cmd.Parameters.Add("@Fiscal_Year", Trim(.Item("Fiscal_Year")))
                    myparam = Cmd.Parameters.Add("@IGSTApplicable", Trim(.Item("IGSTApplicable")))
                    myparam = Cmd.Parameters.Add("@Round_off_status", Trim(.Item("Round_off_status")))

                    ' @Quotation_Id must stay the last parameter added, because myparam is read
                    ' after ExecuteNonQuery to get the id the procedure writes back. It sends the
                    ' posted id in and is typed Int32 for the round trip.
                    myparam = Cmd.Parameters.Add("@Quotation_Id", Val(.Item("Quotation_Id")))
                    myparam.Direction = ParameterDirection.InputOutput
                    myparam.DbType = DbType.Int32

                End With

                Cmd.ExecuteNonQuery()

                ' For OpType "New" the id comes from the output parameter. For any other value the
                ' posted id is reused, so an OpType other than New with Quotation_Id 57 links all
                ' children to 57. The test is an exact, case-sensitive match after trimming.
                If Trim(drow.Item("OpType")) = "New" Then
                    lngTbsHeader = myparam.Value
                Else
                    lngTbsHeader = Val(drow.Item("Quotation_Id"))
                End If

                drow = Nothing

                ' If the posted XML has no TBS_Quotation_Detail table, the name lookup yields
                ' Nothing and reading Rows raises NullReferenceException. This Try then ends
                ' without saving details, while the header save still commits.
                Try '------Table-2
                    'Quotation detail
                    '----------------
                    If dsTemp.Tables("TBS_Quotation_Detail").Rows.Count <> 0 Then
                        With dsTemp.Tables("TBS_Quotation_Detail")
                            ' Each detail row gets its own stored-procedure call on a fresh
                            ' command in the same transaction, passing that row's own OpType.
                            For intloop = 0 To .Rows.Count - 1
                                Cmd = New SqlCommand
                                myparam = New SqlParameter
                                With Cmd
                                    .Connection = SqlCon
                                    .CommandText = "USP_Quotation_Detail_Save"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With

                                ' Every detail row is linked to the header id worked out above,
                                ' not to any id stored in the detail row itself.
                                myparam = Cmd.Parameters.Add("@Quotation_Id", Val(lngTbsHeader))

                                myparam = Cmd.Parameters.Add("@Product_Details_Id", Val(.Rows(intloop).Item("Product_Details_Id")))
                                myparam = Cmd.Parameters.Add("@UOM_Id", Val(.Rows(intloop).Item("UOM_Id")))
                                myparam = Cmd.Parameters.Add("@Rate", Val(.Rows(intloop).Item("Rate")))
                                myparam = Cmd.Parameters.Add("@RateinAED", Val(.Rows(intloop).Item("RateinAED")))
                                myparam = Cmd.Parameters.Add("@Quantity", Val(.Rows(intloop).Item("Quantity")))
                                myparam = Cmd.Parameters.Add("@Vat_Percentage", Val(.Rows(intloop).Item("Vat_Percentage")))
                                myparam = Cmd.Parameters.Add("@Amount", Val(.Rows(intloop).Item("Amount")))
                                myparam = Cmd.Parameters.Add("@OpType", Trim(.Rows(intloop).Item("OpType")))

                                myparam = Cmd.Parameters.Add("@OtherDesc", Trim(.Rows(intloop).Item("OtherDesc")))
                                myparam = Cmd.Parameters.Add("@UOMtype", Trim(.Rows(intloop).Item("UOMtype")))
                                myparam = Cmd.Parameters.Add("@DisPer", Val(.Rows(intloop).Item("DisPer")))
                                myparam = Cmd.Parameters.Add("@DisAmt", Val(.Rows(intloop).Item("DisAmt")))
                                ' The detail columns DutyPer and Duty_Id feed the procedure's
                                ' @ExcisePer and @ExciseId parameters.
                                myparam = Cmd.Parameters.Add("@ExcisePer", Val(.Rows(intloop).Item("DutyPer")))
                                myparam = Cmd.Parameters.Add("@ExciseId", Val(.Rows(intloop).Item("Duty_Id")))

                                myparam = Cmd.Parameters.Add("@TaxId", Val(.Rows(intloop).Item("TaxId")))
                                myparam = Cmd.Parameters.Add("@GSTPer", Val(.Rows(intloop).Item("GSTPer")))
                                myparam = Cmd.Parameters.Add("@SGSTId", Val(.Rows(intloop).Item("SGSTId")))
                                myparam = Cmd.Parameters.Add("@SGSTPer", Val(.Rows(intloop).Item("SGSTPer")))
                                myparam = Cmd.Parameters.Add("@IGSTId", Val(.Rows(intloop).Item("IGSTId")))
                                myparam = Cmd.Parameters.Add("@IGSTPer", Val(.Rows(intloop).Item("IGSTPer")))
                                myparam = Cmd.Parameters.Add("@Withimg", Trim(.Rows(intloop).Item("Withimg")))
                                myparam = Cmd.Parameters.Add("@MRP_Rate", Val(.Rows(intloop).Item("MRP_Rate")))
                                Cmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As System.NullReferenceException
                End Try


                ' This block follows the same pattern as the detail block: a missing
                ' TBS_Quoatation_OtherCharges table is skipped through the caught
                ' NullReferenceException.
                Try '------Table-3
                    'Quotation other
                    '----------------
                    If dsTemp.Tables("TBS_Quoatation_OtherCharges").Rows.Count <> 0 Then
                        With dsTemp.Tables("TBS_Quoatation_OtherCharges")
                            For intloop = 0 To .Rows.Count - 1
                                Cmd = New SqlCommand
                                myparam = New SqlParameter
                                With Cmd
                                    .Connection = SqlCon
                                    .CommandText = "USP_Quotation_Other_Save"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With

                                ' Each other-charge row is linked to the same header id and passes
                                ' its ledger, amount and own OpType.
                                myparam = Cmd.Parameters.Add("@Quotation_Id", Val(lngTbsHeader))
                                myparam = Cmd.Parameters.Add("@LedgerId", Val(.Rows(intloop).Item("LedgerId")))
                                myparam = Cmd.Parameters.Add("@Amount", Val(.Rows(intloop).Item("Amount")))
                                myparam = Cmd.Parameters.Add("@OpType", Trim(.Rows(intloop).Item("OpType")))

                                Cmd.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As System.NullReferenceException
                End Try

            End If

            ' The commit is reached only if no SqlException occurred. It makes the header, details
            ' and other charges durable together.
            sqlTran.Commit()

            ' On success the id is returned as text, for example "57". Callers can tell success
            ' from failure only by the content of the returned string.
            QuotationSave = CStr(lngTbsHeader)

        Catch e As SqlException
            ' A SqlException in the header, detail or other-charge saves rolls back everything
            ' written in this call and returns the server's message instead of an id. Other
            ' exception types are not caught here and propagate after Finally runs.
            sqlTran.Rollback()
            QuotationSave = e.Message
            Exit Function
        Finally
            ' Finally runs on every path, including the Exit Function above. It clears the shared
            ' sqlTran and hands the connection to DisposeConnect.
            Cmd = Nothing
            myparam = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

End Class
