Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Runtime.InteropServices.Marshal

Partial Public Class WovenService
    Inherits System.Web.Services.WebService


    ''' <summary>
    ''' Saves one payment collection header row and returns its id as text, or the SQL error message
    ''' when the stored procedure fails. The id comes from the procedure for new records and from
    ''' the input row otherwise, so callers get the same kind of value either way.
    ''' </summary>
    <WebMethod(Description:="Payment Collection Save")> _
    Public Function PaymentCollectionSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlComm As SqlCommand
        Dim SqlParamt As New SqlParameter
        Dim dsPayment As New DataSet
        Dim Row As Long
        Dim ParamValue As Long
        Dim DtRow As DataRow
        ' cnvtToDs runs before the Try, so a failure while turning the XML into a DataSet leaves
        ' the method before any connection or transaction is opened.
        dsPayment = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            ' BeginTransaction needs SqlCon to be open, so MakeConnect must run first. The
            ' transaction goes into the shared sqlTran field, which each method below sets and
            ' clears in the same pattern.
            sqlTran = SqlCon.BeginTransaction()
            ' With no tables at all, nothing is sent to the database. The empty transaction is
            ' committed and ParamValue keeps its default, so the caller receives "0".
            If dsPayment.Tables.Count <> 0 Then
                SqlComm = New SqlCommand
                SqlParamt = New SqlParameter
                With SqlComm
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "USP_Payment_Collection_Header_Save"
                    .Transaction = sqlTran
                End With
                Row = 0
                ' Only the first row of TBSPaymentCollectionSlip is saved, and any further rows
                ' are ignored. If that table is absent, the Tables indexer yields Nothing and the
                ' resulting NullReferenceException is not caught below, so it leaves the method
                ' after Finally has run.
                DtRow = dsPayment.Tables("TBSPaymentCollectionSlip").Rows(CInt(Row))
                With SqlComm
                    ' Parameters.Add(name, value) infers the SQL type from the value. Trim gives a
                    ' String, so text columns go as strings. Val gives a Double, so numeric
                    ' columns go as floats, and text without a leading number becomes 0.
                    SqlParamt = .Parameters.Add("@PCSDate", Trim(DtRow("PCSDate")))
                    SqlParamt = .Parameters.Add("@CompanyId", Val(DtRow("CompanyId")))
                    SqlParamt = .Parameters.Add("@CustomerId", Val(DtRow("CustomerId")))
                    SqlParamt = .Parameters.Add("@BranchId", Val(DtRow("BranchId")))
                    SqlParamt = .Parameters.Add("@Remarks", Trim(DtRow("Remarks")))
                    SqlParamt = .Parameters.Add("@Created_by", Val(DtRow("Created_by")))
                    SqlParamt = .Parameters.Add("@Created_on", Trim(DtRow("Created_on")))
                    SqlParamt = .Parameters.Add("@Modified_by", Val(DtRow("Modified_by")))
                    SqlParamt = .Parameters.Add("@Modified_on", Trim(DtRow("Modified_on")))
                    SqlParamt = .Parameters.Add("@Fiscal_Year", Trim(DtRow("Fiscal_Year")))
                    SqlParamt = .Parameters.Add("@OpType", Trim(DtRow("OpType")))
                    ' PCSId is added last so that SqlParamt still refers to it after the chain of
                    ' Add calls. The next two lines make it an Int32 in/out parameter that the
                    ' procedure can write an id into.
                    SqlParamt = .Parameters.Add("@PCSId", Val(DtRow("PCSId")))
                    SqlParamt.Direction = ParameterDirection.InputOutput
                    SqlParamt.DbType = DbType.Int32
                    SqlComm.ExecuteNonQuery()

                    ' For OpType "New", the id is read back from the in/out parameter after
                    ' execution. For any other OpType, the caller's PCSId is echoed. For example,
                    ' an edit with PCSId "42" returns "42", while a new record sent with 0 returns
                    ' whatever id the procedure left in the parameter.
                    If Trim(DtRow("OpType")) = "New" Then
                        ParamValue = SqlParamt.Value
                    Else
                        ParamValue = Val(DtRow("PCSId"))
                    End If

                End With

            End If
            ' Commit is reached only after the procedure call succeeded, so a failed header save
            ' leaves nothing stored.
            sqlTran.Commit()
            PaymentCollectionSave = CStr(ParamValue)
        Catch SqlExcep As SqlException
            sqlTran.Rollback()
            PaymentCollectionSave = SqlExcep.Message
        Finally
            ' Clearing sqlTran keeps a finished transaction out of the shared field.
            ' DisposeConnect runs on every path, including exceptions that are not caught here.
            SqlComm = Nothing
            SqlParamt = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try
    End Function


    ''' <summary>
    ''' Deletes one delivery challan by id inside its own transaction. The function value is set
    ''' only in the error branch, so success yields Nothing and any returned text is an SQL error
    ''' message.
    ''' </summary>
    <WebMethod()> _
    Public Function DeliveryChellanDelete(ByVal DeliveryChellanId As Int64) As String
        Dim SqlComm As SqlCommand
        Dim SqlParamt As New SqlParameter
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            SqlComm = New SqlCommand
            SqlParamt = New SqlParameter
            With SqlComm
                .Connection = SqlCon
                .CommandText = "USP_Delivery_Chellan_Delete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            With SqlComm
                ' The Int64 id passes through Val and is therefore sent as a Double.
                SqlParamt = .Parameters.Add("@Delivery_Chellan_Id", Val(DeliveryChellanId))
                SqlDataAdap = New SqlDataAdapter(SqlComm)
                SqlComm.ExecuteNonQuery()
            End With
            sqlTran.Commit()
        Catch SqlExcep As SqlException
            sqlTran.Rollback()
            DeliveryChellanDelete = SqlExcep.Message
        Finally
            SqlParamt = Nothing
            SqlComm = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Deletes a branch return identified by Return_Id together with one serial id. It uses the
    ''' same open, execute, commit-or-roll-back pattern as DeliveryChellanDelete and returns Nothing
    ''' on success in the same way.
    ''' </summary>
    <WebMethod()> _
    Public Function BranchTranferDelete(ByVal Return_Id As Int64, ByVal Serial_Id As String) As String
        Dim SqlComm As SqlCommand
        Dim SqlParamt As New SqlParameter
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            SqlComm = New SqlCommand
            SqlParamt = New SqlParameter
            With SqlComm
                .Connection = SqlCon
                .CommandText = "USP_BranchReturn_Delete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            With SqlComm
                SqlParamt = .Parameters.Add("@Return_Id", Val(Return_Id))
                ' Serial_Id is trimmed, so leading or trailing blanks from the caller do not reach
                ' the procedure.
                SqlParamt = .Parameters.Add("@SerailId", Trim(Serial_Id))
                SqlDataAdap = New SqlDataAdapter(SqlComm)
                SqlComm.ExecuteNonQuery()
            End With
            sqlTran.Commit()
        Catch SqlExcep As SqlException
            sqlTran.Rollback()
            BranchTranferDelete = SqlExcep.Message
        Finally
            SqlParamt = Nothing
            SqlComm = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Removes a material transfer receipt by its two ids inside one transaction. Success returns
    ''' Nothing, and an SQL failure returns the message after rolling back.
    ''' </summary>
    <WebMethod()> _
    Public Function USP_MaterialTransRec_Delete(ByVal Mt_Return_Id As Int64, ByVal Return_Id As Int64) As String
        Dim SqlComm As SqlCommand
        Dim SqlParamt As New SqlParameter
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            SqlComm = New SqlCommand
            SqlParamt = New SqlParameter
            With SqlComm
                .Connection = SqlCon
                .CommandText = "USP_MaterialTransferReceipt_Delete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            With SqlComm
                SqlParamt = .Parameters.Add("@Mt_Return_Id ", Val(Mt_Return_Id))
                SqlParamt = .Parameters.Add("@Return_Id ", Val(Return_Id))
                SqlDataAdap = New SqlDataAdapter(SqlComm)
                SqlComm.ExecuteNonQuery()
            End With
            sqlTran.Commit()
        Catch SqlExcep As SqlException
            sqlTran.Rollback()
            USP_MaterialTransRec_Delete = SqlExcep.Message
        Finally
            SqlParamt = Nothing
            SqlComm = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Deletes a DC return and its trimmed serial id, with the same transaction and result rules as
    ''' the other delete methods here.
    ''' </summary>
    <WebMethod()> _
    Public Function DCReturnDelete(ByVal DCReturn_Id As Int64, ByVal SerailId As String) As String
        Dim SqlComm As SqlCommand
        Dim SqlParamt As New SqlParameter
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            SqlComm = New SqlCommand
            SqlParamt = New SqlParameter
            With SqlComm
                .Connection = SqlCon
                .CommandText = "USP_DC_Return_Delete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            With SqlComm
                SqlParamt = .Parameters.Add("@DCReturn_Id", Val(DCReturn_Id))
                SqlParamt = .Parameters.Add("@SerailId", Trim(SerailId))
                SqlDataAdap = New SqlDataAdapter(SqlComm)
                SqlComm.ExecuteNonQuery()
            End With
            sqlTran.Commit()
        Catch SqlExcep As SqlException
            sqlTran.Rollback()
            DCReturnDelete = SqlExcep.Message
        Finally
            SqlParamt = Nothing
            SqlComm = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try
    End Function
    <WebMethod()> _
    Public Function SuppilerReturnDelete(ByVal SupReturn_Id As Int64, ByVal SerailId As String, ByVal GRN_Id As Int64) As String
        Dim SqlComm As SqlCommand
        Dim SqlParamt As New SqlParameter
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            SqlComm = New SqlCommand
            SqlParamt = New SqlParameter
            With SqlComm
                .Connection = SqlCon
                .CommandText = "USP_Suppiler_Return_Delete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            With SqlComm
                SqlParamt = .Parameters.Add("@Return_Id", Val(SupReturn_Id))
                SqlParamt = .Parameters.Add("@SerailId", Trim(SerailId))
                SqlParamt = .Parameters.Add("@PurId", Val(GRN_Id))
                SqlDataAdap = New SqlDataAdapter(SqlComm)
                SqlComm.ExecuteNonQuery()
            End With
            sqlTran.Commit()
        Catch SqlExcep As SqlException
            sqlTran.Rollback()
            SuppilerReturnDelete = SqlExcep.Message
        Finally
            SqlParamt = Nothing
            SqlComm = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try
    End Function


    ''' <summary>
    ''' Records a cancellation value for one delivery challan. The DCCancellation text is trimmed
    ''' before it is sent, and the result follows the same rule: Nothing on success, the message on
    ''' an SQL failure.
    ''' </summary>
    <WebMethod()> _
    Public Function DeliveryChellanCancellation(ByVal DeliveryChellanId As Int64, ByVal DCCancellation As String) As String
        Dim SqlComm As SqlCommand
        Dim SqlParamt As New SqlParameter
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            SqlComm = New SqlCommand
            SqlParamt = New SqlParameter
            With SqlComm
                .Connection = SqlCon
                .CommandText = "USP_Delivery_Chellan_Cancellation"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            With SqlComm
                SqlParamt = .Parameters.Add("@Delivery_Chellan_Id", Val(DeliveryChellanId))
                SqlParamt = .Parameters.Add("@Cancellation", Trim(DCCancellation))
                SqlDataAdap = New SqlDataAdapter(SqlComm)
                SqlComm.ExecuteNonQuery()
            End With
            sqlTran.Commit()
        Catch SqlExcep As SqlException
            sqlTran.Rollback()
            DeliveryChellanCancellation = SqlExcep.Message
        Finally
            SqlParamt = Nothing
            SqlComm = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Writes e-invoice and e-way bill data for sales bills, making one stored procedure call per
    ''' row of TBL_SALES_E_Invoice_E_WAY, all inside one transaction. Success returns Nothing, and
    ''' an SQL error returns its message.
    ''' </summary>
    <WebMethod(Description:="Sales Einvoice_Bill Save")> _
    Public Function SalesEinvoicesave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlComm As SqlCommand
        Dim SqlParamt As New SqlParameter
        Dim dsparameter As New DataSet
        Dim i As Integer
        dsparameter = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            If dsparameter.Tables.Count <> 0 Then
                ' This inner Try makes the table optional. A missing table gives Nothing from the
                ' Tables indexer, so the .Rows access raises NullReferenceException. That
                ' exception is swallowed, and the empty transaction is still committed.
                Try
                    If dsparameter.Tables("TBL_SALES_E_Invoice_E_WAY").Rows.Count <> 0 Then
                        With dsparameter.Tables("TBL_SALES_E_Invoice_E_WAY")
                            For i = 0 To (.Rows.Count - 1)
                                ' A fresh command is built for every row, so parameters added for
                                ' earlier rows never pile up on a later call.
                                SqlComm = New SqlCommand
                                SqlParamt = New SqlParameter
                                SqlComm.Connection = SqlCon
                                SqlComm.CommandText = "USP_Sales_EINV"
                                SqlComm.CommandType = CommandType.StoredProcedure
                                SqlComm.Transaction = sqlTran

                                SqlParamt = SqlComm.Parameters.Add("@SalesBillId", Val(.Rows(i)("SalesBillId")))
                                SqlParamt = SqlComm.Parameters.Add("@AckNo", Trim(.Rows(i)("AckNo")))
                                SqlParamt = SqlComm.Parameters.Add("@AckDt", Trim(.Rows(i)("AckDt")))
                                SqlParamt = SqlComm.Parameters.Add("@Irn", Trim(.Rows(i)("Irn")))
                                SqlParamt = SqlComm.Parameters.Add("@Company_Id", Val(.Rows(i)("Company_Id")))
                                SqlParamt = SqlComm.Parameters.Add("@Qrcode", Trim(.Rows(i)("Qrcode")))
                                SqlParamt = SqlComm.Parameters.Add("@Status", Trim(.Rows(i)("Status")))
                                SqlParamt = SqlComm.Parameters.Add("@SignedInv", Trim(.Rows(i)("SignedInv")))
                                SqlParamt = SqlComm.Parameters.Add("@JwtIssuer", Trim(.Rows(i)("JwtIssuer")))
                                SqlParamt = SqlComm.Parameters.Add("@EwbNo", Trim(.Rows(i)("EwbNo")))
                                SqlParamt = SqlComm.Parameters.Add("@EwbDt", Trim(.Rows(i)("EwbDt")))
                                SqlParamt = SqlComm.Parameters.Add("@EwbValidTill", Trim(.Rows(i)("EwbValidTill")))
                                SqlParamt = SqlComm.Parameters.Add("@InvType", Trim(.Rows(i)("InvType")))
                                SqlParamt = SqlComm.Parameters.Add("@CreatedBy", Val(.Rows(i)("CreatedBy")))
                                SqlParamt = SqlComm.Parameters.Add("@Ewaybilltype", Trim(.Rows(i)("Ewaybilltype")))
                                SqlParamt = SqlComm.Parameters.Add("@Optype", Trim(.Rows(i)("Optype")))

                                SqlDataAdap = New SqlDataAdapter(SqlComm)
                                ' Every row runs on the shared transaction, so an SqlException on
                                ' a later row also rolls back rows already written. For example,
                                ' with three rows, a failure on the third leaves none of them
                                ' stored.
                                SqlComm.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As NullReferenceException
                End Try

            End If
            sqlTran.Commit()
        Catch SqlExcep As SqlException
            sqlTran.Rollback()
            SalesEinvoicesave = SqlExcep.Message
        Finally
            SqlComm = Nothing
            SqlParamt = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Updates sales e-invoice rows through USP_Sales_EINV_Update. For each row it passes only the
    ''' bill id, acknowledgement number and date, IRN and Optype. Table handling and return values
    ''' match SalesEinvoicesave.
    ''' </summary>
    <WebMethod(Description:="Sales Einvoice_Bill Update")> _
    Public Function SalesEinvoiceUpdate(ByVal xmlDoc As XmlDocument) As String
        Dim SqlComm As SqlCommand
        Dim SqlParamt As New SqlParameter
        Dim dsparameter As New DataSet
        Dim i As Integer
        dsparameter = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            If dsparameter.Tables.Count <> 0 Then
                Try
                    If dsparameter.Tables("TBL_SALES_E_Invoice_E_WAY").Rows.Count <> 0 Then
                        With dsparameter.Tables("TBL_SALES_E_Invoice_E_WAY")
                            For i = 0 To (.Rows.Count - 1)
                                SqlComm = New SqlCommand
                                SqlParamt = New SqlParameter
                                SqlComm.Connection = SqlCon
                                SqlComm.CommandText = "USP_Sales_EINV_Update"
                                SqlComm.CommandType = CommandType.StoredProcedure
                                SqlComm.Transaction = sqlTran

                                SqlParamt = SqlComm.Parameters.Add("@SalesBillId", Val(.Rows(i)("SalesBillId")))
                                SqlParamt = SqlComm.Parameters.Add("@AckNo", Trim(.Rows(i)("AckNo")))
                                SqlParamt = SqlComm.Parameters.Add("@AckDt", Trim(.Rows(i)("AckDt")))
                                SqlParamt = SqlComm.Parameters.Add("@Irn", Trim(.Rows(i)("Irn")))
                                SqlParamt = SqlComm.Parameters.Add("@Optype", Trim(.Rows(i)("Optype")))

                                SqlDataAdap = New SqlDataAdapter(SqlComm)
                                SqlComm.ExecuteNonQuery()
                            Next
                        End With
                    End If
                Catch ex As NullReferenceException
                End Try

            End If
            sqlTran.Commit()
        Catch SqlExcep As SqlException
            sqlTran.Rollback()
            SalesEinvoiceUpdate = SqlExcep.Message
        Finally
            SqlComm = Nothing
            SqlParamt = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try
    End Function
    <WebMethod(Description:=" ApiConfig Save")> _
    Public Function ApiConfig_Save(ByVal xmlDoc As XmlDocument) As String
        Dim SqlComm As SqlCommand
        Dim SqlParamt As New SqlParameter
        Dim dsApiConfig As New DataSet
        dsApiConfig = cnvtToDs(xmlDoc)
        Dim ParamValue As Int64
        Dim dtrow As DataRow
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            ' Without any tables, the empty transaction commits and ParamValue stays 0, so "0" is
            ' returned.
            If dsApiConfig.Tables.Count <> 0 Then
                SqlComm = New SqlCommand
                SqlParamt = New SqlParameter
                With SqlComm
                    .Connection = SqlCon
                    .CommandText = "USP_ApiConfig_SAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                ' Only row 0 is read. A missing table raises an exception here that the general
                ' Catch below turns into a rollback and a returned message.
                dtrow = dsApiConfig.Tables("TblApiConfig").Rows(0)
                With SqlComm
                    SqlParamt = .Parameters.Add("@CompanyID", Val(dtrow("CompanyID")))
                    SqlParamt = .Parameters.Add("@BranchID", Val(dtrow("BranchID")))
                    SqlParamt = .Parameters.Add("@Productiontype", Trim(dtrow("Productiontype")))
                    SqlParamt = .Parameters.Add("@BillType", Trim(dtrow("BillType")))
                    SqlParamt = .Parameters.Add("@CustomerCode", Trim(dtrow("CustomerCode")))
                    SqlParamt = .Parameters.Add("@APIId", Trim(dtrow("APIId")))
                    SqlParamt = .Parameters.Add("@APISecret", Trim(dtrow("APISecret")))
                    SqlParamt = .Parameters.Add("@URL", Trim(dtrow("URL")))
                    SqlParamt = .Parameters.Add("@Optype", Trim(dtrow("Optype")))
                    SqlParamt = .Parameters.Add("@USERName", Trim(dtrow("USERName")))
                    SqlParamt = .Parameters.Add("@Password", Trim(dtrow("Password")))
                    ' @AId is added last so SqlParamt points at it when it becomes an Int32 in/out
                    ' parameter. For new records, the procedure's value is read back from it.
                    SqlParamt = .Parameters.Add("@AId", Val(dtrow("AId")))
                    SqlParamt.Direction = ParameterDirection.InputOutput
                    SqlParamt.DbType = DbType.Int32
                    SqlComm.ExecuteNonQuery()
                    If Trim(dtrow("OpType")) = "New" Then
                        ParamValue = SqlParamt.Value
                    Else
                        ParamValue = Val(dtrow("AId"))
                    End If
                End With
            End If
            sqlTran.Commit()
            ApiConfig_Save = CStr(ParamValue)
        Catch ex As Exception
            sqlTran.Rollback()
            ApiConfig_Save = ex.Message
        Finally
            DisposeConnect()
        End Try
    End Function


End Class
