Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Drawing.Imaging
Imports System.Xml
Imports CALLAVEL.TARGET.BS.Utilites

Partial Public Class WovenService
    Inherits System.Web.Services.WebService


#Region "Transaction Import From Access"

    ''' <summary>
    ''' Imports items from the ItemMaster table in one transaction, calling USP_Item_AccessImport
    ''' once per row. The reply, as text, is the number of rows whose written-back value is above
    ''' zero. For three rows where the procedure writes back 5, 0 and 8, the reply is "2". A
    ''' SqlException rolls back every row and returns its message.
    ''' </summary>
    <WebMethod(Description:="AccesImport")>
    Public Function Import_Item_From_Access(Ds As DataSet) As String
        Dim Sqlcom As SqlCommand
        Dim sqlPar As SqlParameter = New SqlParameter
        Dim count As Integer = 0

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()

            For i As Integer = 0 To Ds.Tables("ItemMaster").Rows.Count - 1
                Sqlcom = New SqlCommand
                sqlPar = New SqlParameter
                With Sqlcom
                    .Connection = SqlCon
                    .CommandText = "USP_Item_AccessImport"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran

                End With
                sqlPar = Sqlcom.Parameters.AddWithValue("@Product_Details_Description", Trim(Ds.Tables("ItemMaster").Rows(i).Item("sDescription").ToString))
                sqlPar = Sqlcom.Parameters.AddWithValue("@Category_code", Trim(Ds.Tables("ItemMaster").Rows(i).Item("fsCategoryCode").ToString))
                sqlPar = Sqlcom.Parameters.AddWithValue("@UOM", Trim(Ds.Tables("ItemMaster").Rows(i).Item("sUnit").ToString))
                sqlPar = Sqlcom.Parameters.AddWithValue("@Brand", Trim(Ds.Tables("ItemMaster").Rows(i).Item("sBrand").ToString))
                sqlPar = Sqlcom.Parameters.AddWithValue("@Purchase_Rate", Trim(Ds.Tables("ItemMaster").Rows(i).Item("nPurchaseRate").ToString))
                sqlPar = Sqlcom.Parameters.AddWithValue("@Sales_Rate", Trim(Ds.Tables("ItemMaster").Rows(i).Item("nSalesRate").ToString))
                sqlPar = Sqlcom.Parameters.AddWithValue("@VAT_Percentage", Val(Ds.Tables("ItemMaster").Rows(i).Item("nVatPer").ToString))
                ' Substring(2) drops the first two characters of psItemCode. A code shorter than
                ' two characters makes Substring throw.
                sqlPar = Sqlcom.Parameters.AddWithValue("@Product_Code", Trim(Ds.Tables("ItemMaster").Rows(i).Item("psItemCode").ToString.Substring(2)))
                ' @Product_Code is the last parameter added, so it becomes the InputOutput Int64
                ' parameter whose returned value decides whether the row is counted.
                sqlPar.Direction = ParameterDirection.InputOutput
                sqlPar.DbType = DbType.Int64
                Sqlcom.ExecuteNonQuery()
                ' Val reads the returned value as a number, so only positive results add to the
                ' count.
                If Val(sqlPar.Value) > 0 Then
                    count = count + 1
                End If
            Next

            sqlTran.Commit()

            Import_Item_From_Access = count.ToString
        Catch sqlexp As SqlException
            sqlTran.Rollback()
            Return sqlexp.Message
        Finally
            sqlPar = Nothing
            Sqlcom = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try
    End Function

#End Region


#Region "Braanch Wise Opening Balance 6-12-2019"

    ''' <summary>
    ''' Writes branch-wise opening balances from TBS_Branch_Wise_Opening_Balance in one transaction.
    ''' When the first row's Optype is "Edit", every row is first passed to
    ''' Usp_Branch_wise_Opening_Balance_Delete. Then every row is passed to
    ''' Usp_Branch_Wise_Opening_Balance. So in edit mode each row goes through the delete procedure
    ''' before the save procedure. SavID is never assigned, so success returns "0" and failure
    ''' returns a SqlException's message.
    ''' </summary>
    <WebMethod(Description:="Branch Wise Opening Balance Save")>
    Public Function BranchWiswOpeningBalanceSave(xmlDoc As System.Xml.XmlDocument) As String
        Dim Sqlcom As SqlCommand
        Dim sqlPar As SqlParameter = New SqlParameter
        Dim SavID As Long
        Dim OpeningBalanceDs As New DataSet
        Dim i As Integer

        OpeningBalanceDs = cnvtToDs(xmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            ' Only the first row's Optype decides whether the delete pass runs. This check reads
            ' Rows(0) before the row count is tested, so the table needs at least one row.
            If OpeningBalanceDs.Tables("TBS_Branch_Wise_Opening_Balance").Rows(0).Item("Optype") = "Edit" Then
                If OpeningBalanceDs.Tables("TBS_Branch_Wise_Opening_Balance").Rows.Count <> 0 Then
                    With OpeningBalanceDs.Tables("TBS_Branch_Wise_Opening_Balance")
                        For i = 0 To .Rows.Count - 1
                            Sqlcom = New SqlCommand
                            sqlPar = New SqlParameter
                            With Sqlcom
                                .Connection = SqlCon
                                .CommandText = "Usp_Branch_wise_Opening_Balance_Delete"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            sqlPar = Sqlcom.Parameters.Add("@Company_Id", Val(.Rows(i).Item("Company_Id")))
                            sqlPar = Sqlcom.Parameters.Add("@Branch_Id", Val(.Rows(i).Item("Branch_Id")))
                            sqlPar = Sqlcom.Parameters.Add("@Category_Id", Val(.Rows(i).Item("Category_Id")))
                            sqlPar = Sqlcom.Parameters.Add("@Product_Id", Val(.Rows(i).Item("Product_Id")))
                            ' The delete call receives the same key and value columns as the save,
                            ' but not FinancialYear or the unit columns.
                            sqlPar = Sqlcom.Parameters.Add("@Opening_Balance", Val(.Rows(i).Item("Opening_Balance")))
                            sqlPar = Sqlcom.Parameters.Add("@Opening_date", Trim(.Rows(i).Item("Opening_date")))
                            sqlPar = Sqlcom.Parameters.Add("@Rate", Val(.Rows(i).Item("Rate")))
                            sqlPar = Sqlcom.Parameters.Add("@WareHouseId", Val(.Rows(i).Item("WareHouseId")))
                            sqlPar = Sqlcom.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))

                            Sqlcom.ExecuteNonQuery()

                        Next
                    End With
                End If
            End If
            ' A NullReferenceException raised in this block is swallowed and the transaction is
            ' still committed. Other exceptions pass to the outer handlers.
            Try
                If OpeningBalanceDs.Tables("TBS_Branch_Wise_Opening_Balance").Rows.Count <> 0 Then
                    With OpeningBalanceDs.Tables("TBS_Branch_Wise_Opening_Balance")
                        For i = 0 To .Rows.Count - 1
                            Sqlcom = New SqlCommand
                            sqlPar = New SqlParameter
                            With Sqlcom
                                .Connection = SqlCon
                                .CommandText = "Usp_Branch_Wise_Opening_Balance"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            sqlPar = Sqlcom.Parameters.Add("@Company_Id", Val(.Rows(i).Item("Company_Id")))
                            sqlPar = Sqlcom.Parameters.Add("@Branch_Id", Val(.Rows(i).Item("Branch_Id")))
                            sqlPar = Sqlcom.Parameters.Add("@Category_Id", Val(.Rows(i).Item("Category_Id")))
                            sqlPar = Sqlcom.Parameters.Add("@Product_Id", Val(.Rows(i).Item("Product_Id")))
                            sqlPar = Sqlcom.Parameters.Add("@Opening_Balance", Val(.Rows(i).Item("Opening_Balance")))
                            sqlPar = Sqlcom.Parameters.Add("@Opening_date", Trim(.Rows(i).Item("Opening_date")))
                            sqlPar = Sqlcom.Parameters.Add("@Rate", Val(.Rows(i).Item("Rate")))
                            sqlPar = Sqlcom.Parameters.Add("@FinancialYear", Trim(.Rows(i).Item("FinancialYear")))
                            sqlPar = Sqlcom.Parameters.Add("@WareHouseId", Val(.Rows(i).Item("WareHouseId")))
                            sqlPar = Sqlcom.Parameters.Add("@UOMId", Val(.Rows(i).Item("UOMId")))
                            sqlPar = Sqlcom.Parameters.Add("@PriOpening_Balance", Val(.Rows(i).Item("PriOpening_Balance")))
                            sqlPar = Sqlcom.Parameters.Add("@PriRate", Val(.Rows(i).Item("PriRate")))
                            sqlPar = Sqlcom.Parameters.Add("@PriUOMId", Val(.Rows(i).Item("PriUOMId")))
                            sqlPar = Sqlcom.Parameters.Add("@ConQty", Val(.Rows(i).Item("ConQty")))
                            sqlPar = Sqlcom.Parameters.Add("@ACT_OpenBal", Val(.Rows(i).Item("ACT_OpenBal")))
                            sqlPar = Sqlcom.Parameters.Add("@Act_Rate", Val(.Rows(i).Item("Act_Rate")))
                            sqlPar = Sqlcom.Parameters.Add("@Act_UOM", Val(.Rows(i).Item("Act_UOM")))
                            ' OpType is sent per row, so rows in one request may carry different
                            ' values, even though only the first row chose the delete pass.
                            sqlPar = Sqlcom.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))
                            sqlPar = Sqlcom.Parameters.Add("@OtherDes", Trim(.Rows(i).Item("OtherDes")))
                            Sqlcom.ExecuteNonQuery()
                        Next
                    End With
                End If

            Catch ex As NullReferenceException

            End Try

            sqlTran.Commit()

            BranchWiswOpeningBalanceSave = SavID
        Catch sqlexp As SqlException
            sqlTran.Rollback()
            Return sqlexp.Message
        Finally
            Sqlcom = Nothing
            sqlPar = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try

    End Function

#End Region


#Region "Transaction Import From Access"

    ''' <summary>
    ''' Builds a year-month-day string by joining the year with the month and the day, each padded
    ''' to two digits when below 10. For month 3 and day 7 the text ends in "0307". It is also
    ''' exposed as a web method.
    ''' </summary>
    <WebMethod(Description:="AccesTransactImport")>
    Public Function DtToYMD(ByVal dtDate As Date) As String
        DtToYMD = Year(dtDate) & IIf(Month(dtDate) < 10, "0" & Month(dtDate), Month(dtDate)) & IIf(Day(dtDate) < 10, "0" & Day(dtDate), Day(dtDate))
    End Function

    ''' <summary>
    ''' Imports one quotation from the first table of DS. A header is created through
    ''' USB_Transaction_Header for the first row's customer code and today's date. If the procedure
    ''' writes back a nonzero quotation id, every row of the table is added as a detail line under
    ''' that id through USB_Transaction_Detail. The reply is the row count ExecuteNonQuery reported
    ''' for the header call, not the quotation id.
    ''' </summary>
    <WebMethod(Description:="AccesTransactImport")>
    Public Function ImportTransactionDataFromAccess(DS As DataSet, Company_ID As Long) As String
        Dim Sqlcom As SqlCommand
        Dim sqlPar As SqlParameter = New SqlParameter
        Dim HeaderRowsAffected As Integer = 0
        Dim QtnID As Integer

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()

            Sqlcom = New SqlCommand
            sqlPar = New SqlParameter

            With Sqlcom
                .Connection = SqlCon
                .CommandText = "USB_Transaction_Header"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' The customer code is read only from the first row, minus its first two characters;
            ' the other rows' customer codes are not read.
            sqlPar = Sqlcom.Parameters.AddWithValue("@CustomerCode", Trim(DS.Tables(0).Rows(0).Item("fsCustomerCode").ToString.Substring(2)))
            ' The short date string is converted back to a Date for DtToYMD using the current
            ' culture, so the quotation date becomes today's date in year-month-day form.
            sqlPar = Sqlcom.Parameters.AddWithValue("@Quotation_Date", DtToYMD(Trim(Date.Now.ToShortDateString)))
            sqlPar = Sqlcom.Parameters.AddWithValue("@Company_Id", Val(Company_ID))
            ' @Quotaion_Id is sent as 0. As the last parameter it is made InputOutput Int64, so
            ' the procedure can write the new quotation id back into it.
            sqlPar = Sqlcom.Parameters.AddWithValue("@Quotaion_Id", Val(0))
            sqlPar.Direction = ParameterDirection.InputOutput
            sqlPar.DbType = DbType.Int64
            HeaderRowsAffected = Sqlcom.ExecuteNonQuery()
            QtnID = sqlPar.Value
            ' When the header procedure leaves the id at 0, no details are written, but the
            ' transaction is still committed.
            If Not QtnID = 0 Then
                For i As Integer = 0 To DS.Tables(0).Rows.Count - 1
                    Sqlcom = New SqlCommand
                    sqlPar = New SqlParameter
                    With Sqlcom
                        .Connection = SqlCon
                        .CommandText = "USB_Transaction_Detail"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With
                    sqlPar = Sqlcom.Parameters.AddWithValue("@Quotation_Id", Val(QtnID))
                    ' Unlike the customer code in the header, the item code here is sent without
                    ' dropping its first two characters.
                    sqlPar = Sqlcom.Parameters.AddWithValue("@Product_Details_Code", Trim(DS.Tables(0).Rows(i).Item("psItemCode").ToString))
                    sqlPar = Sqlcom.Parameters.AddWithValue("@Rate", Val(DS.Tables(0).Rows(i).Item("sRate")))
                    sqlPar = Sqlcom.Parameters.AddWithValue("@Unit", Trim(DS.Tables(0).Rows(i).Item("sUnit").ToString))
                    SqlDataAdap = New SqlDataAdapter(Sqlcom)
                    Sqlcom.ExecuteNonQuery()
                Next
            End If
            sqlTran.Commit()
            ImportTransactionDataFromAccess = HeaderRowsAffected.ToString
        Catch sqlexp As SqlException
            sqlTran.Rollback()
            Return sqlexp.Message
        Finally
            sqlPar = Nothing
            Sqlcom = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try
    End Function

#End Region

#Region "Company Log Save"

    ''' <summary>
    ''' Saves company-access rows from tbl_CompanyLog_dtl in one transaction. If the first row's
    ''' OpType is "Edit", all existing rows for that row's UserId are deleted with a parameterized
    ''' statement. Each incoming row is then saved through usp_companylog_dtl_save. SavID is never
    ''' assigned, so success returns "0".
    ''' </summary>
    <WebMethod(Description:="Company Log Save")>
    Public Function CompanyLogsave(xmlDoc As System.Xml.XmlDocument) As String
        Dim Sqlcom As SqlCommand
        Dim sqlPar As SqlParameter = New SqlParameter
        Dim SavID As Long
        Dim CompanyLogDs As New DataSet
        Dim i As Integer

        CompanyLogDs = cnvtToDs(xmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()


            ' A missing tbl_CompanyLog_dtl table makes Tables return Nothing. The resulting
            ' NullReferenceException is swallowed, and the empty transaction is committed.
            Try
                If CompanyLogDs.Tables("tbl_CompanyLog_dtl").Rows.Count <> 0 Then

                    ' i is still 0 here, so the first row alone decides whether the delete runs,
                    ' and its UserId chooses which rows are removed.
                    If CompanyLogDs.Tables("tbl_CompanyLog_dtl").Rows(i).Item("OpType") = "Edit" Then

                        Sqlcom = New SqlCommand
                        sqlPar = New SqlParameter
                        With Sqlcom
                            .Connection = SqlCon
                            .CommandText = " Delete from tbl_CompanyLog_dtl where userID=@userID"
                            .CommandType = CommandType.Text
                            .Transaction = sqlTran
                            ' The user id is bound as a parameter rather than joined into the SQL
                            ' text.
                            .Parameters.AddWithValue("@userID", CompanyLogDs.Tables("tbl_CompanyLog_dtl").Rows(i).Item("UserId"))
                            .ExecuteNonQuery()
                        End With
                    End If

                    With CompanyLogDs.Tables("tbl_CompanyLog_dtl")
                        For i = 0 To .Rows.Count - 1
                            Sqlcom = New SqlCommand
                            sqlPar = New SqlParameter
                            With Sqlcom
                                .Connection = SqlCon
                                .CommandText = "usp_companylog_dtl_save"
                                .CommandType = CommandType.StoredProcedure
                                .Transaction = sqlTran
                            End With
                            sqlPar = Sqlcom.Parameters.Add("@userID", Val(.Rows(i).Item("UserId")))
                            sqlPar = Sqlcom.Parameters.Add("@Company_Id", Val(.Rows(i).Item("Company_Id")))
                            sqlPar = Sqlcom.Parameters.Add("@Company_Name", Trim(.Rows(i).Item("Company_Name")))
                            sqlPar = Sqlcom.Parameters.Add("@Company_Code", Trim(.Rows(i).Item("Company_Code")))
                            sqlPar = Sqlcom.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))
                            Sqlcom.ExecuteNonQuery()
                        Next
                    End With
                End If
            Catch ex As NullReferenceException
            End Try

            sqlTran.Commit()

            CompanyLogsave = SavID
        Catch sqlexp As SqlException
            sqlTran.Rollback()
            Return sqlexp.Message
        Finally
            Sqlcom = Nothing
            sqlPar = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try
    End Function

#End Region

#Region "Branch Log Save"

    ''' <summary>
    ''' Saves branch-access rows from tbl_BranchLog_dtl in one transaction. When the first row's
    ''' OpType is "Edit", existing rows matching that row's Company_Id and UserID are deleted first.
    ''' Every incoming row is then saved through usp_Branchlog_dtl_save. Any exception rolls back
    ''' and its message becomes the reply; success returns "0".
    ''' </summary>
    <WebMethod(Description:="Branch Log Save")>
    Public Function BranchLogsave(xmlDoc As System.Xml.XmlDocument) As String

        Dim Sqlcom As SqlCommand
        Dim sqlPar As SqlParameter = New SqlParameter
        Dim SavID As Long
        Dim BranchLogDs As New DataSet
        Dim i As Integer

        BranchLogDs = cnvtToDs(xmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()

            If BranchLogDs.Tables("tbl_BranchLog_dtl").Rows.Count <> 0 Then


                ' i is 0 before the loop, so the first row's OpType, Company_Id and UserID drive
                ' the delete.
                If BranchLogDs.Tables("tbl_BranchLog_dtl").Rows(i).Item("OpType") = "Edit" Then

                    Sqlcom = New SqlCommand
                    sqlPar = New SqlParameter
                    With Sqlcom
                        .Connection = SqlCon
                        .CommandText = " Delete from tbl_BranchLog_dtl where Company_Id = @Company_Id and UserID = @UserID"
                        .CommandType = CommandType.Text
                        .Transaction = sqlTran
                        .Parameters.AddWithValue("@Company_Id", BranchLogDs.Tables("tbl_BranchLog_dtl").Rows(i).Item("Company_Id"))
                        .Parameters.AddWithValue("@UserID", BranchLogDs.Tables("tbl_BranchLog_dtl").Rows(i).Item("UserID"))
                        .ExecuteNonQuery()
                    End With
                End If


                With BranchLogDs.Tables("tbl_BranchLog_dtl")
                    For i = 0 To .Rows.Count - 1
                        Sqlcom = New SqlCommand
                        sqlPar = New SqlParameter
                        With Sqlcom
                            .Connection = SqlCon
                            .CommandText = "usp_Branchlog_dtl_save"
                            .CommandType = CommandType.StoredProcedure
                            .Transaction = sqlTran
                        End With
                        sqlPar = Sqlcom.Parameters.Add("@UserID", Val(.Rows(i).Item("UserID")))
                        sqlPar = Sqlcom.Parameters.Add("@Company_Id", Val(.Rows(i).Item("Company_Id")))
                        sqlPar = Sqlcom.Parameters.Add("@Branch_Id", Val(.Rows(i).Item("Branch_Id")))
                        sqlPar = Sqlcom.Parameters.Add("@Branch_Name", Trim(.Rows(i).Item("Branch_Name")))
                        sqlPar = Sqlcom.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))
                        Sqlcom.ExecuteNonQuery()
                    Next
                End With
            End If
            sqlTran.Commit()

            BranchLogsave = SavID
        Catch ex As Exception
            sqlTran.Rollback()
            BranchLogsave = ex.Message
        Finally
            Sqlcom = Nothing
            sqlPar = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try
    End Function

#End Region

#Region "Customer Log Delete"

    ''' <summary>
    ''' Deletes one customer-access entry through USP_Cutomerlog_dtl_Delete, using only the first
    ''' row of tbl_CustomerLog_dtl. With no rows the function exits before connecting and returns
    ''' Nothing, though the Finally block still calls DisposeConnect. Otherwise success returns "0",
    ''' and an exception returns its message after rollback.
    ''' </summary>
    <WebMethod(Description:="Customer Log Delete")>
    Public Function CustomerLogDelete(xmlDoc As System.Xml.XmlDocument) As String
        Dim Sqlcom As SqlCommand
        Dim sqlPar As SqlParameter = New SqlParameter
        Dim SavID As Long
        Dim i As Integer
        Dim CustomerLogDs As New DataSet

        CustomerLogDs = cnvtToDs(xmlDoc)

        Try
            If CustomerLogDs.Tables("tbl_CustomerLog_dtl").Rows.Count = 0 Then Exit Function
            With CustomerLogDs.Tables("tbl_CustomerLog_dtl")
                MakeConnect()

                sqlTran = SqlCon.BeginTransaction()
                Sqlcom = New SqlCommand
                sqlPar = New SqlParameter
                With Sqlcom
                    .Connection = SqlCon
                    .CommandText = "USP_Cutomerlog_dtl_Delete"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                ' i stays 0, so only the first row is sent; later rows are not processed.
                sqlPar = Sqlcom.Parameters.Add("@UserID", Val(.Rows(i).Item("UserID")))
                sqlPar = Sqlcom.Parameters.Add("@Customer_Id", Val(.Rows(i).Item("Customer_Id")))
                sqlPar = Sqlcom.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))
                Sqlcom.ExecuteNonQuery()

            End With

            sqlTran.Commit()
            CustomerLogDelete = SavID
        Catch ex As Exception
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            CustomerLogDelete = ex.Message
        Finally
            Sqlcom = Nothing
            sqlPar = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try
    End Function

#End Region

#Region "Branch Log Delete"

    ''' <summary>
    ''' Calls USP_Branchlog_dtl_Delete once, in a transaction, with the userID, Customer_Id and
    ''' OpType of the first row of tbl_BranchLog_dtl. An empty table exits before connecting and
    ''' replies Nothing. Success returns "0", and any exception returns its message after rollback.
    ''' </summary>
    <WebMethod(Description:="Branch Log Delete")>
    Public Function BranchLogDelete(xmlDoc As System.Xml.XmlDocument) As String
        Dim Sqlcom As SqlCommand
        Dim sqlPar As SqlParameter = New SqlParameter
        Dim SavID As Long
        Dim i As Integer
        Dim BranchLogDs As New DataSet

        BranchLogDs = cnvtToDs(xmlDoc)

        Try
            If BranchLogDs.Tables("tbl_BranchLog_dtl").Rows.Count = 0 Then Exit Function
            With BranchLogDs.Tables("tbl_BranchLog_dtl")
                MakeConnect()

                sqlTran = SqlCon.BeginTransaction()
                Sqlcom = New SqlCommand
                sqlPar = New SqlParameter
                With Sqlcom
                    .Connection = SqlCon
                    .CommandText = "USP_Branchlog_dtl_Delete"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                sqlPar = Sqlcom.Parameters.Add("@userID", Val(.Rows(i).Item("userID")))
                ' The value is read from a Customer_Id column, so requests must carry that column
                ' in tbl_BranchLog_dtl.
                sqlPar = Sqlcom.Parameters.Add("@Customer_Id", Val(.Rows(i).Item("Customer_Id")))
                sqlPar = Sqlcom.Parameters.Add("@OpType", Trim(.Rows(i).Item("OpType")))
                Sqlcom.ExecuteNonQuery()

            End With
            sqlTran.Commit()
            BranchLogDelete = SavID
        Catch ex As Exception
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            BranchLogDelete = ex.Message
        Finally
            Sqlcom = Nothing
            sqlPar = Nothing
            sqlTran = Nothing
            Call DisposeConnect()
        End Try

    End Function

#End Region

End Class
