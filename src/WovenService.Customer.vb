Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.Mail
Imports Newtonsoft.Json
Imports System.Drawing

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Designation"

    <WebMethod(Description:="Bank Save")> _
    Public Function DesignationSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCommand As SqlCommand
        Dim prmOptype As New SqlParameter
        Dim Designation_Id As Long
        Dim ds As New DataSet
        ds = cnvtToDs(xmlDoc)
        Try
            MakeConnect()

            sqlTran = SqlCon.BeginTransaction()
            If ds.Tables.Count <> 0 Then
                SqlCommand = New SqlCommand
                prmOptype = New SqlParameter

                With SqlCommand
                    .Connection = SqlCon
                    .CommandText = "USP_Designation_SAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                With ds.Tables("TBS_Designation_MST").Rows(0)
                    prmOptype = SqlCommand.Parameters.Add("@Designation_Code", Val(.Item("Designation_Code")))
                    prmOptype = SqlCommand.Parameters.Add("@Designation_Description", Trim(.Item("Designation_Description")))
                    If Trim(.Item("OpType")) = "New" Then
                        prmOptype = SqlCommand.Parameters.Add("@Created_By", Val(.Item("Created_By")))
                        prmOptype = SqlCommand.Parameters.Add("@Created_Date", Trim(.Item("Created_Date")))
                    Else
                        prmOptype = SqlCommand.Parameters.Add("@Modify_By", Val(.Item("Modify_By")))
                        prmOptype = SqlCommand.Parameters.Add("@Modify_Date", Trim(.Item("Modify_Date")))
                    End If
                    prmOptype = SqlCommand.Parameters.Add("@Optype", Trim(.Item("OpType")))
                    prmOptype = SqlCommand.Parameters.Add("@Designation_Id", Val(.Item("Designation_Id")))
                    prmOptype.Direction = ParameterDirection.InputOutput
                    prmOptype.DbType = DbType.Int32
                    SqlCommand.ExecuteNonQuery()

                    If Trim(.Item("OpType")) = "New" Then
                        Designation_Id = prmOptype.Value
                    Else
                        Designation_Id = Val(.Item("Designation_Id"))
                    End If
                End With
            End If
            sqlTran.Commit()

            Return Designation_Id

        Catch SqlExec As SqlException
            sqlTran.Rollback()
            Return SqlExec.Message
        Finally
            prmOptype = Nothing
            sqlTran = Nothing
            SqlCommand = Nothing
            DisposeConnect()
        End Try

    End Function

#End Region


#Region "AgingSlab"

    <WebMethod(Description:="Aging Save")> _
    Public Function AgingSlabSave(ByVal xmlDoc As XmlDocument) As String

        Dim SqlCommand As SqlCommand
        Dim prmOptype As New SqlParameter
        Dim ds As New DataSet
        Dim i As Integer
        ds = cnvtToDs(xmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            Dim AgeingSlabId As Long
            If ds.Tables.Count <> 0 Then
                If ds.Tables("tblInvoiceAgeing").Rows.Count <> 0 Then
                    With ds.Tables("tblInvoiceAgeing")
                        For i = 0 To .Rows.Count - 1
                            SqlCommand = New SqlCommand
                            prmOptype = New SqlParameter
                            With SqlCommand
                                .Connection = SqlCon
                                .CommandText = "AgeingSlabSave"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            prmOptype = SqlCommand.Parameters.Add("@CompanyId", Val(.Rows(i).Item("CompanyId")))
                            prmOptype = SqlCommand.Parameters.Add("@SlabType", Trim(.Rows(i).Item("SlabType")))
                            prmOptype = SqlCommand.Parameters.Add("@RangeValue", Trim(.Rows(i).Item("RangeValue")))
                            prmOptype = SqlCommand.Parameters.Add("@RangeFrom", Val(.Rows(i).Item("RangeFrom")))
                            prmOptype = SqlCommand.Parameters.Add("@RangeTo", Val(.Rows(i).Item("RangeTo")))
                            prmOptype = SqlCommand.Parameters.Add("@SlNo", Val(i + 1))
                            SqlCommand.ExecuteNonQuery()
                        Next
                    End With
                End If
            End If
            sqlTran.Commit()
        Catch SqlExec As SqlException
            sqlTran.Rollback()
            Return SqlExec.Message
        Finally
            prmOptype = Nothing
            sqlTran = Nothing
            SqlCommand = Nothing
            DisposeConnect()
        End Try

    End Function

#End Region

#Region "Customer"

    <WebMethod(Description:="Customer Save")> _
    Public Function CustomerSave(ByVal xmlDoc As XmlDocument, ByVal TotAmt As Double) As String
        Dim SqlCommand As SqlCommand
        Dim prmOptype As New SqlParameter
        Dim Customer_Id As Long
        Dim ds As New DataSet
        ds = cnvtToDs(xmlDoc)
        Try
            MakeConnect()

            sqlTran = SqlCon.BeginTransaction()
            If ds.Tables.Count <> 0 Then
                SqlCommand = New SqlCommand
                prmOptype = New SqlParameter

                With SqlCommand
                    .Connection = SqlCon
                    .CommandText = "USP_CUSTOMER_SAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                With ds.Tables("TBS_CUSTOMER_MST").Rows(0)
                    prmOptype = SqlCommand.Parameters.Add("@Customer_Name", Trim(.Item("Customer_Name")))
                    prmOptype = SqlCommand.Parameters.Add("@Contact_Person", Trim(.Item("Contact_Person")))
                    prmOptype = SqlCommand.Parameters.Add("@Type", Trim(.Item("Type")))
                    prmOptype = SqlCommand.Parameters.Add("@Address1", Trim(.Item("Address1")))
                    prmOptype = SqlCommand.Parameters.Add("@Address2", Trim(.Item("Address2")))
                    prmOptype = SqlCommand.Parameters.Add("@Area_Code", Trim(.Item("Area_Code")))
                    prmOptype = SqlCommand.Parameters.Add("@City", Trim(.Item("City")))
                    prmOptype = SqlCommand.Parameters.Add("@Zip_Code", Trim(.Item("Zip_Code")))
                    prmOptype = SqlCommand.Parameters.Add("@State", Trim(.Item("State")))
                    prmOptype = SqlCommand.Parameters.Add("@Country", Trim(.Item("Country")))
                    prmOptype = SqlCommand.Parameters.Add("@Phone", Trim(.Item("Phone")))
                    prmOptype = SqlCommand.Parameters.Add("@Fax", Trim(.Item("Fax")))
                    prmOptype = SqlCommand.Parameters.Add("@EmailId", Trim(.Item("EmailId")))
                    prmOptype = SqlCommand.Parameters.Add("@AccountsMailId", Trim(.Item("AccountsMailId")))
                    prmOptype = SqlCommand.Parameters.Add("@PurchaseMailId", Trim(.Item("PurchaseMailId")))
                    prmOptype = SqlCommand.Parameters.Add("@PurchaseMail_Pwd", Trim(.Item("PurchaseMail_Pwd")))
                    prmOptype = SqlCommand.Parameters.Add("@TIN_No", Trim(.Item("TIN_No")))
                    prmOptype = SqlCommand.Parameters.Add("@Exceed_Days", Trim(.Item("Exceed_Days")))
                    prmOptype = SqlCommand.Parameters.Add("@Active", Trim(.Item("Active")))
                    prmOptype = SqlCommand.Parameters.Add("@bank", Trim(.Item("bank")))
                    prmOptype = SqlCommand.Parameters.Add("@IssueDate", Trim(.Item("IssueDate")))
                    prmOptype = SqlCommand.Parameters.Add("@ExpiryDate", Trim(.Item("ExpiryDate")))
                    prmOptype = SqlCommand.Parameters.Add("@CreditLimit", Val(.Item("CreditLimit")))
                    If Trim(.Item("OpType")) = "New" Then
                        prmOptype = SqlCommand.Parameters.Add("@Created_By", Val(.Item("Created_By")))
                        prmOptype = SqlCommand.Parameters.Add("@Created_Date", Trim(.Item("Created_Date")))
                    Else
                        prmOptype = SqlCommand.Parameters.Add("@Modify_By", Val(.Item("Modify_By")))
                        prmOptype = SqlCommand.Parameters.Add("@Modify_Date", Trim(.Item("Modify_Date")))
                    End If
                    prmOptype = SqlCommand.Parameters.Add("@Optype", Trim(.Item("OpType")))
                    prmOptype = SqlCommand.Parameters.Add("@Company_Id", Val(.Item("Company_Id")))
                    prmOptype = SqlCommand.Parameters.Add("@Common", Val(.Item("Common")))
                    prmOptype = SqlCommand.Parameters.Add("@ZeroSales", Val(.Item("ZeroSales")))
                    prmOptype = SqlCommand.Parameters.Add("@STNo", Trim(.Item("STNo")))
                    prmOptype = SqlCommand.Parameters.Add("@GSTNo", Trim(.Item("GSTNo")))
                    prmOptype = SqlCommand.Parameters.Add("@PANNo", Trim(.Item("PANNo")))
                    prmOptype = SqlCommand.Parameters.Add("@Group_Id", Val(.Item("Group_Id")))
                    prmOptype = SqlCommand.Parameters.Add("@OpeningBal", Val(.Item("OpeningBal")))
                    prmOptype = SqlCommand.Parameters.Add("@OpeningDate", Trim(.Item("OpeningDate")))
                    prmOptype = SqlCommand.Parameters.Add("@AccBranch", Trim(.Item("AccBranch")))
                    prmOptype = SqlCommand.Parameters.Add("@AccNo", Trim(.Item("AccNo")))
                    prmOptype = SqlCommand.Parameters.Add("@IFSCCode", Trim(.Item("IFSCCode")))
                    prmOptype = SqlCommand.Parameters.Add("@SwiftCode", Trim(.Item("SwiftCode")))
                    prmOptype = SqlCommand.Parameters.Add("@MICRCode", Trim(.Item("MICRCode")))
                    prmOptype = SqlCommand.Parameters.Add("@GPAY_NO", Trim(.Item("GPAY_NO")))
                    prmOptype = SqlCommand.Parameters.Add("@Distance", Val(.Item("Distance")))
                    prmOptype = SqlCommand.Parameters.Add("@CustomerHo_id", Val(.Item("CustomerHo_id")))
                    prmOptype = SqlCommand.Parameters.Add("@CustomerHo_Name", Trim(.Item("CustomerHo_Name")))
                    prmOptype = SqlCommand.Parameters.Add("@CustomerHO", Trim(.Item("CustomerHO")))
                    prmOptype = SqlCommand.Parameters.Add("@Promotional", Trim(.Item("Promotional")))
                    prmOptype = SqlCommand.Parameters.Add("@OpenBalType", Trim(.Item("OpenBalType")))
                    prmOptype = SqlCommand.Parameters.Add("@WalkIN", Trim(.Item("WalkIN")))
                    prmOptype = SqlCommand.Parameters.Add("@Prefix", Trim(.Item("Prefix")))
                    prmOptype = SqlCommand.Parameters.Add("@TaxPer", Val(.Item("TaxPer")))
                    prmOptype = SqlCommand.Parameters.Add("@TaxType", Trim(.Item("TaxType")))
                    prmOptype = SqlCommand.Parameters.Add("@TaxCat", Trim(.Item("TaxCat")))
                    prmOptype = SqlCommand.Parameters.Add("@CityId", Val(.Item("CityId")))
                    prmOptype = SqlCommand.Parameters.Add("@Customer_Code", Trim(.Item("Customer_Code")))
                    prmOptype = SqlCommand.Parameters.Add("@RegisterType", Trim(.Item("RegisterType")))
                    prmOptype = SqlCommand.Parameters.Add("@StateId", Val(.Item("StateId")))
                    prmOptype = SqlCommand.Parameters.Add("@CountryId", Val(.Item("CountryId")))
                    prmOptype = SqlCommand.Parameters.Add("@StateCode", Trim(.Item("StateCode")))
                    prmOptype = SqlCommand.Parameters.Add("@Holdmail_Status", Trim(.Item("Holdmail_Status")))
                    prmOptype = SqlCommand.Parameters.Add("@Cur_UserId", Val(.Item("Cur_UserId")))
                    prmOptype = SqlCommand.Parameters.Add("@Cold_Call_Id", Val(.Item("Cold_Call_Id")))
                    prmOptype = SqlCommand.Parameters.Add("@NatureOfTrans", Trim(.Item("NatureOfTrans")))
                    prmOptype = SqlCommand.Parameters.Add("@TransPer", Trim(.Item("TransPer")))
                    prmOptype = SqlCommand.Parameters.Add("@indendreq", Trim(.Item("indendreq")))
                    prmOptype = SqlCommand.Parameters.Add("@apprvllevel", Trim(.Item("apprvllevel")))
                    prmOptype = SqlCommand.Parameters.Add("@IGSTApplicable", Trim(.Item("IGSTApplicable")))
                    prmOptype = SqlCommand.Parameters.Add("@Webportal", Trim(.Item("Webportal")))
                    prmOptype = SqlCommand.Parameters.Add("@Credit_Limit_Flg", Trim(.Item("Credit_Limit_Flg")))
                    prmOptype = SqlCommand.Parameters.Add("@ClosingBal", Val(.Item("ClosingBal")))
                    prmOptype = SqlCommand.Parameters.Add("@ClosingBalType", Trim(.Item("ClosingBalType")))
                    prmOptype = SqlCommand.Parameters.Add("@ClosingDate", Trim(.Item("ClosingDate")))
                    prmOptype = SqlCommand.Parameters.Add("@Customer_Id", Val(.Item("Customer_Id")))
                    prmOptype.Direction = ParameterDirection.InputOutput
                    prmOptype.DbType = DbType.Int32
                    SqlCommand.ExecuteNonQuery()
                    If Trim(.Item("OpType")) = "New" Then
                        Customer_Id = prmOptype.Value
                    Else
                        Customer_Id = Val(.Item("Customer_Id"))
                    End If
                End With

                Try
                    If TotAmt <> 0 Then
                        If ds.Tables("TBS_OPEN_DTL").Rows.Count <> 0 Then
                            Dim i As Integer
                            With ds.Tables("TBS_OPEN_DTL")
                                For i = 0 To .Rows.Count - 1
                                    SqlCommand = New SqlCommand
                                    prmOptype = New SqlParameter
                                    With SqlCommand
                                        .Connection = SqlCon
                                        .CommandText = "USP_Customer_Open_Dtl_Save"
                                        .CommandType = CommandType.StoredProcedure
                                        .Transaction = sqlTran
                                    End With
                                    prmOptype = SqlCommand.Parameters.Add("@BillNo", Trim(.Rows(i).Item("BillNo")))
                                    prmOptype = SqlCommand.Parameters.Add("@BillDate", Trim(.Rows(i).Item("BillDate")))
                                    prmOptype = SqlCommand.Parameters.Add("@CustomerId", Val(Customer_Id))
                                    prmOptype = SqlCommand.Parameters.Add("@Amount", Val(.Rows(i).Item("Amount")))
                                    prmOptype = SqlCommand.Parameters.Add("@Type", Trim(.Rows(i).Item("Type")))
                                    prmOptype = SqlCommand.Parameters.Add("@Optype", Trim(.Rows(i).Item("Optype")))
                                    prmOptype = SqlCommand.Parameters.Add("@BranchId", Val(.Rows(i).Item("BranchId")))
                                    SqlCommand.ExecuteNonQuery()

                                Next
                            End With
                        End If
                    End If
                Catch ex As NullReferenceException

                Catch ex As Exception
                    sqlTran.Rollback()
                    Return ex.Message
                End Try
            End If
            sqlTran.Commit()
            Return Customer_Id
        Catch SqlExec As SqlException
            sqlTran.Rollback()
            Return SqlExec.Message
        Finally
            prmOptype = Nothing
            sqlTran = Nothing
            SqlCommand = Nothing
            DisposeConnect()
        End Try

    End Function

#End Region

   
End Class
