Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Web
Imports System.Web.HttpContext
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing.Color
Imports System.Drawing
Imports System.Web.UI
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Web.Script.Services
Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "CashBank"


    ''' <summary>
    ''' Saves a branch-to-branch stock transfer in one transaction: the header through
    ''' USP_BranchReturn_Save, then its detail lines, then serial-number deletions, then
    ''' serial-number assignments unless the header is a delete. Returns the transfer id as text, or
    ''' the SqlException message after rollback. An XML with no tables commits nothing and returns
    ''' "0".
    ''' </summary>
    <WebMethod(Description:="Suppiler Return Save")>
    Public Function BranchTransferSave(ByVal xmlDoc As System.Xml.XmlDocument) As String
        Dim cmd As SqlCommand
        Dim Param As New SqlParameter
        Dim ds As New DataSet
        ds = cnvtToDs(xmlDoc)
        Dim i As Integer
        Dim ReturnId As Long
        Dim HeaderIndex As Long
        Dim WareHouseId As Long
        Try
            MakeConnect()
            ' The transaction is opened on the shared SqlCon right after MakeConnect. Every
            ' command below, including those built inside the loops, is enlisted in it, so a
            ' SqlException anywhere rolls back header, details and serials together.
            sqlTran = SqlCon.BeginTransaction()
            If ds.Tables.Count <> 0 Then

                cmd = New SqlCommand
                Param = New SqlParameter
                With cmd
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "USP_BranchReturn_Save"
                    .Transaction = sqlTran
                End With
                ' HeaderIndex is never assigned, so the first row of TBS_Branch_Trans_Header is
                ' used.
                With ds.Tables("TBS_Branch_Trans_Header").Rows(HeaderIndex)
                    Param = cmd.Parameters.Add("@Branch_Id", Val(.Item("Branch_Id")))
                    Param = cmd.Parameters.Add("@Mtr_No", Val(.Item("Mtr_No")))
                    Param = cmd.Parameters.Add("@Mtr_Date", Trim(.Item("Mtr_Date")))
                    Param = cmd.Parameters.Add("@ToBranch_Id", Val(.Item("ToBranch_Id")))
                    Param = cmd.Parameters.Add("@Remarks", Trim(.Item("Remarks")))
                    Param = cmd.Parameters.Add("@Fiscal_Year", Trim(.Item("Fiscal_Year")))
                    Param = cmd.Parameters.Add("@Company_Id", Val(.Item("Company_Id")))
                    Param = cmd.Parameters.Add("@Created_By", Val(.Item("Created_By")))
                    Param = cmd.Parameters.Add("@Created_on", Trim(.Item("Created_on")))
                    Param = cmd.Parameters.Add("@Modified_by", Val(.Item("Modified_by")))
                    Param = cmd.Parameters.Add("@Modified_on", Trim(.Item("Modified_on")))
                    Param = cmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    Param = cmd.Parameters.Add("@WareHouse_Id", Val(.Item("WareHouse_Id")))
                    ' The header's warehouse id is kept aside because both serial loops below send
                    ' it with every row instead of reading one from their own tables.
                    WareHouseId = Val(.Item("WareHouse_Id"))
                    ' Added last so that Param holds it. It is then made an InputOutput Int32 to
                    ' carry back the id the procedure assigns.
                    Param = cmd.Parameters.Add("@Return_Id", Val(.Item("Return_Id")))
                    Param.Direction = ParameterDirection.InputOutput
                    Param.DbType = DbType.Int32
                    cmd.ExecuteNonQuery()
                    ' "New" takes the id written back by the procedure; any other OpType reuses
                    ' the posted Return_Id. Example: a new transfer posted with Return_Id 0
                    ' returns the assigned id, while an edit posted with 8 returns 8.
                    If Trim(.Item("OpType")) = "New" Then
                        ReturnId = Param.Value
                    Else
                        ReturnId = Val(.Item("Return_Id"))
                    End If
                End With
                Try
                    ' The detail table name is spelled TBS_Brach_Trans_Detail, and the client must
                    ' use that exact spelling. When the table is absent, the resulting
                    ' NullReferenceException is swallowed and the save continues.
                    If ds.Tables("TBS_Brach_Trans_Detail").Rows.Count <> 0 Then
                        With ds.Tables("TBS_Brach_Trans_Detail")
                            ' The loop variable i is reused by the two serial loops below; each
                            ' For restarts it at 0.
                            For i = 0 To .Rows.Count - 1
                                cmd = New SqlCommand
                                Param = New SqlParameter
                                cmd.Connection = SqlCon
                                cmd.CommandText = "USP_BranchReturn_Details"
                                cmd.CommandType = CommandType.StoredProcedure
                                cmd.Transaction = sqlTran
                                ' Each detail line is tied to ReturnId, so the lines of a new
                                ' transfer use the id just assigned by the header call.
                                Param = cmd.Parameters.Add("@Return_Id", Val(ReturnId))
                                Param = cmd.Parameters.Add("@Product_Id", Val(.Rows(i)("Product_Id")))
                                Param = cmd.Parameters.Add("@UOM_Id", Val(.Rows(i)("UOM_Id")))
                                Param = cmd.Parameters.Add("@Snd_UOM", Val(.Rows(i)("Snd_UOM")))
                                Param = cmd.Parameters.Add("@PriTransfer_Qty", Val(.Rows(i)("PriTransfer_Qty")))
                                Param = cmd.Parameters.Add("@Transfer_Qty", Val(.Rows(i)("Transfer_Qty")))
                                Param = cmd.Parameters.Add("@ConQty", Val(.Rows(i)("ConQty")))
                                Param = cmd.Parameters.Add("@Remarks", Trim(.Rows(i)("Remarks")))
                                Param = cmd.Parameters.Add("@Act_UOM", Val(.Rows(i)("Act_UOM")))
                                Param = cmd.Parameters.Add("@Act_StockQty", Val(.Rows(i)("Act_StockQty")))
                                Param = cmd.Parameters.Add("@ActTransQty", Val(.Rows(i)("ActTransQty")))
                                Param = cmd.Parameters.Add("@OpType", Trim(.Rows(i)("OpType")))
                                cmd.ExecuteNonQuery()
                            Next

                        End With
                    End If
                Catch e As NullReferenceException
                End Try
                Try
                    ' Serial deletions run for every OpType, including "Delete", and always before
                    ' the serial save loop. Each row sends its own serial, product and branch
                    ' together with the header's warehouse.
                    If ds.Tables("Tbl_serial_delete").Rows.Count <> 0 Then
                        With ds.Tables("Tbl_serial_delete")
                            For i = 0 To .Rows.Count - 1
                                cmd = New SqlCommand
                                Param = New SqlParameter
                                cmd.Connection = SqlCon
                                cmd.CommandText = "USP_Branch_Transfer_DELETE"
                                cmd.CommandType = CommandType.StoredProcedure
                                cmd.Transaction = sqlTran
                                ' Rows are read by column name, so Tbl_serial_delete must carry
                                ' SerialId, ProductId and BranchId columns.
                                Param = cmd.Parameters.Add("@SerialId", Val(.Rows(i)("SerialId")))
                                Param = cmd.Parameters.Add("@ProductId", Val(.Rows(i)("ProductId")))
                                Param = cmd.Parameters.Add("@WareHouseId", Val(WareHouseId))
                                Param = cmd.Parameters.Add("@BranchId", Val(.Rows(i)("BranchId")))
                                cmd.ExecuteNonQuery()
                            Next

                        End With
                    End If
                Catch e As NullReferenceException
                End Try
                ' OpType is read from the first header row without Trim, so a value with
                ' surrounding spaces such as " Delete" does not match and the serial save loop
                ' still runs.
                If ds.Tables("TBS_Branch_Trans_Header").Rows(0)("OpType") <> "Delete" Then

                    Try
                        ' When the client sends no TblSerialNoHdr table, the
                        ' NullReferenceException is swallowed and the transfer commits without
                        ' serial assignments.
                        If ds.Tables("TblSerialNoHdr").Rows.Count <> 0 Then
                            With ds.Tables("TblSerialNoHdr")
                                For i = 0 To .Rows.Count - 1
                                    cmd = New SqlCommand
                                    Param = New SqlParameter
                                    cmd.Connection = SqlCon
                                    cmd.CommandText = "Usp_Branch_Transfer_save"
                                    cmd.CommandType = CommandType.StoredProcedure
                                    cmd.Transaction = sqlTran
                                    ' Every serial row is recorded against ReturnId, with
                                    ' @Transfered fixed to "Y".
                                    Param = cmd.Parameters.Add("@TransferId", Val(ReturnId))
                                    Param = cmd.Parameters.Add("@SerialId", Val(.Rows(i)("SerialId")))
                                    Param = cmd.Parameters.Add("@ProductId", Val(.Rows(i)("ProductId")))
                                    Param = cmd.Parameters.Add("@BranchId", Val(.Rows(i)("BranchId")))
                                    Param = cmd.Parameters.Add("@WareHouseId", Val(WareHouseId))
                                    Param = cmd.Parameters.Add("@Transfered", "Y")
                                    cmd.ExecuteNonQuery()
                                Next

                            End With
                        End If
                    Catch e As NullReferenceException
                    End Try
                End If
            End If
            ' Commit is reached only when no procedure call raised a SqlException.
            ' NullReferenceExceptions swallowed for missing optional tables do not stop it.
            sqlTran.Commit()
            ' ReturnId is a Long converted to decimal text on return; for example, 12 becomes
            ' "12".
            Return ReturnId
        Catch Sqlex As SqlException
            sqlTran.Rollback()
            Return Sqlex.Message
        Finally
            ' On every path, after commit or rollback alike, the locals and the shared sqlTran
            ' field are cleared and DisposeConnect is called.
            cmd = Nothing
            Param = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region

#Region "SalesBillDelete"
    ''' <summary>
    ''' Deletes one sales bill through USP_SalesBill_Delete in its own transaction. Success assigns
    ''' no result, so the caller gets Nothing. A SqlException is rolled back and its message
    ''' returned.
    ''' </summary>
    <WebMethod()>
    Public Function SalesBillDelete(ByVal Sales_Bill_Id As Int64) As String
        Dim cmd As SqlCommand
        Dim Param As New SqlParameter

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            cmd = New SqlCommand
            Param = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "USP_SalesBill_Delete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            Param = cmd.Parameters.Add("@Sales_Bill_Id", Val(Sales_Bill_Id))
            SqlDataAdap = New SqlDataAdapter(cmd)
            cmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch Sqlex As SqlException
            sqlTran.Rollback()
            Return Sqlex.Message
        Finally
            Param = Nothing
            cmd = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region

#Region "FollowUpDelete"
    <WebMethod()>
    Public Function FollowUpDelete(ByVal Sales_Bill_Id As Int64) As String
        Dim cmd As SqlCommand
        Dim Param As New SqlParameter

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            cmd = New SqlCommand
            Param = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "USP_FollowUp_Delete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            Param = cmd.Parameters.Add("@CALL_ID", Val(Sales_Bill_Id))
            SqlDataAdap = New SqlDataAdapter(cmd)
            cmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch Sqlex As SqlException
            sqlTran.Rollback()
            Return Sqlex.Message
        Finally
            Param = Nothing
            cmd = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function
    <WebMethod()>
    Public Function QUOTATIONFollowUpDelete(ByVal Sales_Bill_Id As Int64) As String
        Dim cmd As SqlCommand
        Dim Param As New SqlParameter

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            cmd = New SqlCommand
            Param = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "USP_Quotation_FollowUp_Delete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            Param = cmd.Parameters.Add("@CALL_ID", Val(Sales_Bill_Id))
            SqlDataAdap = New SqlDataAdapter(cmd)
            cmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch Sqlex As SqlException
            sqlTran.Rollback()
            Return Sqlex.Message
        Finally
            Param = Nothing
            cmd = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region

#Region "Sales Bill Cancellation"
    ''' <summary>
    ''' Applies a cancellation value to a sales bill through USP_sales_Bill_Cancellation, trimming
    ''' InvoiceCancellation before sending it. Success returns Nothing; a SqlException is rolled
    ''' back and its message returned.
    ''' </summary>
    <WebMethod()>
    Public Function SalesBillCancellation(ByVal SalesBillId As Int64, ByVal InvoiceCancellation As String) As String
        Dim cmd As SqlCommand
        Dim Param As New SqlParameter

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            cmd = New SqlCommand
            Param = New SqlParameter
            With cmd
                .Connection = SqlCon
                .CommandText = "USP_sales_Bill_Cancellation"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            Param = cmd.Parameters.Add("@Sales_Bill_Id", Val(SalesBillId))
            Param = cmd.Parameters.Add("@Cancellation", Trim(InvoiceCancellation))
            ' The invoice type is fixed to "INV" for every call made from this method.
            Param = cmd.Parameters.Add("@InvType", "INV")
            SqlDataAdap = New SqlDataAdapter(cmd)
            cmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch Sqlex As SqlException
            sqlTran.Rollback()
            Return Sqlex.Message
        Finally
            Param = Nothing
            cmd = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function
#End Region



End Class
