Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.ComponentModel
Imports System.Web.Services.Protocols
Imports System.Xml
Imports Microsoft.VisualBasic.FileIO
Imports READ_EXCEL
Imports System.Web

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Reads one city row from the XML payload and runs USP_CityMst_Save in a transaction held in
    ''' the class-level sqlTran field. It returns the city id as text, or the SqlException message
    ''' after a rollback.
    ''' </summary>
    <WebMethod(Description:="City Master Save")> _
    Public Function CityMasterSave(ByVal xmlDoc As XmlDocument) As String
        Dim lngCityId As Long
        Dim sqlComm As SqlCommand
        Dim sqlParam As SqlParameter = New SqlParameter
        Dim ds As New DataSet
        ' The conversion runs before the Try, so anything it throws leaves the method before
        ' MakeConnect, the transaction or DisposeConnect are reached.
        ds = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            ' With no tables, nothing is sent to the database. The empty transaction is still
            ' committed and lngCityId stays 0, so the caller gets "0".
            If ds.Tables.Count <> 0 Then
                sqlComm = New SqlCommand
                sqlParam = New SqlParameter
                With sqlComm
                    .Connection = SqlCon
                    .CommandText = "USP_CityMst_Save"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                ' Only row 0 of TBS_CITY_MST is read, and any further rows are ignored. If that
                ' table name is absent, the lookup yields Nothing and the NullReferenceException
                ' is not caught by the SqlException handler below.
                With ds.Tables("TBS_CITY_MST").Rows(0)
                    sqlParam = sqlComm.Parameters.Add("@City_Code", Val(.Item("City_Code")))
                    sqlParam = sqlComm.Parameters.Add("@City_Name", Trim(.Item("City_Name")))
                    ' The string comparison is case-sensitive. After trimming, only exactly "New"
                    ' sends the Created_ pair, so "new" or "NEW" is treated as an update and sends
                    ' Modify_By and Modify_Date instead.
                    If Trim(.Item("OpType")) = "New" Then
                        sqlParam = sqlComm.Parameters.Add("@Created_By", Val(.Item("Created_By")))
                        sqlParam = sqlComm.Parameters.Add("@Created_Date", Trim(.Item("Created_Date")))
                    Else
                        sqlParam = sqlComm.Parameters.Add("@Modify_By", Val(.Item("Modify_By")))
                        sqlParam = sqlComm.Parameters.Add("@Modify_Date", Trim(.Item("Modify_Date")))
                    End If
                    sqlParam = sqlComm.Parameters.Add("@Active", Trim(.Item("Active")))
                    sqlParam = sqlComm.Parameters.Add("@IsSecondary", Trim(.Item("IsSecondary")))
                    sqlParam = sqlComm.Parameters.Add("@Optype", Trim(.Item("OpType")))
                    ''primary Key Value
                    sqlParam = sqlComm.Parameters.Add("@City_Id", Val(.Item("City_Id")))
                    ' Direction and DbType are set on the returned parameter. The id goes in with
                    ' the call, and whatever the procedure writes back into @City_Id is readable
                    ' after ExecuteNonQuery.
                    sqlParam.Direction = ParameterDirection.InputOutput
                    sqlParam.DbType = DbType.Int32

                    sqlComm.ExecuteNonQuery()
                    ' For a new city, the returned value comes from the parameter, so if the
                    ' procedure writes back 17 the caller receives "17". For an update, the input
                    ' City_Id is echoed back, so an input of "42" returns "42" whatever the
                    ' procedure does.
                    If Trim(.Item("OpType")) = "New" Then
                        lngCityId = sqlParam.Value
                    Else
                        lngCityId = Val(.Item("City_Id"))
                    End If
                End With
            End If
            sqlTran.Commit()
            Return lngCityId
        Catch Exp As SqlException
            ' Only SqlException is rolled back and turned into a message. Any other exception
            ' propagates after the Finally block has run.
            sqlTran.Rollback()
            Return Exp.Message
        Finally
            sqlParam = Nothing
            sqlTran = Nothing
            sqlComm = Nothing
            ' sqlTran is shared with the other methods here. Clearing it stops a finished
            ' transaction from being attached to commands built later, for example in
            ' UserPasswordUpdate.
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Replaces a company's product upload from an XML table. It deletes by CompanyId, inserts
    ''' every row, then runs ProductUpload_Method, all in one transaction, so a SqlException at any
    ''' step rolls back the delete as well.
    ''' </summary>
    <WebMethod(Description:="Product Excel Save")> _
    Public Function ExcelProduct(ByVal xmlDoc As XmlDocument) As String
        Dim lngFirstRow As Long
        Dim I As Integer

        Dim sqlComm As SqlCommand
        Dim sqlParam As SqlParameter = New SqlParameter
        Dim lngAccIdGenerated As Long
        Dim ds As New DataSet
        ds = cnvtToDs(xmlDoc)
        Dim rowCnt As Integer

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            sqlComm = New SqlCommand
            sqlParam = New SqlParameter
            With sqlComm
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "USP_Product_ExcelDelete"
                .Transaction = sqlTran
            End With
            ' lngFirstRow is never assigned and stays 0, so this reads the first row. The
            ' productUpload table must exist and hold at least one row, because this read happens
            ' before the row count check below.
            With ds.Tables("productUpload").Rows(lngFirstRow)
                sqlParam = sqlComm.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
            End With
            ' The delete runs before the inserts in the same transaction. A failing insert
            ' therefore restores the previously stored rows on rollback instead of leaving the
            ' company half-loaded.
            sqlComm.ExecuteNonQuery()

            If ds.Tables("productUpload").Rows.Count <> 0 Then
                With ds.Tables("productUpload")
                    For I = 0 To .Rows.Count - 1
                        ' A fresh command is built for each row, so the parameters of one row
                        ' never pile up onto the next ExecuteNonQuery.
                        sqlComm = New SqlCommand
                        sqlParam = New SqlParameter
                        sqlComm.Connection = SqlCon
                        sqlComm.CommandText = "USP_Product_ExcelSave"
                        sqlComm.CommandType = CommandType.StoredProcedure
                        sqlComm.Transaction = sqlTran

                        ' Numeric columns go through Val, which keeps only a leading number, so
                        ' "12.5%" becomes 12.5 and "abc" becomes 0. Text columns are only trimmed.
                        sqlParam = sqlComm.Parameters.Add("@CompanyId", Val(.Rows(I).Item("CompanyId")))
                        sqlParam = sqlComm.Parameters.Add("@FinYr", Trim(.Rows(I).Item("FinYr")))
                        sqlParam = sqlComm.Parameters.Add("@BranchId", Val(.Rows(I).Item("BranchId")))
                        sqlParam = sqlComm.Parameters.Add("@WareHouseId", Val(.Rows(I).Item("WareHouseId")))
                        sqlParam = sqlComm.Parameters.Add("@CATEGORY", Trim(.Rows(I).Item("CATEGORY")))
                        sqlParam = sqlComm.Parameters.Add("@HsnCode", Trim(.Rows(I).Item("HsnCode")))
                        sqlParam = sqlComm.Parameters.Add("@ITEM_CODE", Trim(.Rows(I).Item("ITEM_CODE")))
                        sqlParam = sqlComm.Parameters.Add("@PRODUCT_DESCRIPTION", Trim(.Rows(I).Item("PRODUCT_DESCRIPTION")))
                        sqlParam = sqlComm.Parameters.Add("@PRI_UNIT", Trim(.Rows(I).Item("PRI_UNIT")))
                        sqlParam = sqlComm.Parameters.Add("@SEC_UNIT", Trim(.Rows(I).Item("SEC_UNIT")))
                        sqlParam = sqlComm.Parameters.Add("@CONVERSION_QTY", Val(.Rows(I).Item("CONVERSION_QTY")))
                        sqlParam = sqlComm.Parameters.Add("@BRAND", Trim(.Rows(I).Item("BRAND")))
                        sqlParam = sqlComm.Parameters.Add("@PURCHASE_RATE", Val(.Rows(I).Item("PURCHASE_RATE")))
                        sqlParam = sqlComm.Parameters.Add("@SALES_RATE", Val(.Rows(I).Item("SALES_RATE")))
                        sqlParam = sqlComm.Parameters.Add("@VAT_PERCENTAGE", Val(.Rows(I).Item("VAT_PERCENTAGE")))
                        sqlParam = sqlComm.Parameters.Add("@CgstPer", Val(.Rows(I).Item("CgstPer")))
                        sqlParam = sqlComm.Parameters.Add("@SgstPer", Val(.Rows(I).Item("SgstPer")))
                        sqlParam = sqlComm.Parameters.Add("@OPENING_BALANCE", Val(.Rows(I).Item("OPENING_BALANCE")))
                        sqlComm.ExecuteNonQuery()
                    Next
                End With
            End If
            sqlComm = New SqlCommand
            sqlParam = New SqlParameter
            With sqlComm
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "ProductUpload_Method"
                .Transaction = sqlTran
            End With
            With ds.Tables("productUpload").Rows(lngFirstRow)
                sqlParam = sqlComm.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))
                ' FinYr is sent through Val here but as trimmed text in the per-row save. Val
                ' stops at the first character that is not part of a number, so a year written
                ' with a separator is cut there.
                sqlParam = sqlComm.Parameters.Add("@FinYr", Val(.Item("FinYr")))
                sqlParam = sqlComm.Parameters.Add("@BranchId", Val(.Item("BranchId")))
                sqlParam = sqlComm.Parameters.Add("@WareHouseId", Val(.Item("WareHouseId")))
            End With
            ' Only the first row's CompanyId, FinYr, BranchId and WareHouseId reach this
            ' procedure. Rows carrying other key values are not passed to it separately.
            sqlComm.ExecuteNonQuery()
            sqlTran.Commit()
            ' The Integer 1 is converted to the String return type, so success reads "1" and
            ' failure reads an error message.
            Return 1
        Catch Exp As SqlException
            sqlTran.Rollback()
            Return Exp.Message
        Finally
            sqlComm = Nothing
            sqlParam = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Replaces outstanding bills for a customer from the OPEN_DTL_Upload XML table. It runs one
    ''' delete keyed by customer code, then one save per row, inside a single transaction that rolls
    ''' back on SqlException.
    ''' </summary>
    <WebMethod(Description:="OutStandingBills Excel Save")> _
    Public Function ExcelOutStandingBills(ByVal xmlDoc As XmlDocument) As String
        Dim lngFirstRow As Long
        Dim I As Integer

        Dim sqlComm As SqlCommand
        Dim sqlParam As SqlParameter = New SqlParameter
        Dim lngAccIdGenerated As Long
        Dim ds As New DataSet
        ds = cnvtToDs(xmlDoc)
        Dim rowCnt As Integer
        Dim EmpID As String

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            sqlComm = New SqlCommand
            sqlParam = New SqlParameter
            With sqlComm
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "USP_Customer_OutStandingBills_ExcelDelete"
                .Transaction = sqlTran
            End With
            ' Only row 0's Customer_Code selects what is deleted, so the table must have at least
            ' one row. Rows with a different Customer_Code are inserted without a matching delete
            ' for their customer.
            With ds.Tables("OPEN_DTL_Upload").Rows(lngFirstRow)
                sqlParam = sqlComm.Parameters.Add("@Customer_Code", Trim(.Item("Customer_Code")))
            End With
            sqlComm.ExecuteNonQuery()

            If ds.Tables("OPEN_DTL_Upload").Rows.Count <> 0 Then
                With ds.Tables("OPEN_DTL_Upload")
                    For I = 0 To .Rows.Count - 1
                        sqlComm = New SqlCommand
                        sqlParam = New SqlParameter
                        sqlComm.Connection = SqlCon
                        sqlComm.CommandText = "USP_Customer_OutStandingBills_ExcelSave"
                        sqlComm.CommandType = CommandType.StoredProcedure
                        sqlComm.Transaction = sqlTran

                        ' BillNo goes through Val, so "105A" becomes 105 and "INV-5" becomes 0.
                        ' BillDate and Type are passed as trimmed text.
                        sqlParam = sqlComm.Parameters.Add("@BillNo", Val(.Rows(I).Item("BillNo")))
                        sqlParam = sqlComm.Parameters.Add("@BillDate", Trim(.Rows(I).Item("BillDate")))
                        sqlParam = sqlComm.Parameters.Add("@Balance", Val(.Rows(I).Item("Balance")))
                        sqlParam = sqlComm.Parameters.Add("@Type", Trim(.Rows(I).Item("Type")))
                        sqlParam = sqlComm.Parameters.Add("@Customer_Code", Trim(.Rows(I).Item("Customer_Code")))
                        sqlComm.ExecuteNonQuery()
                    Next
                End With
            End If
            sqlTran.Commit()
            ' Returns "1" after the commit.
            Return 1
        Catch Exp As SqlException
            sqlTran.Rollback()
            Return Exp.Message
        Finally
            sqlComm = Nothing
            sqlParam = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Runs Customer_OutStandingBills_Upload_Method once for each distinct Customer_Code found in
    ''' the Customer_Open_Dtl_Upload table in the database. The customer codes come from that query,
    ''' not from the rows of xmlDoc. Every call gets the same Company_Id.
    ''' </summary>
    <WebMethod(Description:="OutStandingBills Excel Save")> _
   Public Function ExcelOutStandingBills1(ByVal xmlDoc As XmlDocument, ByVal Company_Id As Long) As String

        Dim sqlComm As SqlCommand
        Dim sqlParam As SqlParameter = New SqlParameter
        Dim I As Long
        Dim dsInput As New DataSet
        Dim lngAccIdGenerated As Long
        dsInput = cnvtToDs(xmlDoc)
        Dim rowCnt As Long
        Dim Qry As String = ""
        Dim xmlDocument As New XmlDocument
        Try
            Dim xmlDocumentInv As New XmlDocument
            Qry = ""
            ' DS is the class-level field, because VB names are case-insensitive and no local
            ' declares it here. Each call therefore replaces the dataset held at class level.
            DS = New DataSet("distinct")
            Qry = "Select distinct Customer_Code from Customer_Open_Dtl_Upload"
            Dim xmlDocuments As New XmlDocument
            Try
                MakeConnect()
                ' The With target is captured before the new adapter is assigned. The lines inside
                ' name SqlDataAdap explicitly, so they use the newly created adapter.
                With SqlDataAdap
                    SqlDataAdap = New SqlDataAdapter(Qry, SqlCon)
                    SqlDataAdap.Fill(DS)
                    xmlDocument.LoadXml(DS.GetXml)
                End With

                ' With no staged rows, no procedure runs and the method still returns "1".
                If DS.Tables(0).Rows.Count <> 0 Then
                    With DS.Tables(0)
                        For rowCnt = 0 To .Rows.Count - 1
                            sqlComm = New SqlCommand
                            sqlParam = New SqlParameter

                            With sqlComm
                                .Connection = SqlCon
                                .CommandType = CommandType.StoredProcedure
                                .CommandText = "Customer_OutStandingBills_Upload_Method"
                                ' This attaches the shared sqlTran field as it currently stands.
                                ' This method begins no transaction of its own and never commits.
                                .Transaction = sqlTran
                            End With
                            With DS.Tables(0).Rows(rowCnt)
                                sqlParam = sqlComm.Parameters.Add("@Customer_Code", Trim(.Item("Customer_Code")))
                                ' Val of a Long yields a Double with the same whole value, so 5 is
                                ' sent as 5.
                                sqlParam = sqlComm.Parameters.Add("@Company_Id", Val(Company_Id))
                            End With
                            sqlComm.ExecuteNonQuery()
                        Next
                    End With
                End If
            Catch ex As Exception
                ' The inner handler catches every exception type. It releases the connection and
                ' returns the message without any rollback, so calls already executed for earlier
                ' customer codes are not undone here.
                DisposeConnect()
                Qry = ""
                Return ex.Message
            End Try
            DisposeConnect()
            Qry = ""
            ' Reached only when every customer code was processed, and returns "1".
            Return 1
        Catch Exp As SqlException
            sqlTran.Rollback()
            Return Exp.Message
        Finally
            sqlComm = Nothing
            sqlParam = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Runs USP_Parameters_Delete for one company inside its own transaction. On a SqlException it
    ''' rolls back and returns the exception message.
    ''' </summary>
    <WebMethod(Description:="Parameters Delete")> _
    Public Function ParametersDelete(ByVal Company_Id As Long) As String
        Dim sqlComm As SqlCommand
        Dim sqlParam As SqlParameter = New SqlParameter
        Try

            Try

                MakeConnect()
                sqlTran = SqlCon.BeginTransaction
                sqlComm = New SqlCommand
                sqlParam = New SqlParameter

                With sqlComm
                    .Connection = SqlCon
                    .CommandText = "USP_Parameters_Delete"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                ' AddWithValue infers the parameter type from the Double that Val returns, rather
                ' than from a declared SQL type.
                sqlParam = sqlComm.Parameters.AddWithValue("@Company_Id", Val(Company_Id))
                SqlDataAdap = New SqlDataAdapter(sqlComm)
                sqlComm.ExecuteNonQuery()
                ' The commit happens only after the procedure finishes without error.
                sqlTran.Commit()
            Catch Exp As SqlException
                ' Only SqlException is caught here. The outer Try has no Catch, so other
                ' exceptions propagate after the Finally block releases the connection.
                sqlTran.Rollback()
                Return Exp.Message
            End Try

        Finally
            sqlParam = Nothing
            sqlComm = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Deletes opening serial-number rows for a warehouse and type, except the SerialIds sent in
    ''' TblSlnoDtl. It builds one condition string and passes it to USP_OpeningSlNo_Delete inside a
    ''' transaction.
    ''' </summary>
    <WebMethod(Description:="Opening Balance Serial No Delete")> _
    Public Function OpeningSlNoDELETE(ByVal xmlDoc As XmlDocument) As String

        Dim lngCount As Long
        ' This local sqlTran hides the class field of the same name, so the shared transaction
        ' field is neither used nor cleared by this method.
        Dim sqlTran As SqlTransaction
        Dim sqlComm As SqlCommand
        Dim sqlParam As SqlParameter = New SqlParameter
        Dim SqlParamImg As SqlParameter = New SqlParameter
        Dim ds As New DataSet
        ds = cnvtToDs(xmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            Try
                ' If TblSlnoDtl is absent, the lookup yields Nothing and .Rows throws
                ' NullReferenceException. That exception is swallowed below, so nothing is
                ' deleted, the empty transaction commits and "0" is returned.
                If ds.Tables("TblSlnoDtl").Rows.Count <> 0 Then

                    Dim SerialIdList As String = ""
                    Dim Wareid As Long
                    Dim brachId As Long
                    Dim SerialType As Char
                    Dim strCondition As String
                    Dim rowIndex As Integer
                    ' The loop reads Tables(0) rather than the named table, so it expects
                    ' TblSlnoDtl to be the first table in the dataset.
                    For rowIndex = 0 To ds.Tables(0).Rows.Count - 1
                        ' CLng(Val(...)) turns each id into whole-number text, so "7.9" becomes
                        ' "8" and "x" becomes "0".
                        SerialIdList = SerialIdList + CLng(Val(ds.Tables(0).Rows(rowIndex).Item("SerialId"))).ToString + ","
                    Next
                    ' This drops the trailing comma, so ids 5, 9 and 12 give "5,9,12," and then
                    ' "5,9,12". The list is never empty here, because the row count was checked
                    ' above.
                    SerialIdList = Left(SerialIdList, SerialIdList.Length - 1)
                    brachId = ds.Tables(0).Rows(0).Item("BranchId")
                    Wareid = ds.Tables(0).Rows(0).Item("WareHouseId")
                    ' Assigning the item to a Char keeps only its first character.
                    SerialType = ds.Tables(0).Rows(0).Item("Type")

                    ' For ids 5, 9, 12, warehouse 3 and type O, this builds " SerialId not in
                    ' (5,9,12)  and WareHouseId = 3  and Type ='O'".
                    strCondition = " SerialId not in (" & SerialIdList & ")"
                    strCondition = strCondition + "  and WareHouseId = " & Val(Wareid).ToString
                    ' A single quote as the type character is doubled to '' inside the quoted
                    ' literal.
                    strCondition = strCondition + "  and Type ='" & SerialType.ToString.Replace("'", "''") & "'"
                    With ds.Tables("TblSlnoDtl")
                        sqlComm = New SqlCommand
                        sqlParam = New SqlParameter
                        sqlComm.Connection = SqlCon
                        sqlComm.CommandText = "USP_OpeningSlNo_Delete"
                        sqlComm.CommandType = CommandType.StoredProcedure
                        sqlComm.Transaction = sqlTran
                        ' The whole condition travels as one text parameter, and the procedure
                        ' receives it as a single string.
                        sqlParam = sqlComm.Parameters.AddWithValue("@Strcon", Trim(strCondition))
                        sqlComm.ExecuteNonQuery()
                    End With
                End If
            Catch NullExce As NullReferenceException
            End Try
            ' lngCount is never changed from its default, so success returns "0".
            sqlTran.Commit()
            Return lngCount
        Catch Exp As Exception
            ' Any exception that escapes the inner block, including connection errors, is rolled
            ' back here and returned as its message.
            sqlTran.Rollback()
            Return Exp.Message
        Finally
            DisposeConnect()
            sqlTran = Nothing
            sqlComm = Nothing
            sqlParam = Nothing
            ds = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts each TblSlnoDtl row through USP_OpeningSlNo_Dtl_Save inside one transaction. It
    ''' returns "0" on success, or the exception message after a rollback.
    ''' </summary>
    <WebMethod(Description:="Opening Balance Serial No")> _
    Public Function OpeningSlNoSAVE(ByVal xmlDoc As XmlDocument) As String

        Dim lngCount As Long = 0
        ' The local sqlTran hides the class field, so this transaction is private to the call.
        Dim sqlTran As SqlTransaction
        Dim sqlComm As SqlCommand
        Dim sqlParam As SqlParameter = New SqlParameter
        Dim SqlParamImg As SqlParameter = New SqlParameter
        Dim ds As New DataSet
        ds = cnvtToDs(xmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            Try
                ' A missing TblSlnoDtl table raises NullReferenceException, which the empty
                ' handler below swallows. The method then commits nothing and still returns "0".
                If ds.Tables("TblSlnoDtl").Rows.Count <> 0 Then

                    Dim rowCnt As Integer
                    With ds.Tables("TblSlnoDtl")
                        For rowCnt = 0 To .Rows.Count - 1
                            sqlComm = New SqlCommand
                            sqlParam = New SqlParameter
                            sqlComm.Connection = SqlCon
                            sqlComm.CommandText = "USP_OpeningSlNo_Dtl_Save"
                            sqlComm.CommandType = CommandType.StoredProcedure
                            sqlComm.Transaction = sqlTran
                            ' Ids go through Val, so non-numeric text becomes 0. SerialNo, the
                            ' dates and Type are sent as trimmed text.
                            sqlParam = sqlComm.Parameters.AddWithValue("@SerialId", Val(.Rows(rowCnt).Item("SerialId")))
                            sqlParam = sqlComm.Parameters.AddWithValue("@GRNId", Val(.Rows(rowCnt).Item("GRNId")))
                            sqlParam = sqlComm.Parameters.AddWithValue("@ProductId", Val(.Rows(rowCnt).Item("ProductId")))
                            sqlParam = sqlComm.Parameters.AddWithValue("@SerialNo", Trim(.Rows(rowCnt).Item("SerialNo")))
                            sqlParam = sqlComm.Parameters.AddWithValue("@BranchId", Val(.Rows(rowCnt).Item("BranchId")))
                            sqlParam = sqlComm.Parameters.AddWithValue("@WareHouseId", Val(.Rows(rowCnt).Item("WareHouseId")))
                            sqlParam = sqlComm.Parameters.AddWithValue("@SerialDate", Trim(.Rows(rowCnt).Item("SerialDate")))
                            sqlParam = sqlComm.Parameters.AddWithValue("@ExpiryDate", Trim(.Rows(rowCnt).Item("ExpiryDate")))
                            sqlParam = sqlComm.Parameters.AddWithValue("@CompanyId", Val(.Rows(rowCnt).Item("CompanyId")))
                            sqlParam = sqlComm.Parameters.AddWithValue("@Type", Trim(.Rows(rowCnt).Item("Type")))
                            sqlComm.ExecuteNonQuery()
                        Next
                    End With
                End If
            Catch NullExce As NullReferenceException
            End Try
            ' lngCount stays 0, so every successful save returns "0". The number of rows saved is
            ' not reported.
            sqlTran.Commit()
            Return lngCount
        Catch Exp As Exception
            ' Any exception outside the swallowed NullReferenceException, for example from a
            ' failing insert, rolls back every row saved in this call.
            sqlTran.Rollback()
            Return Exp.Message
        Finally
            DisposeConnect()
            sqlTran = Nothing
            sqlComm = Nothing
            sqlParam = Nothing
            ds = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sends a user id and two password strings to aUserPasswordUpdate. Any exception is turned
    ''' into its message text.
    ''' </summary>
    <WebMethod(Description:="Password to Update ")> _
  Public Function UserPasswordUpdate(ByVal lngUserId As Long, ByVal StrPassword As String, ByVal StrPassword1 As String) As String
        Dim sqlComm As New SqlCommand
        Dim sqlParam As New SqlParameter
        sqlComm = New SqlCommand
        sqlParam = New SqlParameter
        Try
            MakeConnect()
            With sqlComm
                .Connection = SqlCon
                .CommandText = "aUserPasswordUpdate"
                .CommandType = CommandType.StoredProcedure
                ' This attaches the class-level sqlTran as it stands. The method begins no
                ' transaction and neither commits nor rolls back.
                .Transaction = sqlTran
            End With
            sqlParam = sqlComm.Parameters.Add("@UserId", Val(lngUserId))
            ' Both passwords are trimmed, so "  pass1 " is sent as "pass1". Leading and trailing
            ' spaces can never be part of a stored password through this method.
            sqlParam = sqlComm.Parameters.Add("@UPassword", Trim(StrPassword))
            sqlParam = sqlComm.Parameters.Add("@UPassword1", Trim(StrPassword1))
            sqlComm.ExecuteNonQuery()
            sqlComm = Nothing
            sqlParam = Nothing
        Catch Exp As Exception
            ' Every exception type is caught here. The Finally block still releases the connection
            ' on both paths.
            Return Exp.Message
        Finally
            DisposeConnect()
        End Try

    End Function

End Class
