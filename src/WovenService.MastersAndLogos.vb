Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System
Imports Microsoft.VisualBasic
Imports System.Xml
Imports System.Math
Imports System.Data
Imports System.Data.SqlClient
Imports Newtonsoft

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Runs USP_Customer_DETAILS_Update once for each row of the TBS_Customer_Details_Update_MST
    ''' table, all inside one transaction. Either every row's update is committed, or any exception
    ''' rolls all of them back. The reply is the Customer_Id of the last row as the caller sent it,
    ''' turned into a string. For rows with Customer_Id 4 and then 9 the reply is "9". A failure
    ''' returns the exception message instead, so callers must tell a numeric reply apart from error
    ''' text.
    ''' </summary>
    <WebMethod(Description:=" Customer Details Update")>
    Public Function CustomerDetailsUpdate(ByVal xmlDoc As XmlDocument) As String
        Dim sqlCmd As SqlCommand
        Dim paramCmd As New SqlParameter
        Dim OutPut_Customer_Id As Long
        Dim ds_Det3 As New DataSet
        ' The XML is converted to a DataSet before the Try. An error during that conversion
        ' therefore reaches the caller as an exception, not as a returned message.
        ds_Det3 = cnvtToDs(xmlDoc)

        Try
            MakeConnect()
            ' MakeConnect has to leave SqlCon open, because BeginTransaction fails on a closed
            ' connection. Every command below is bound to this one transaction.
            sqlTran = SqlCon.BeginTransaction

            ' With no tables the loop is skipped, the empty transaction is committed and the reply
            ' is "0".
            If ds_Det3.Tables.Count <> 0 Then
                Dim Dt_Det3 As DataTable
                Dim i As Integer

                Dt_Det3 = ds_Det3.Tables("TBS_Customer_Details_Update_MST")
                For i = 0 To Dt_Det3.Rows.Count - 1
                    sqlCmd = New SqlCommand
                    paramCmd = New SqlParameter
                    With sqlCmd
                        .Connection = SqlCon
                        .CommandText = "USP_Customer_DETAILS_Update"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With
                    ' Each Add reassigns paramCmd. After the third Add it refers to @Customer_Id,
                    ' so the direction and type settings below apply to that parameter only.
                    paramCmd = sqlCmd.Parameters.Add("@Optype", Trim(Dt_Det3.Rows(i)("OpType")))
                    paramCmd = sqlCmd.Parameters.Add("@Active", Trim(Dt_Det3.Rows(i)("Active")))
                    paramCmd = sqlCmd.Parameters.Add("@Customer_Id", Val(Dt_Det3.Rows(i)("Customer_Id")))
                    ' @Customer_Id is marked InputOutput, but the value the procedure writes back
                    ' is not read. The returned id is taken from the input row instead.
                    paramCmd.Direction = ParameterDirection.InputOutput
                    paramCmd.DbType = DbType.Int32
                    Dim Resp As Integer
                    Resp = sqlCmd.ExecuteNonQuery()
                    OutPut_Customer_Id = Val(Dt_Det3.Rows(i)("Customer_Id"))
                Next
                Dt_Det3 = Nothing
            Else
            End If
            sqlTran.Commit()
            Return OutPut_Customer_Id
        Catch ex As Exception
            ' The Nothing check covers the case where no transaction object is held, for example
            ' when connecting failed.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            Return ex.Message
        Finally
            sqlCmd = Nothing
            paramCmd = Nothing
            sqlTran = Nothing
            ' Finally runs on both success and failure. It clears the shared sqlTran field and
            ' releases the connection through DisposeConnect.
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Reads one company's logo data through USP_CompanyLogo_Retrieve and returns each result set
    ''' the procedure produces as a table of a new DataSet. No transaction is begun here; the
    ''' command is given the shared sqlTran field as it stands. Errors release the connection and
    ''' are rethrown to the caller.
    ''' </summary>
    <WebMethod(Description:="Company Logo Retrieve")>
    Public Function CompanyLogoRetrieve(ByVal Company_Id As Integer) As DataSet
        Dim SqlCmd As SqlCommand
        Dim paramCmd As New SqlParameter

        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            paramCmd = New SqlParameter

            With SqlCmd
                .Connection = SqlCon
                .CommandText = "USP_CompanyLogo_Retrieve"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            paramCmd = SqlCmd.Parameters.Add("@Company_Id", Val(Company_Id))

            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            ' The connection is released before the result is assigned. A filled DataSet does not
            ' need the connection to stay open.
            DisposeConnect()
            CompanyLogoRetrieve = DS
        Catch ex As Exception
            DisposeConnect()
            ' Throw with no argument rethrows the original exception, keeping its stack trace,
            ' after DisposeConnect has run.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same connect, fill, release and rethrow steps as the company logo lookup, but calls
    ''' USP_BannerLogo_Retrieve with the company id.
    ''' </summary>
    <WebMethod(Description:="Banner Logo Retrieve")>
    Public Function BannerLogoRetrieve(ByVal Company_Id As Integer) As DataSet
        Dim SqlCmd As SqlCommand
        Dim paramCmd As New SqlParameter

        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            paramCmd = New SqlParameter

            With SqlCmd
                .Connection = SqlCon
                .CommandText = "USP_BannerLogo_Retrieve"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            paramCmd = SqlCmd.Parameters.Add("@Company_Id", Val(Company_Id))

            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            BannerLogoRetrieve = DS
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the DataSet filled by USP_ProductLogo_Retrieve. It is keyed on a Product_Details_Id
    ''' rather than a company. The connection is released on both the success path and the failure
    ''' path.
    ''' </summary>
    <WebMethod(Description:="Product Logo Retrieve")>
    Public Function ProductLogoRetrieve(ByVal Product_Details_Id As Integer) As DataSet
        Dim SqlCmd As SqlCommand
        Dim paramCmd As New SqlParameter

        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            paramCmd = New SqlParameter

            With SqlCmd
                .Connection = SqlCon
                .CommandText = "USP_ProductLogo_Retrieve"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            paramCmd = SqlCmd.Parameters.Add("@Product_Details_Id", Val(Product_Details_Id))

            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            ProductLogoRetrieve = DS
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the DataSet filled by USP_Img_Retrieve for the given CALL_ID, using the same
    ''' connect, fill, release and rethrow steps as the logo lookups.
    ''' </summary>
    <WebMethod(Description:=" Img Retrieve")>
    Public Function ImgRetrieve(ByVal CALL_ID As Integer) As DataSet
        Dim SqlCmd As SqlCommand
        Dim paramCmd As New SqlParameter

        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            paramCmd = New SqlParameter

            With SqlCmd
                .Connection = SqlCon
                .CommandText = "USP_Img_Retrieve"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            paramCmd = SqlCmd.Parameters.Add("@CALL_ID", Val(CALL_ID))

            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            ImgRetrieve = DS
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    <WebMethod(Description:="Bank Save")>
    Public Function BankSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim paramCmd As New SqlParameter
        Dim OutPut_Bank_Id As Long
        Dim ds_Det3 As New DataSet

        ds_Det3 = cnvtToDs(xmlDoc)

        Try

            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If ds_Det3.Tables.Count <> 0 Then

                Dim Dt_Det3 As DataRow

                SqlCmd = New SqlCommand
                paramCmd = New SqlParameter

                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "USP_BANK_SAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With


                ' Only the first row is used, and any further rows are ignored. An empty table
                ' makes Rows(0) throw; that error is not a SqlException, so it reaches the caller.
                Dt_Det3 = ds_Det3.Tables("TBS_BANK_MST").Rows(0)

                paramCmd = SqlCmd.Parameters.Add("@Bank_Name", Trim(Dt_Det3("Bank_Name")))
                paramCmd = SqlCmd.Parameters.Add("@Bank_Code", Val(Dt_Det3("Bank_Code")))
                ' Val keeps the leading number and drops trailing text, so "150.5x" gives 150.5.
                ' The number is then formatted with Gen_Roundoff_Format into a string before it is
                ' sent.
                paramCmd = SqlCmd.Parameters.Add("@Opening_Balance", Format(Val(Dt_Det3("Opening_Balance")), Gen_Roundoff_Format))
                paramCmd = SqlCmd.Parameters.Add("@Address1", Trim(Dt_Det3("Address1")))
                paramCmd = SqlCmd.Parameters.Add("@Address2", Trim(Dt_Det3("Address2")))
                paramCmd = SqlCmd.Parameters.Add("@City", Trim(Dt_Det3("City")))
                paramCmd = SqlCmd.Parameters.Add("@Zip_Code", Trim(Dt_Det3("Zip_Code")))
                paramCmd = SqlCmd.Parameters.Add("@State", Trim(Dt_Det3("State")))
                paramCmd = SqlCmd.Parameters.Add("@Country", Trim(Dt_Det3("Country")))
                paramCmd = SqlCmd.Parameters.Add("@Phone", Trim(Dt_Det3("Phone")))
                paramCmd = SqlCmd.Parameters.Add("@Fax", Trim(Dt_Det3("Fax")))
                paramCmd = SqlCmd.Parameters.Add("@EmailId", Trim(Dt_Det3("EmailId")))
                ' Any OpType other than "New" sends the Modify fields in place of the Created
                ' fields.
                If Trim(Dt_Det3("OpType")) = "New" Then
                    paramCmd = SqlCmd.Parameters.Add("@Created_By", Val(Dt_Det3("Created_By")))
                    paramCmd = SqlCmd.Parameters.Add("@Created_Date", Trim(Dt_Det3("Created_Date")))
                Else
                    paramCmd = SqlCmd.Parameters.Add("@Modify_By", Val(Dt_Det3("Modify_By")))
                    paramCmd = SqlCmd.Parameters.Add("@Modify_Date", Trim(Dt_Det3("Modify_Date")))
                End If

                paramCmd = SqlCmd.Parameters.Add("@Optype", Trim(Dt_Det3("OpType")))
                ' @Bank_Id is added last so that paramCmd still refers to it when it is set to
                ' InputOutput and Int32. This lets the procedure write the new id back into it.
                paramCmd = SqlCmd.Parameters.Add("@Bank_Id", Val(Dt_Det3("Bank_Id")))
                paramCmd.Direction = ParameterDirection.InputOutput
                paramCmd.DbType = DbType.Int32

                SqlCmd.ExecuteNonQuery()
                If Trim(Dt_Det3("OpType")) = "New" Then
                    ' paramCmd.Value holds the procedure's output only after ExecuteNonQuery has
                    ' finished, so this read must stay after the call.
                    OutPut_Bank_Id = paramCmd.Value
                Else
                    OutPut_Bank_Id = Val(Dt_Det3("Bank_Id"))
                End If
                Dt_Det3 = Nothing
            Else
            End If

            sqlTran.Commit()

            Return OutPut_Bank_Id

        Catch SqlEx As SqlException
            sqlTran.Rollback()
            Return SqlEx.Message
        Finally
            paramCmd = Nothing
            sqlTran = Nothing
            SqlCmd = Nothing
            DisposeConnect()
        End Try

    End Function

    <WebMethod(Description:="Bank Save")>
    Public Function DepartmentSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim paramCmd As New SqlParameter
        Dim OutPut_Department_Id As Long
        Dim ds_Det3 As New DataSet

        ds_Det3 = cnvtToDs(xmlDoc)

        Try

            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If ds_Det3.Tables.Count <> 0 Then

                Dim Dt_Det3 As DataRow

                SqlCmd = New SqlCommand
                paramCmd = New SqlParameter

                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "USP_DEPARTMENT_SAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With


                Dt_Det3 = ds_Det3.Tables("TBS_Department_MST").Rows(0)
                paramCmd = SqlCmd.Parameters.Add("@DEPARTMENT_Code", Val(Dt_Det3("DEPARTMENT_Code")))
                paramCmd = SqlCmd.Parameters.Add("@DEPARTMENT_Description", Trim(Dt_Det3("DEPARTMENT_Description")))
                If Trim(Dt_Det3("OpType")) = "New" Then
                    paramCmd = SqlCmd.Parameters.Add("@Created_By", Val(Dt_Det3("Created_By")))
                    paramCmd = SqlCmd.Parameters.Add("@Created_Date", Trim(Dt_Det3("Created_Date")))
                Else
                    paramCmd = SqlCmd.Parameters.Add("@Modify_By", Val(Dt_Det3("Modify_By")))
                    paramCmd = SqlCmd.Parameters.Add("@Modify_Date", Trim(Dt_Det3("Modify_Date")))
                End If

                paramCmd = SqlCmd.Parameters.Add("@Optype", Trim(Dt_Det3("OpType")))
                ' Kept as the last parameter so that paramCmd points at it for the InputOutput and
                ' Int32 settings that follow.
                paramCmd = SqlCmd.Parameters.Add("@DEPARTMENT_Id", Val(Dt_Det3("DEPARTMENT_Id")))
                paramCmd.Direction = ParameterDirection.InputOutput
                paramCmd.DbType = DbType.Int32

                SqlCmd.ExecuteNonQuery()
                If Trim(Dt_Det3("OpType")) = "New" Then
                    OutPut_Department_Id = paramCmd.Value
                Else
                    OutPut_Department_Id = Val(Dt_Det3("DEPARTMENT_Id"))
                End If
                Dt_Det3 = Nothing
            Else
            End If

            sqlTran.Commit()

            Return OutPut_Department_Id

        Catch SqlEx As SqlException
            sqlTran.Rollback()
            Return SqlEx.Message
        Finally
            paramCmd = Nothing
            sqlTran = Nothing
            SqlCmd = Nothing
            DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Saves one transporter from the first row of TBS_Transporter_Mst through
    ''' USP_Transporter_SAVE. Unlike the bank and department saves, it sends no creator or modifier
    ''' fields. It also catches every exception type, rolling back and returning the message.
    ''' </summary>
    <WebMethod(Description:="Bank Save")>
    Public Function TransporterSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim paramCmd As New SqlParameter
        Dim OutPut_Trans_Id As Long
        Dim ds_Det3 As New DataSet

        ds_Det3 = cnvtToDs(xmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            If ds_Det3.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                paramCmd = New SqlParameter

                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "USP_Transporter_SAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                Dim Dt_Det3 As DataRow
                Dt_Det3 = ds_Det3.Tables("TBS_Transporter_Mst").Rows(0)

                paramCmd = SqlCmd.Parameters.Add("@Trans_code", Val(Dt_Det3("Trans_code")))
                paramCmd = SqlCmd.Parameters.Add("@Transport_Name", Trim(Dt_Det3("Transport_Name")))
                paramCmd = SqlCmd.Parameters.Add("@GSTIN", Trim(Dt_Det3("GSTIN")))
                paramCmd = SqlCmd.Parameters.Add("@Vehicle_Number", Trim(Dt_Det3("Vehicle_Number")))
                paramCmd = SqlCmd.Parameters.Add("@Optype", Trim(Dt_Det3("OpType")))
                paramCmd = SqlCmd.Parameters.Add("@Trans_Id", Val(Dt_Det3("Trans_Id")))
                paramCmd.Direction = ParameterDirection.InputOutput
                paramCmd.DbType = DbType.Int32
                SqlCmd.ExecuteNonQuery()

                ' For "New" the reply is the id the procedure wrote into @Trans_Id; otherwise it
                ' is the Trans_Id from the request.
                If Trim(Dt_Det3("OpType")) = "New" Then
                    OutPut_Trans_Id = paramCmd.Value
                Else
                    OutPut_Trans_Id = Val(Dt_Det3("Trans_Id"))
                End If

                Dt_Det3 = Nothing
            Else
            End If
            sqlTran.Commit()
            Return OutPut_Trans_Id
        Catch ex As Exception
            sqlTran.Rollback()
            Return ex.Message
        Finally
            paramCmd = Nothing
            sqlTran = Nothing
            SqlCmd = Nothing
            DisposeConnect()
        End Try
    End Function

    <WebMethod(Description:="Bank Save")>
    Public Function DriverSave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim paramCmd As New SqlParameter
        Dim OutPut_Driver_ID As Long
        Dim ds_Det3 As New DataSet

        ds_Det3 = cnvtToDs(xmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            If ds_Det3.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                paramCmd = New SqlParameter

                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "USP_Driver_SAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                Dim Dt_Det3 As DataRow
                Dt_Det3 = ds_Det3.Tables("TBS_Driver_Mst").Rows(0)

                paramCmd = SqlCmd.Parameters.Add("@Driver_code", Val(Dt_Det3("Driver_code")))
                paramCmd = SqlCmd.Parameters.Add("@Driver_Name", Trim(Dt_Det3("Driver_Name")))
                paramCmd = SqlCmd.Parameters.Add("@Driver_Contact_Number", Trim(Dt_Det3("Driver_Contact_Number")))
                paramCmd = SqlCmd.Parameters.Add("@Active", Trim(Dt_Det3("Active")))
                paramCmd = SqlCmd.Parameters.Add("@Optype", Trim(Dt_Det3("OpType")))
                paramCmd = SqlCmd.Parameters.Add("@Driver_ID", Val(Dt_Det3("Driver_ID")))
                paramCmd.Direction = ParameterDirection.InputOutput
                paramCmd.DbType = DbType.Int32
                SqlCmd.ExecuteNonQuery()

                If Trim(Dt_Det3("OpType")) = "New" Then
                    OutPut_Driver_ID = paramCmd.Value
                Else
                    OutPut_Driver_ID = Val(Dt_Det3("Driver_ID"))
                End If
                Dt_Det3 = Nothing
            Else
            End If
            sqlTran.Commit()
            Return OutPut_Driver_ID
        Catch ex As Exception
            sqlTran.Rollback()
            Return ex.Message
        Finally
            paramCmd = Nothing
            sqlTran = Nothing
            SqlCmd = Nothing
            DisposeConnect()
        End Try
    End Function

    <WebMethod(Description:="Event Save")>
    Public Function EventSave(ByVal xmlDoc As XmlDocument) As String
        Dim sqlCmd As SqlCommand
        Dim paramCmd As New SqlParameter
        Dim OutPut_Event_Id As Long
        Dim dsEvent As New DataSet
        dsEvent = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            If dsEvent.Tables.Count <> 0 Then
                sqlCmd = New SqlCommand
                paramCmd = New SqlParameter

                With sqlCmd
                    .Connection = SqlCon
                    .CommandText = "USP_Event_SAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                Dim Dtrow_Row As DataRow
                Dtrow_Row = dsEvent.Tables("TBS_CRM_EVENT_MST").Rows(0)

                paramCmd = sqlCmd.Parameters.Add("@EVENT_TITLE", Trim(Dtrow_Row("EVENT_TITLE")))
                If Trim(Dtrow_Row("OpType")) = "New" Then
                    paramCmd = sqlCmd.Parameters.Add("@CREATED_BY", Val(Dtrow_Row("CREATED_BY")))
                    paramCmd = sqlCmd.Parameters.Add("@CREATED_ON", Trim(Dtrow_Row("CREATED_ON")))
                Else
                    paramCmd = sqlCmd.Parameters.Add("@MODIFIED_BY", Val(Dtrow_Row("MODIFIED_BY")))
                    paramCmd = sqlCmd.Parameters.Add("@MODIFIED_ON", Trim(Dtrow_Row("MODIFIED_ON")))
                End If
                paramCmd = sqlCmd.Parameters.Add("@Optype", Trim(Dtrow_Row("OpType")))
                paramCmd = sqlCmd.Parameters.Add("@EVENT_ID", Val(Dtrow_Row("EVENT_ID")))
                paramCmd.Direction = ParameterDirection.InputOutput
                paramCmd.DbType = DbType.Int32
                sqlCmd.ExecuteNonQuery()

                If Trim(Dtrow_Row("OpType")) = "New" Then
                    OutPut_Event_Id = paramCmd.Value
                Else
                    OutPut_Event_Id = Val(Dtrow_Row("EVENT_ID"))
                End If
                Dtrow_Row = Nothing
            Else
            End If
            sqlTran.Commit()
            Return OutPut_Event_Id
        Catch SqlEx As SqlException
            sqlTran.Rollback()
            Return SqlEx.Message
        Finally
            paramCmd = Nothing
            sqlTran = Nothing
            sqlCmd = Nothing
            DisposeConnect()
        End Try
    End Function

End Class
