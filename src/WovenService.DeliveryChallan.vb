Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.DataVisualization
Imports System.Data
Imports Newtonsoft.Json


Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Delivery_Chellan_Save------DCS"
    ''' <summary>
    ''' Saves a delivery challan header and then its optional detail, e-way bill, serial-delete and
    ''' serial-save rows in one transaction. It returns the challan id as text, or the SQL error
    ''' message. The header must be saved first because every later step is keyed by the id it
    ''' yields.
    ''' </summary>
    <WebMethod(Description:="Delivery Chellan Save")> _
    Public Function DeliveryChellanSave(ByVal xmlDoc As XmlDocument) As String
        Dim sqlcmd_Chellan As SqlCommand
        Dim SqlParam_Chellan As New SqlParameter
        Dim ds As New DataSet
        Dim rows As DataRow
        ' erow is reused as the loop index by every child section below.
        Dim erow As Integer
        ' Holds the id that links each child row to the header, and is also the value returned to
        ' the caller.
        Dim Delivery_Chellan_Id As Long

        ' cnvtToDs runs before the Try, so a conversion failure leaves the method before any
        ' connection is opened.
        ds = cnvtToDs(xmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            ' An empty DataSet skips all saves. The transaction commits with nothing in it, and
            ' the caller receives "0", the default of Delivery_Chellan_Id.
            If ds.Tables.Count = 0 Then
            Else
                sqlcmd_Chellan = New SqlCommand
                SqlParam_Chellan = New SqlParameter
                With sqlcmd_Chellan
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "USP_Delivery_Chellan_Header_Save"
                    .Transaction = sqlTran
                End With
                ' i is never assigned, so it stays 0 and only the first header row is read.
                Dim i As Long
                ' The header table is required. If it is missing, the NullReferenceException is
                ' not caught by this method and propagates after Finally has run.
                rows = ds.Tables("TBS_Delivery_Chellan_Header").Rows(i)
                ' Each Add infers the SQL type from its value. Trim results go as strings and Val
                ' results go as Double, with text lacking a leading number becoming 0.
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Delivery_Chellan_Date", Trim(rows.Item("Delivery_Chellan_Date")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Delivery_Chellan_No", Val(rows.Item("Delivery_Chellan_No")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Company_Id", Val(rows.Item("Company_Id")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Customer_Id", Val(rows.Item("Customer_Id")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Warehouse_Id", Val(rows.Item("Warehouse_Id")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Branch_Id", Val(rows.Item("Branch_Id")))
                Dim Branchid As Long
                Branchid = Val(rows.Item("Branch_Id"))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Remarks", Trim(rows.Item("Remarks")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Total_Amount", Val(rows.Item("Total_Amount")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Type", Trim(rows.Item("Type")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@CBranch_Id", Val(rows.Item("CBranch_Id")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Created_by", Val(rows.Item("Created_by")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Created_on", Trim(rows.Item("Created_on")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Modified_by", Val(rows.Item("Modified_by")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Modified_on", Trim(rows.Item("Modified_on")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Fiscal_Year", Trim(rows.Item("Fiscal_Year")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Department", Trim(rows.Item("Department")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@OpType", Trim(rows.Item("OpType")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Consignee_Id", Val(rows.Item("Consignee_Id")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Order_Id", Val(rows.Item("Order_Id")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Currency_Id", Val(rows.Item("Currency_Id")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@DeliveryNote", Trim(rows.Item("DeliveryNote")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@DeliveryType", Trim(rows.Item("DeliveryType")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Order_Ref_Num", Trim(rows.Item("Order_Ref_Num")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Order_Ref_date", Trim(rows.Item("Order_Ref_date")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@EXCHANGE_RATE", Val(rows.Item("EXCHANGE_RATE")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Add1", Trim(rows.Item("Add1")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Add2", Trim(rows.Item("Add2")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@DC_PO_NO", Trim(rows.Item("DC_PO_NO")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@DC_PO_Date", Trim(rows.Item("DC_PO_Date")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@RoundOff", Trim(rows.Item("RoundOff")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@RoundOffAmt", Val(rows.Item("RoundOffAmt")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@CPerson", Trim(rows.Item("CPerson")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@CContactNo", Trim(rows.Item("CContactNo")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@OrderedBy", Trim(rows.Item("OrderedBy")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@DispatchedBy", Trim(rows.Item("DispatchedBy")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Get_Product_From_Pi", Trim(rows.Item("Get_Product_From_Pi")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Get_Product_From_Quotation", Trim(rows.Item("Get_Product_From_Quotation")))
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Round_off_status", Trim(rows.Item("Round_off_status")))
                ' The id parameter is added last so SqlParam_Chellan still refers to it. It
                ' becomes an Int32 in/out parameter that the procedure can fill for a new challan.
                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Delivery_Chellan_Id", Val(rows.Item("Delivery_Chellan_Id")))
                SqlParam_Chellan.Direction = ParameterDirection.InputOutput
                SqlParam_Chellan.DbType = DbType.Int32
                sqlcmd_Chellan.ExecuteNonQuery()
                ' For OpType "New", the id comes back from the procedure through the in/out
                ' parameter. For other values, it is the id that was sent in. For example, an edit
                ' of challan 57 keeps 57, and all child rows below are written against it.
                If Trim(rows.Item("OpType")) = "New" Then
                    Delivery_Chellan_Id = CType(SqlParam_Chellan.Value, Long)
                Else
                    Delivery_Chellan_Id = Val(rows.Item("Delivery_Chellan_Id"))
                End If

                'Detail table
                Try
                    ' Each child section sits in its own Try that swallows NullReferenceException.
                    ' An absent table (the Tables indexer gives Nothing) is therefore skipped,
                    ' while the other sections still run.
                    If ds.Tables("TBS_Delivery_Chellan_Detail").Rows.Count = 0 Then
                    Else
                        With ds.Tables("TBS_Delivery_Chellan_Detail")
                            For erow = 0 To .Rows.Count - 1
                                ' A fresh command per row keeps parameters from earlier rows out
                                ' of each call.
                                sqlcmd_Chellan = New SqlCommand
                                SqlParam_Chellan = New SqlParameter
                                With sqlcmd_Chellan
                                    .Connection = SqlCon
                                    .CommandText = "USP_Delivery_Chellan_Detail_Save"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With

                                ' Every detail row is tied to the header id resolved above, not to
                                ' any id carried in the detail table itself.
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Delivery_Chellan_Id", Val(Delivery_Chellan_Id))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Order_Id", Val(.Rows(erow)("Order_Id")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Product_Details_Id", Val(.Rows(erow)("Product_Details_Id")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@UOM_Id", Val(.Rows(erow)("UOM_Id")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Quantity", Val(.Rows(erow)("Quantity")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@OrderedQty", Val(.Rows(erow)("OrderedQty")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Rate", Val(.Rows(erow)("Rate")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@OpType", Trim(.Rows(erow)("OpType")))
                                'Primary qty n uom
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@PriUOM_Id", Trim(.Rows(erow)("PriUOM_Id")))
                                ' The primary-unit quantity and rate fields are sent as trimmed
                                ' strings rather than through Val, so any conversion to numbers is
                                ' left to the procedure.
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@PriQuantity", Trim(.Rows(erow)("PriQuantity")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@PriOrderedQty", Trim(.Rows(erow)("PriOrderedQty")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@PriRate", Trim(.Rows(erow)("PriRate")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@ConQty", Trim(.Rows(erow)("ConQty")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@OtherDesc", Trim(.Rows(erow)("OtherDesc")))
                                ' The Act_ fields, the sales invoice id, discount, sales order
                                ' line and balance quantity go through Val, so blank or
                                ' non-numeric values arrive as 0.
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Act_UOM", Val(.Rows(erow)("Act_UOM")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Act_Rate", Val(.Rows(erow)("Act_Rate")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Act_Qty", Val(.Rows(erow)("Act_Qty")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Act_SOQty", Val(.Rows(erow)("Act_SOQty")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Act_DelQty", Val(.Rows(erow)("Act_DelQty")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@SalesInv_Id", Val(.Rows(erow)("SalesInv_Id")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Discount", Val(.Rows(erow)("Discount")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@So_dtl_Id", Val(.Rows(erow)("So_dtl_Id")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@BalanceQty", Val(.Rows(erow)("BalanceQty")))
                                '<----------Added on 09/09/2020 for hsn code field--------->
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@PHSNCode", Trim(.Rows(erow)("PHSNCode")))
                                '<----------Added on 09/09/2020 for hsn code field--------->

                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@MRP_Rate", Val(.Rows(erow)("MRP_Rate")))
                                ' An SqlException from any detail row jumps to the outer Catch.
                                ' Because all commands share sqlTran, that also rolls back the
                                ' header.
                                sqlcmd_Chellan.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As NullReferenceException
                End Try
                'End Detail table

                ' eway bill detail save starts --13-01-2022
                Try
                    ' E-way bill rows are saved against the same challan id. Distance and SubType
                    ' are made numeric by Val, while the transport and dispatch address fields are
                    ' trimmed text.
                    If ds.Tables("DCEwbDtls").Rows.Count = 0 Then
                    Else
                        With ds.Tables("DCEwbDtls")
                            For erow = 0 To .Rows.Count - 1
                                sqlcmd_Chellan = New SqlCommand
                                SqlParam_Chellan = New SqlParameter
                                With sqlcmd_Chellan
                                    .Connection = SqlCon
                                    .CommandText = "USP_DC_EWaybill_DEtails"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With
                                'Insert EwbDtls Table
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Delivery_Chellan_Id", Val(Delivery_Chellan_Id))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@TransId", Trim(.Rows(erow)("TransId")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@TransName", Trim(.Rows(erow)("TransName")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@TransMode", Trim(.Rows(erow)("TransMode")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Distance", Val(.Rows(erow)("Distance")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@TransDocNo", Trim(.Rows(erow)("TransDocNo")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@TransDocDt", Trim(.Rows(erow)("TransDocDt")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@VehNo", Trim(.Rows(erow)("VehNo")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@VehType", Trim(.Rows(erow)("VehType")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@SupplyType", Trim(.Rows(erow)("SupplyType")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@SubType", Val(.Rows(erow)("SubType")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@Active", Trim(.Rows(erow)("Active")))
                                'PinCode==10/01/2022
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@PinCode", Trim(.Rows(erow)("PinCode")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@DisCityName", Trim(.Rows(erow)("DisCityName")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@DisStateName", Trim(.Rows(erow)("DisStateName")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@DisStateCode", Trim(.Rows(erow)("DisStateCode")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@OpType", Trim(.Rows(erow)("OpType")))
                                sqlcmd_Chellan.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As NullReferenceException
                End Try
                ' eway bill detail save ends--13-01-2022
                '-----------------------------For delete the serial no-------------------------------------------
                Try
                    ' Serial deletions run before the serial saves below, so a serial listed in
                    ' both tables is passed to the delete procedure first and to the save
                    ' procedure second.
                    If ds.Tables("Tbl_serial_delete").Rows.Count = 0 Then
                    Else
                        With ds.Tables("Tbl_serial_delete")
                            For erow = 0 To .Rows.Count - 1
                                sqlcmd_Chellan = New SqlCommand
                                SqlParam_Chellan = New SqlParameter
                                With sqlcmd_Chellan
                                    .Connection = SqlCon
                                    .CommandText = "USP_DC_SERIAL_DELETE"
                                    .CommandType = CommandType.StoredProcedure
                                    .Transaction = sqlTran
                                End With
                                ' These rows carry no challan id. Each one is identified only by
                                ' serial, product and branch.
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@SerialId", Val(.Rows(erow)("SerialId")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@ProductId", Val(.Rows(erow)("ProductId")))
                                SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@BranchId", Val(.Rows(erow)("BranchId")))
                                ' Rows listed here are sent to the delete procedure whatever the
                                ' header OpType is.
                                sqlcmd_Chellan.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As NullReferenceException
                End Try
                ' When the header OpType is "Delete", the serial save step is skipped entirely,
                ' while the serial delete step above still runs. The header table is known to
                ' exist here because its first row was already read.
                If ds.Tables("TBS_Delivery_Chellan_Header").Rows(0)("OpType") <> "Delete" Then
                    Try
                        ' TblSerialNoHdr is optional in the same way as the other child tables.
                        If ds.Tables("TblSerialNoHdr").Rows.Count = 0 Then
                        Else
                            With ds.Tables("TblSerialNoHdr")
                                For erow = 0 To .Rows.Count - 1
                                    sqlcmd_Chellan = New SqlCommand
                                    SqlParam_Chellan = New SqlParameter
                                    With sqlcmd_Chellan
                                        .Connection = SqlCon
                                        .CommandText = "Usp_Serial_DC_save"
                                        .CommandType = CommandType.StoredProcedure
                                        .Transaction = sqlTran
                                    End With
                                    ' Each serial is linked to the challan id from the header
                                    ' step, with DCRaised fixed to "Y".
                                    SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@DCId", Val(Delivery_Chellan_Id))
                                    SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@SerialId", Val(.Rows(erow)("SerialId")))
                                    SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@ProductId", Val(.Rows(erow)("ProductId")))
                                    SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@BranchId", Val(.Rows(erow)("BranchId")))
                                    SqlParam_Chellan = sqlcmd_Chellan.Parameters.Add("@DCRaised", "Y")
                                    sqlcmd_Chellan.ExecuteNonQuery()
                                Next
                            End With
                        End If
                    Catch ex As NullReferenceException
                    End Try
                End If

            End If
            ' Commit is reached only if no SqlException occurred, so an SQL failure in the header
            ' or in any child section leaves none of them stored.
            sqlTran.Commit()
            ' The Long id is converted implicitly to its decimal text for the String return value.
            DeliveryChellanSave = Delivery_Chellan_Id
        Catch ex As SqlException
            ' Rollback is attempted only when sqlTran holds a transaction, so a failure before
            ' BeginTransaction does not raise a second exception here.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            DeliveryChellanSave = ex.Message
        Finally
            ' Releasing references and clearing the shared sqlTran happen on every path.
            ' DisposeConnect pairs with the MakeConnect call at the start of the Try.
            sqlcmd_Chellan = Nothing
            SqlParam_Chellan = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

#End Region


End Class
