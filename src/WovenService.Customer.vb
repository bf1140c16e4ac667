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

    ''' <summary>
    ''' Saves one designation row through USP_Designation_SAVE and returns its id as text, or the
    ''' SqlException message. For OpType "New" it sends the creator pair of fields; otherwise it
    ''' sends the modifier pair. Each call therefore passes only one of the two pairs.
    ''' </summary>
    <WebMethod(Description:="Bank Save")> _
    Public Function DesignationSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCommand As SqlCommand
        Dim SqlParam As New SqlParameter
        ' Designation_Id stays 0 when the converted DataSet has no tables, so the result is then
        ' "0".
        Dim Designation_Id As Long
        Dim ds As New DataSet
        ' Conversion happens before the Try, so XML that cannot be converted never reaches
        ' MakeConnect.
        ds = cnvtToDs(xmlDoc)
        Try
            MakeConnect()

            sqlTran = SqlCon.BeginTransaction()
            If ds.Tables.Count <> 0 Then
                SqlCommand = New SqlCommand
                SqlParam = New SqlParameter

                With SqlCommand
                    .Connection = SqlCon
                    .CommandText = "USP_Designation_SAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                ' Only row 0 of TBS_Designation_MST is sent. Any later rows are ignored.
                With ds.Tables("TBS_Designation_MST").Rows(0)
                    ' Designation_Code goes through Val, so only its leading digits are kept. For
                    ' example, "12A" is sent as 12 and "A12" as 0.
                    SqlParam = SqlCommand.Parameters.Add("@Designation_Code", Val(.Item("Designation_Code")))
                    SqlParam = SqlCommand.Parameters.Add("@Designation_Description", Trim(.Item("Designation_Description")))
                    ' Example: a "New" row sends @Created_By and @Created_Date. Any other OpType
                    ' sends @Modify_By and @Modify_Date instead.
                    If Trim(.Item("OpType")) = "New" Then
                        SqlParam = SqlCommand.Parameters.Add("@Created_By", Val(.Item("Created_By")))
                        SqlParam = SqlCommand.Parameters.Add("@Created_Date", Trim(.Item("Created_Date")))
                    Else
                        SqlParam = SqlCommand.Parameters.Add("@Modify_By", Val(.Item("Modify_By")))
                        SqlParam = SqlCommand.Parameters.Add("@Modify_Date", Trim(.Item("Modify_Date")))
                    End If
                    SqlParam = SqlCommand.Parameters.Add("@Optype", Trim(.Item("OpType")))
                    ' Being added last, @Designation_Id is the parameter that SqlParam refers to.
                    ' The next two lines turn it into an Int32 InputOutput slot that the procedure
                    ' can fill.
                    SqlParam = SqlCommand.Parameters.Add("@Designation_Id", Val(.Item("Designation_Id")))
                    SqlParam.Direction = ParameterDirection.InputOutput
                    SqlParam.DbType = DbType.Int32
                    SqlCommand.ExecuteNonQuery()

                    ' For "New", the id comes from the procedure's output value. For any other
                    ' OpType, the posted Designation_Id is returned unchanged.
                    If Trim(.Item("OpType")) = "New" Then
                        Designation_Id = SqlParam.Value
                    Else
                        Designation_Id = Val(.Item("Designation_Id"))
                    End If
                End With
            End If
            sqlTran.Commit()

            ' The Long id is converted to the String return type, for example 9 becomes "9".
            Return Designation_Id

        Catch SqlExec As SqlException
            ' A SqlException from the procedure rolls the transaction back, and its message
            ' replaces the id.
            sqlTran.Rollback()
            Return SqlExec.Message
        Finally
            ' This Finally runs after either Return. It clears the shared sqlTran and closes the
            ' connection.
            SqlParam = Nothing
            sqlTran = Nothing
            SqlCommand = Nothing
            DisposeConnect()
        End Try

    End Function

#End Region


#Region "AgingSlab"

    ''' <summary>
    ''' Saves every row of tblInvoiceAgeing through AgeingSlabSave inside a single transaction and
    ''' numbers the slabs by their row position. A SqlException on any row rolls back all rows
    ''' already sent and returns the message.
    ''' </summary>
    <WebMethod(Description:="Aging Save")> _
    Public Function AgingSlabSave(ByVal xmlDoc As XmlDocument) As String

        Dim SqlCommand As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim ds As New DataSet
        Dim i As Integer
        ' cnvtToDs runs outside the Try, so a conversion failure is not handled by the Catch
        ' below.
        ds = cnvtToDs(xmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            Dim AgeingSlabId As Long
            If ds.Tables.Count <> 0 Then
                ' If the table exists but has no rows, the transaction is committed without any
                ' command having run.
                If ds.Tables("tblInvoiceAgeing").Rows.Count <> 0 Then
                    With ds.Tables("tblInvoiceAgeing")
                        For i = 0 To .Rows.Count - 1
                            ' A new command is built for each row so that each execution carries
                            ' only that row's parameters. Reusing one command would add a second
                            ' set of the same parameter names.
                            SqlCommand = New SqlCommand
                            SqlParam = New SqlParameter
                            With SqlCommand
                                .Connection = SqlCon
                                .CommandText = "AgeingSlabSave"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            SqlParam = SqlCommand.Parameters.Add("@CompanyId", Val(.Rows(i).Item("CompanyId")))
                            SqlParam = SqlCommand.Parameters.Add("@SlabType", Trim(.Rows(i).Item("SlabType")))
                            SqlParam = SqlCommand.Parameters.Add("@RangeValue", Trim(.Rows(i).Item("RangeValue")))
                            ' RangeFrom and RangeTo go through Val. For example, "30" is sent as
                            ' 30 and an empty cell as 0.
                            SqlParam = SqlCommand.Parameters.Add("@RangeFrom", Val(.Rows(i).Item("RangeFrom")))
                            SqlParam = SqlCommand.Parameters.Add("@RangeTo", Val(.Rows(i).Item("RangeTo")))
                            ' SlNo comes from the row's position, not from the data. The first row
                            ' gets 1 and the third row gets 3, so changing the row order in the
                            ' XML renumbers the slabs.
                            SqlParam = SqlCommand.Parameters.Add("@SlNo", Val(i + 1))
                            SqlCommand.ExecuteNonQuery()
                        Next
                    End With
                End If
            End If
            ' All slab rows are committed together only after the loop has finished without a
            ' SqlException.
            sqlTran.Commit()
        Catch SqlExec As SqlException
            ' Rollback discards every slab row saved earlier in the loop.
            sqlTran.Rollback()
            Return SqlExec.Message
        Finally
            SqlParam = Nothing
            sqlTran = Nothing
            SqlCommand = Nothing
            DisposeConnect()
        End Try

    End Function

#End Region

#Region "Customer"

    ''' <summary>
    ''' Saves one customer master row through USP_CUSTOMER_SAVE. When TotAmt is nonzero, it then
    ''' saves the opening-balance rows, linked to the saved customer id, in the same transaction.
    ''' The result is the customer id as text or an error message.
    ''' </summary>
    <WebMethod(Description:="Customer Save")> _
    Public Function CustomerSave(ByVal xmlDoc As XmlDocument, ByVal TotAmt As Double) As String
        Dim SqlCommand As SqlCommand
        Dim SqlParam As New SqlParameter
        ' Customer_Id stays 0 when the DataSet has no tables. It feeds both the return value and
        ' every opening-balance row.
        Dim Customer_Id As Long
        Dim ds As New DataSet
        ds = cnvtToDs(xmlDoc)
        Try
            MakeConnect()

            sqlTran = SqlCon.BeginTransaction()
            If ds.Tables.Count <> 0 Then
                SqlCommand = New SqlCommand
                SqlParam = New SqlParameter

                With SqlCommand
                    .Connection = SqlCon
                    .CommandText = "USP_CUSTOMER_SAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                ' Only row 0 of TBS_CUSTOMER_MST is used. The many fields go through either Trim,
                ' which sends text, or Val, which sends a number, following the same split as the
                ' other save methods.
                With ds.Tables("TBS_CUSTOMER_MST").Rows(0)
                    SqlParam = SqlCommand.Parameters.Add("@Customer_Name", Trim(.Item("Customer_Name")))
                    SqlParam = SqlCommand.Parameters.Add("@Contact_Person", Trim(.Item("Contact_Person")))
                    SqlParam = SqlCommand.Parameters.Add("@Type", Trim(.Item("Type")))
                    SqlParam = SqlCommand.Parameters.Add("@Address1", Trim(.Item("Address1")))
                    SqlParam = SqlCommand.Parameters.Add("@Address2", Trim(.Item("Address2")))
                    SqlParam = SqlCommand.Parameters.Add("@Area_Code", Trim(.Item("Area_Code")))
                    SqlParam = SqlCommand.Parameters.Add("@City", Trim(.Item("City")))
                    SqlParam = SqlCommand.Parameters.Add("@Zip_Code", Trim(.Item("Zip_Code")))
                    SqlParam = SqlCommand.Parameters.Add("@State", Trim(.Item("State")))
                    SqlParam = SqlCommand.Parameters.Add("@Country", Trim(.Item("Country")))
                    SqlParam = SqlCommand.Parameters.Add("@Phone", Trim(.Item("Phone")))
                    SqlParam = SqlCommand.Parameters.Add("@Fax", Trim(.Item("Fax")))
                    SqlParam = SqlCommand.Parameters.Add("@EmailId", Trim(.Item("EmailId")))
                    SqlParam = SqlCommand.Parameters.Add("@AccountsMailId", Trim(.Item("AccountsMailId")))
                    SqlParam = SqlCommand.Parameters.Add("@PurchaseMailId", Trim(.Item("PurchaseMailId")))
                    SqlParam = SqlCommand.Parameters.Add("@PurchaseMail_Pwd", Trim(.Item("PurchaseMail_Pwd")))
                    SqlParam = SqlCommand.Parameters.Add("@TIN_No", Trim(.Item("TIN_No")))
                    SqlParam = SqlCommand.Parameters.Add("@Exceed_Days", Trim(.Item("Exceed_Days")))
                    SqlParam = SqlCommand.Parameters.Add("@Active", Trim(.Item("Active")))
                    SqlParam = SqlCommand.Parameters.Add("@bank", Trim(.Item("bank")))
                    SqlParam = SqlCommand.Parameters.Add("@IssueDate", Trim(.Item("IssueDate")))
                    SqlParam = SqlCommand.Parameters.Add("@ExpiryDate", Trim(.Item("ExpiryDate")))
                    SqlParam = SqlCommand.Parameters.Add("@CreditLimit", Val(.Item("CreditLimit")))
                    ' For "New", @Created_By and @Created_Date are sent. For any other OpType,
                    ' @Modify_By and @Modify_Date are sent. The procedure never receives both
                    ' pairs in one call.
                    If Trim(.Item("OpType")) = "New" Then
                        SqlParam = SqlCommand.Parameters.Add("@Created_By", Val(.Item("Created_By")))
                        SqlParam = SqlCommand.Parameters.Add("@Created_Date", Trim(.Item("Created_Date")))
                    Else
                        SqlParam = SqlCommand.Parameters.Add("@Modify_By", Val(.Item("Modify_By")))
                        SqlParam = SqlCommand.Parameters.Add("@Modify_Date", Trim(.Item("Modify_Date")))
                    End If
                    SqlParam = SqlCommand.Parameters.Add("@Optype", Trim(.Item("OpType")))
                    SqlParam = SqlCommand.Parameters.Add("@Company_Id", Val(.Item("Company_Id")))
                    SqlParam = SqlCommand.Parameters.Add("@Common", Val(.Item("Common")))
                    SqlParam = SqlCommand.Parameters.Add("@ZeroSales", Val(.Item("ZeroSales")))
                    SqlParam = SqlCommand.Parameters.Add("@STNo", Trim(.Item("STNo")))
                    SqlParam = SqlCommand.Parameters.Add("@GSTNo", Trim(.Item("GSTNo")))
                    SqlParam = SqlCommand.Parameters.Add("@PANNo", Trim(.Item("PANNo")))
                    SqlParam = SqlCommand.Parameters.Add("@Group_Id", Val(.Item("Group_Id")))
                    SqlParam = SqlCommand.Parameters.Add("@OpeningBal", Val(.Item("OpeningBal")))
                    SqlParam = SqlCommand.Parameters.Add("@OpeningDate", Trim(.Item("OpeningDate")))
                    SqlParam = SqlCommand.Parameters.Add("@AccBranch", Trim(.Item("AccBranch")))
                    SqlParam = SqlCommand.Parameters.Add("@AccNo", Trim(.Item("AccNo")))
                    SqlParam = SqlCommand.Parameters.Add("@IFSCCode", Trim(.Item("IFSCCode")))
                    SqlParam = SqlCommand.Parameters.Add("@SwiftCode", Trim(.Item("SwiftCode")))
                    SqlParam = SqlCommand.Parameters.Add("@MICRCode", Trim(.Item("MICRCode")))
                    SqlParam = SqlCommand.Parameters.Add("@GPAY_NO", Trim(.Item("GPAY_NO")))
                    SqlParam = SqlCommand.Parameters.Add("@Distance", Val(.Item("Distance")))
                    SqlParam = SqlCommand.Parameters.Add("@CustomerHo_id", Val(.Item("CustomerHo_id")))
                    SqlParam = SqlCommand.Parameters.Add("@CustomerHo_Name", Trim(.Item("CustomerHo_Name")))
                    SqlParam = SqlCommand.Parameters.Add("@CustomerHO", Trim(.Item("CustomerHO")))
                    SqlParam = SqlCommand.Parameters.Add("@Promotional", Trim(.Item("Promotional")))
                    SqlParam = SqlCommand.Parameters.Add("@OpenBalType", Trim(.Item("OpenBalType")))
                    SqlParam = SqlCommand.Parameters.Add("@WalkIN", Trim(.Item("WalkIN")))
                    SqlParam = SqlCommand.Parameters.Add("@Prefix", Trim(.Item("Prefix")))
                    SqlParam = SqlCommand.Parameters.Add("@TaxPer", Val(.Item("TaxPer")))
                    SqlParam = SqlCommand.Parameters.Add("@TaxType", Trim(.Item("TaxType")))
                    SqlParam = SqlCommand.Parameters.Add("@TaxCat", Trim(.Item("TaxCat")))
                    SqlParam = SqlCommand.Parameters.Add("@CityId", Val(.Item("CityId")))
                    SqlParam = SqlCommand.Parameters.Add("@Customer_Code", Trim(.Item("Customer_Code")))
                    SqlParam = SqlCommand.Parameters.Add("@RegisterType", Trim(.Item("RegisterType")))
                    SqlParam = SqlCommand.Parameters.Add("@StateId", Val(.Item("StateId")))
                    SqlParam = SqlCommand.Parameters.Add("@CountryId", Val(.Item("CountryId")))
                    SqlParam = SqlCommand.Parameters.Add("@StateCode", Trim(.Item("StateCode")))
                    SqlParam = SqlCommand.Parameters.Add("@Holdmail_Status", Trim(.Item("Holdmail_Status")))
                    SqlParam = SqlCommand.Parameters.Add("@Cur_UserId", Val(.Item("Cur_UserId")))
                    SqlParam = SqlCommand.Parameters.Add("@Cold_Call_Id", Val(.Item("Cold_Call_Id")))
                    SqlParam = SqlCommand.Parameters.Add("@NatureOfTrans", Trim(.Item("NatureOfTrans")))
                    SqlParam = SqlCommand.Parameters.Add("@TransPer", Trim(.Item("TransPer")))
                    SqlParam = SqlCommand.Parameters.Add("@indendreq", Trim(.Item("indendreq")))
                    SqlParam = SqlCommand.Parameters.Add("@apprvllevel", Trim(.Item("apprvllevel")))
                    SqlParam = SqlCommand.Parameters.Add("@IGSTApplicable", Trim(.Item("IGSTApplicable")))
                    SqlParam = SqlCommand.Parameters.Add("@Webportal", Trim(.Item("Webportal")))
                    SqlParam = SqlCommand.Parameters.Add("@Credit_Limit_Flg", Trim(.Item("Credit_Limit_Flg")))
                    SqlParam = SqlCommand.Parameters.Add("@ClosingBal", Val(.Item("ClosingBal")))
                    SqlParam = SqlCommand.Parameters.Add("@ClosingBalType", Trim(.Item("ClosingBalType")))
                    SqlParam = SqlCommand.Parameters.Add("@ClosingDate", Trim(.Item("ClosingDate")))
                    ' @Customer_Id is the last parameter added, so SqlParam refers to it. It
                    ' becomes an Int32 InputOutput value that the procedure can set to a new id.
                    SqlParam = SqlCommand.Parameters.Add("@Customer_Id", Val(.Item("Customer_Id")))
                    SqlParam.Direction = ParameterDirection.InputOutput
                    SqlParam.DbType = DbType.Int32
                    SqlCommand.ExecuteNonQuery()
                    ' Example: a "New" customer whose procedure writes 105 back gets Customer_Id
                    ' 105. Any other OpType keeps the posted Customer_Id.
                    If Trim(.Item("OpType")) = "New" Then
                        Customer_Id = SqlParam.Value
                    Else
                        Customer_Id = Val(.Item("Customer_Id"))
                    End If
                End With

                ' This inner Try handles failures in the opening-balance rows separately from the
                ' master save, because its Catch for Exception also catches any SqlException
                ' raised here.
                Try
                    ' TotAmt only decides whether opening rows are saved; its value is never sent.
                    ' When TotAmt is 0, the rows are skipped even if TBS_OPEN_DTL contains data.
                    If TotAmt <> 0 Then
                        ' If TBS_OPEN_DTL is absent, Tables returns Nothing and reading Rows
                        ' raises a NullReferenceException. The empty handler below swallows it, so
                        ' the master row and any opening rows already saved are still committed.
                        If ds.Tables("TBS_OPEN_DTL").Rows.Count <> 0 Then
                            Dim i As Integer
                            With ds.Tables("TBS_OPEN_DTL")
                                For i = 0 To .Rows.Count - 1
                                    ' A new command for each opening row keeps its parameters
                                    ' separate, all running in sqlTran.
                                    SqlCommand = New SqlCommand
                                    SqlParam = New SqlParameter
                                    With SqlCommand
                                        .Connection = SqlCon
                                        .CommandText = "USP_Customer_Open_Dtl_Save"
                                        .CommandType = CommandType.StoredProcedure
                                        .Transaction = sqlTran
                                    End With
                                    SqlParam = SqlCommand.Parameters.Add("@BillNo", Trim(.Rows(i).Item("BillNo")))
                                    SqlParam = SqlCommand.Parameters.Add("@BillDate", Trim(.Rows(i).Item("BillDate")))
                                    ' Every opening row is linked to the id produced by the master
                                    ' save. For example, a new customer saved as 105 gets
                                    ' CustomerId 105 on each opening row.
                                    SqlParam = SqlCommand.Parameters.Add("@CustomerId", Val(Customer_Id))
                                    SqlParam = SqlCommand.Parameters.Add("@Amount", Val(.Rows(i).Item("Amount")))
                                    SqlParam = SqlCommand.Parameters.Add("@Type", Trim(.Rows(i).Item("Type")))
                                    ' Each opening row carries its own Optype, which is
                                    ' independent of the master row's OpType.
                                    SqlParam = SqlCommand.Parameters.Add("@Optype", Trim(.Rows(i).Item("Optype")))
                                    SqlParam = SqlCommand.Parameters.Add("@BranchId", Val(.Rows(i).Item("BranchId")))
                                    SqlCommand.ExecuteNonQuery()

                                Next
                            End With
                        End If
                    End If
                Catch ex As NullReferenceException

                Catch ex As Exception
                    ' Any other failure in the opening rows, including a SqlException, rolls back
                    ' the whole transaction, master row included, and returns the message here.
                    ' The outer SqlException handler never sees it.
                    sqlTran.Rollback()
                    Return ex.Message
                End Try
            End If
            ' Commit keeps the master row and its opening rows together.
            sqlTran.Commit()
            ' The Long id is converted to text for the String result, for example 105 becomes
            ' "105".
            Return Customer_Id
        Catch SqlExec As SqlException
            ' This handles SqlExceptions from the master save. Everything sent so far in the
            ' transaction is rolled back.
            sqlTran.Rollback()
            Return SqlExec.Message
        Finally
            ' Finally clears sqlTran and closes the connection on every path, including the Return
            ' inside the inner Catch.
            SqlParam = Nothing
            sqlTran = Nothing
            SqlCommand = Nothing
            DisposeConnect()
        End Try

    End Function

#End Region

   
End Class
