Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Web
Imports System.Net.Mail
Imports System.Math
Imports Microsoft.VisualBasic
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports System.Drawing.Drawing2D

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "DeviceIDUpdate"

    ''' <summary>
    ''' Stores a device id and two IMEI numbers for a user through one stored procedure call, with
    ''' the string arguments trimmed first. No transaction is begun here; the command takes whatever
    ''' the shared sqlTran field holds. On failure the exception message is returned; on success the
    ''' function ends without a Return, so the caller receives Nothing.
    ''' </summary>
    <WebMethod(Description:="DeviceId to Update ")> _
    Public Function UserDeviceIdUpdate(lngUserId As Long, StrDeviceid As String, StrIMEINO1 As String, StrIMEINO2 As String) As String
        Dim SqlCmd As New SqlCommand
        Dim Param As New SqlParameter
        SqlCmd = New SqlCommand
        Param = New SqlParameter
        Try
            MakeConnect()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "UserDeviceIdUpdate"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With

            ' Val turns the Long into a Double, so the user id reaches the procedure as a numeric
            ' value.
            Param = SqlCmd.Parameters.Add("@UserId", Val(lngUserId))

            Param = SqlCmd.Parameters.Add("@Deviceid", Trim(StrDeviceid))
            Param = SqlCmd.Parameters.Add("@IMEINO1", Trim(StrIMEINO1))
            Param = SqlCmd.Parameters.Add("@IMEINO2", Trim(StrIMEINO2))


            SqlCmd.ExecuteNonQuery()
            ' These resets run only on the success path; the connection is released in Finally
            ' either way.
            SqlCmd = Nothing
            Param = Nothing

        Catch ex As Exception
            Return ex.Message
        Finally
            DisposeConnect()
        End Try

    End Function

#End Region
#Region "Ewaybill Update"

    <WebMethod(Description:="Ewaybilldetails Update ")> _
    Public Function UpdateEwaybilldetails(lngUserId As Long, StrTransId As String, StrTransName As String, StrTransMode As String, StrDistance As String, StrTransDocNo As String, StrTransDocDt As String, StrVehNo As String, StrVehType As String, StrPincode As String, StrDisCity As String, StrDisState As String, StrDisStateCode As String) As String
        Dim SqlCmd As New SqlCommand
        Dim Param As New SqlParameter
        SqlCmd = New SqlCommand
        Param = New SqlParameter
        Try
            MakeConnect()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "UpdateEwaybillDetails"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' Example: calling with lngUserId 310 passes 310 as @Sales_Bill_Id.
            Param = SqlCmd.Parameters.Add("@Sales_Bill_Id", Val(lngUserId))

            Param = SqlCmd.Parameters.Add("@TransId", Trim(StrTransId))
            Param = SqlCmd.Parameters.Add("@TransName", Trim(StrTransName))
            Param = SqlCmd.Parameters.Add("@TransMode", Trim(StrTransMode))
            Param = SqlCmd.Parameters.Add("@Distance", Trim(StrDistance))
            Param = SqlCmd.Parameters.Add("@TransDocNo", Trim(StrTransDocNo))
            Param = SqlCmd.Parameters.Add("@TransDocDt", Trim(StrTransDocDt))
            Param = SqlCmd.Parameters.Add("@VehNo", Trim(StrVehNo))
            Param = SqlCmd.Parameters.Add("@VehType", Trim(StrVehType))
            Param = SqlCmd.Parameters.Add("@PinCode", Trim(StrPincode))
            Param = SqlCmd.Parameters.Add("@DisCityName", Trim(StrDisCity))
            Param = SqlCmd.Parameters.Add("@DisStateName", Trim(StrDisState))
            Param = SqlCmd.Parameters.Add("@DisStateCode", Trim(StrDisStateCode))

            ' A failure here, or in MakeConnect, is caught below and reported as text rather than
            ' thrown to the client.
            SqlCmd.ExecuteNonQuery()
            SqlCmd = Nothing
            Param = Nothing

        Catch ex As Exception
            Return ex.Message
        Finally
            DisposeConnect()
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Records the e-invoice response fields (Irn, AckNo, AckDt) for one sales bill, read from the
    ''' first row of TBL_SALES_E_Invoice_E_WAY in the XML, inside a transaction. On success it
    ''' returns the bill id from that row; on any failure it rolls back and returns the exception
    ''' message.
    ''' </summary>
    <WebMethod(Description:="EInvoiceResponse Update ")> _
    Public Function UpdateEInvoiceResponse(xmlDoc As Xml.XmlDocument) As String
        Dim SqlCmd As New SqlCommand
        Dim Param As New SqlParameter
        Dim ReturnValue As Long
        SqlCmd = New SqlCommand
        Param = New SqlParameter

        '--- Create a Dataset object 
        Dim ds As New DataSet
        ' cnvtToDs runs before Try, so an exception while converting the XML is not caught here
        ' and reaches the caller.
        ds = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            ' An XML that yields no tables commits an empty transaction and returns 0.
            If ds.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                Param = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "UpdateEInvoiceResponse"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With ds.Tables("TBL_SALES_E_Invoice_E_WAY").Rows(0)
                    Param = SqlCmd.Parameters.Add("@SalesBillId", Val(.Item("SalesBillId")))
                    ' CType to String fails with InvalidCastException on a DBNull cell, which the
                    ' general handler below turns into a rollback and a message.
                    Param = SqlCmd.Parameters.Add("@Irn", Trim(CType(.Item("Irn"), String)))
                    Param = SqlCmd.Parameters.Add("@AckNo", Trim(CType(.Item("AckNo"), String)))
                    Param = SqlCmd.Parameters.Add("@AckDt", Trim(CType(.Item("AckDt"), String)))
                    Param = SqlCmd.Parameters.Add("@Createdate", Trim(CType(.Item("Createdate"), String)))
                    Param = SqlCmd.Parameters.Add("@CreatedBy", Val(.Item("CreatedBy")))
                    Param = SqlCmd.Parameters.Add("@IsManual", Trim(CType(.Item("IsManual"), String)))
                    Param = SqlCmd.Parameters.Add("@Optype", Trim(CType(.Item("Optype"), String)))
                    SqlCmd.ExecuteNonQuery()
                    ' Both branches take SalesBillId from the row, so the result does not depend
                    ' on OpType; a row with SalesBillId 1045 returns "1045" whether it is new or
                    ' edited.
                    If Trim(CType(.Item("OpType"), String)) = "New" Then
                        ReturnValue = Val(.Item("SalesBillId"))
                    Else
                        ReturnValue = Val(.Item("SalesBillId"))
                    End If
                End With
            End If
            sqlTran.Commit()
            Return ReturnValue


        Catch ex As Exception
            ' The Nothing check covers failures raised before a transaction object has been
            ' assigned, such as a failed connection.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            Return ex.Message
        Finally
            DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Records the e-way bill response for one sales bill the same way UpdateEInvoiceResponse
    ''' records the e-invoice one. It reads the first row of TBL_SALES_E_Invoice_E_WAY, sends the
    ''' EwbNo, EwbDt and EwbValidTill columns to a different stored procedure, and runs in one
    ''' transaction. It returns the bill id on success or an error message on failure.
    ''' </summary>
    <WebMethod(Description:="EwaybillResponse  Update ")> _
    Public Function UpdateEwayBillResponse(xmlDoc As Xml.XmlDocument) As String
        Dim SqlCmd As New SqlCommand
        Dim Param As New SqlParameter
        Dim ReturnValue As Long
        SqlCmd = New SqlCommand
        Param = New SqlParameter

        '--- Create a Dataset object 
        Dim ds As New DataSet
        ds = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If ds.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                Param = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "UpdateEwaybillResponse"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With ds.Tables("TBL_SALES_E_Invoice_E_WAY").Rows(0)
                    Param = SqlCmd.Parameters.Add("@SalesBillId", Val(.Item("SalesBillId")))
                    Param = SqlCmd.Parameters.Add("@EwbNo", Trim(CType(.Item("EwbNo"), String)))
                    Param = SqlCmd.Parameters.Add("@EwbDt", Trim(CType(.Item("EwbDt"), String)))
                    Param = SqlCmd.Parameters.Add("@EwbValidTill", Trim(CType(.Item("EwbValidTill"), String)))
                    Param = SqlCmd.Parameters.Add("@Createdate", Trim(CType(.Item("Createdate"), String)))
                    Param = SqlCmd.Parameters.Add("@EwbCreatedBy", Val(.Item("EwbCreatedBy")))
                    Param = SqlCmd.Parameters.Add("@EwIsManual", Trim(CType(.Item("EwIsManual"), String)))
                    Param = SqlCmd.Parameters.Add("@Optype", Trim(CType(.Item("Optype"), String)))
                    SqlCmd.ExecuteNonQuery()
                    ' As above, both branches return the row's SalesBillId, so OpType only matters
                    ' to the stored procedure.
                    If Trim(CType(.Item("OpType"), String)) = "New" Then
                        ReturnValue = Val(.Item("SalesBillId"))
                    Else
                        ReturnValue = Val(.Item("SalesBillId"))
                    End If
                End With
            End If
            sqlTran.Commit()
            Return ReturnValue

        Catch ex As Exception
            ' Any exception, not only SqlException, triggers the rollback and is returned as text.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            Return ex.Message
        Finally
            DisposeConnect()
        End Try

    End Function

#Region "CompanySave"
#End Region
    <WebMethod(Description:="Company Save")> _
    Public Function CompanySave(xmlDoc As Xml.XmlDocument, Photo As Byte(), Photo1 As Byte()) As String

        Dim Param As New SqlParameter
        Dim ds As New DataSet
        Dim SqlCmd As SqlCommand
        ' Stays 0 when the XML yields no tables, and is then the value returned.
        Dim ReturnValue As Long = 0
        ds = cnvtToDs(xmlDoc)

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If ds.Tables.Count <> 0 Then

                SqlCmd = New SqlCommand
                Param = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "USP_COMPANY_SAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                With ds.Tables("TBS_COMPANY_MST").Rows(0)
                    Param = SqlCmd.Parameters.Add("@Company_Name", Trim(CType(.Item("Company_Name"), String)))
                    Param = SqlCmd.Parameters.Add("@Company_Code", Val(.Item("Company_Code")))
                    Param = SqlCmd.Parameters.Add("@Contact_Person", Trim(CType(.Item("Contact_Person"), String)))
                    Param = SqlCmd.Parameters.Add("@Address1", Trim(CType(.Item("Address1"), String)))
                    Param = SqlCmd.Parameters.Add("@Address2", Trim(CType(.Item("Address2"), String)))
                    Param = SqlCmd.Parameters.Add("@Area_Code", Trim(CType(.Item("Area_Code"), String)))
                    Param = SqlCmd.Parameters.Add("@City", Trim(CType(.Item("City"), String)))
                    Param = SqlCmd.Parameters.Add("@Zip_Code", Trim(CType(.Item("Zip_Code"), String)))
                    Param = SqlCmd.Parameters.Add("@State", Trim(CType(.Item("State"), String)))
                    Param = SqlCmd.Parameters.Add("@Country", Trim(CType(.Item("Country"), String)))
                    Param = SqlCmd.Parameters.Add("@Phone", Trim(CType(.Item("Phone"), String)))
                    Param = SqlCmd.Parameters.Add("@Fax", Trim(CType(.Item("Fax"), String)))
                    Param = SqlCmd.Parameters.Add("@EmailId", Trim(CType(.Item("EmailId"), String)))
                    Param = SqlCmd.Parameters.Add("@TNGST", Trim(CType(.Item("TNGST"), String)))
                    Param = SqlCmd.Parameters.Add("@CST", Trim(CType(.Item("CST"), String)))
                    Param = SqlCmd.Parameters.Add("@TIN_No", Trim(CType(.Item("TIN_No"), String)))
                    Param = SqlCmd.Parameters.Add("@WebSit", Trim(CType(.Item("WebSit"), String)))
                    Param = SqlCmd.Parameters.Add("@Remarks", Trim(CType(.Item("Remarks"), String)))
                    Param = SqlCmd.Parameters.Add("@Banner", Trim(CType(.Item("Banner"), String)))

                    Param = SqlCmd.Parameters.Add("@CompanyLogo", Photo)

                    ' Only one audit pair is sent: Created_By and Created_Date for OpType New,
                    ' Modify_By and Modify_Date for anything else. The row therefore needs only
                    ' the columns for its own case.
                    If Trim(CType(.Item("OpType"), String)) = "New" Then
                        Param = SqlCmd.Parameters.Add("@Created_By", Val(.Item("Created_By")))
                        Param = SqlCmd.Parameters.Add("@Created_Date", Trim(CType(.Item("Created_Date"), String)))
                    Else
                        Param = SqlCmd.Parameters.Add("@Modify_By", Val(.Item("Modify_By")))
                        Param = SqlCmd.Parameters.Add("@Modify_Date", Trim(CType(.Item("Modify_Date"), String)))
                    End If
                    Param = SqlCmd.Parameters.Add("@Active", Trim(CType(.Item("Active"), String)))

                    ' Mail settings travel with the company record. SSLRequired and CCRequired go
                    ' through Val, so blank or non-numeric text becomes 0.
                    Param = SqlCmd.Parameters.Add("@mailpassword", Trim(CType(.Item("mailpassword"), String)))
                    Param = SqlCmd.Parameters.Add("@SMTPServer", Trim(CType(.Item("SMTPServer"), String)))
                    Param = SqlCmd.Parameters.Add("@SMTPPort", Trim(CType(.Item("SMTPPort"), String)))
                    Param = SqlCmd.Parameters.Add("@SSLRequired", Val(.Item("SSLRequired")))
                    Param = SqlCmd.Parameters.Add("@CCRequired", Val(.Item("CCRequired")))
                    Param = SqlCmd.Parameters.Add("@CCEmailId", Trim(CType(.Item("CCEmailId"), String)))
                    Param = SqlCmd.Parameters.Add("@Optype", Trim(CType(.Item("OpType"), String)))
                    Param = SqlCmd.Parameters.Add("@Bank", Trim(CType(.Item("Bank"), String)))
                    Param = SqlCmd.Parameters.Add("@IFSC", Trim(CType(.Item("IFSC"), String)))
                    Param = SqlCmd.Parameters.Add("@AccNo", Trim(CType(.Item("AccNo"), String)))
                    Param = SqlCmd.Parameters.Add("@PanNo", Trim(CType(.Item("PanNo"), String)))
                    Param = SqlCmd.Parameters.Add("@Bank_Id", Trim(CType(.Item("Bank_Id"), String)))
                    Param = SqlCmd.Parameters.Add("@IssueDate", Trim(CType(.Item("IssueDate"), String)))
                    Param = SqlCmd.Parameters.Add("@ExpiryDate", Trim(CType(.Item("ExpiryDate"), String)))
                    Param = SqlCmd.Parameters.Add("@StateCode", Trim(CType(.Item("StateCode"), String)))
                    Param = SqlCmd.Parameters.Add("@StateId", Val(.Item("StateId")))
                    Param = SqlCmd.Parameters.Add("@Prefix", Trim(CType(.Item("Prefix"), String)))
                    Param = SqlCmd.Parameters.Add("@DrugLicense", Trim(CType(.Item("DrugLicense"), String)))

                    Param = SqlCmd.Parameters.Add("@BannerLogo", Photo1)

                    ' The XML columns E_invoice_username and E_invoice_password are sent under the
                    ' parameter names @Invoice_username and @Invoice_password.
                    Param = SqlCmd.Parameters.Add("@Invoice_username", Trim(CType(.Item("E_invoice_username"), String)))
                    Param = SqlCmd.Parameters.Add("@Invoice_password", Trim(CType(.Item("E_invoice_password"), String)))
                    Param = SqlCmd.Parameters.Add("@UdhayamRegNo", Trim(CType(.Item("UdhayamRegNo"), String)))
                    Param = SqlCmd.Parameters.Add("@Suffix", Trim(CType(.Item("Suffix"), String)))
                    ' Company_Id must stay the last parameter added, because the two statements
                    ' that follow turn whichever parameter Param points to into an InputOutput
                    ' Int32.
                    Param = SqlCmd.Parameters.Add("@Company_Id", Trim(CType(.Item("Company_Id"), String)))

                    Param.Direction = ParameterDirection.InputOutput
                    Param.DbType = DbType.Int32
                    SqlCmd.ExecuteNonQuery()
                    ' For New the id is read back from that parameter after execution. Otherwise
                    ' the row's Company_Id is reused, e.g. "12" with OpType Edit returns "12".
                    If Trim(CType(.Item("OpType"), String)) = "New" Then
                        ReturnValue = Param.Value
                    Else
                        ReturnValue = Val(.Item("Company_Id"))
                    End If
                End With
            End If
            sqlTran.Commit()
            Return ReturnValue

        Catch sqlEx As SqlException

            ' Only SqlException is handled here; any other exception propagates to the caller once
            ' Finally has run.
            sqlTran.Rollback()

            Return sqlEx.Message

        Finally

            Param = Nothing
            ' Clearing the shared transaction field keeps later calls from seeing a transaction
            ' that has already ended.
            sqlTran = Nothing
            SqlCmd = Nothing
            DisposeConnect()

        End Try

    End Function

    ''' <summary>
    ''' Updates product detail rows in bulk. Each row of TBS_Product_Details_Update_MST is sent to
    ''' USP_PRODUCT_DETAILS_Update as its own command, all under one transaction, so one failing row
    ''' undoes the whole batch. The returned value is the Product_Details_Id of the last row
    ''' processed, or the exception message on failure.
    ''' </summary>
    <WebMethod(Description:=" Product Details Update")>
    Public Function ProductDetailsUpdate(xmlDoc As Xml.XmlDocument) As String

        Dim Param As New SqlParameter
        Dim ds As New DataSet
        Dim SqlCmd As SqlCommand

        Dim ReturnValue As Long
        ds = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            ' If the tables exist but TBS_Product_Details_Update_MST does not, .Rows fails on
            ' Nothing, and the handler rolls back and returns the message.
            If ds.Tables.Count <> 0 Then

                With ds.Tables("TBS_Product_Details_Update_MST")
                    ' An empty table runs no commands, and the method returns 0.
                    For k As Int32 = 0 To .Rows.Count - 1
                        SqlCmd = New SqlCommand
                        Param = New SqlParameter

                        With SqlCmd
                            .Connection = SqlCon
                            .CommandText = "USP_PRODUCT_DETAILS_Update"
                            .CommandType = CommandType.StoredProcedure
                            .Transaction = sqlTran
                        End With
                        ' Rates, tax percentages, Tax_Id and Margin go through Val, so numeric
                        ' text such as "12.5" becomes 12.5 and blank text becomes 0. PHSNCode, the
                        ' warranty fields and Active stay as trimmed text.
                        Param = SqlCmd.Parameters.Add("@MRP_Rate ", Val(.Rows(k)("MRP_Rate")))
                        Param = SqlCmd.Parameters.Add("@Purchase_Rate", Val(.Rows(k)("Purchase_Rate")))
                        Param = SqlCmd.Parameters.Add("@Sales_Rate", Val(.Rows(k)("Sales_Rate")))
                        Param = SqlCmd.Parameters.Add("@VAT_Percentage", Val(.Rows(k)("VAT_Percentage")))
                        Param = SqlCmd.Parameters.Add("@CGSTPer", Val(.Rows(k)("CGSTPer")))
                        Param = SqlCmd.Parameters.Add("@SGSTPer", Val(.Rows(k)("SGSTPer")))
                        Param = SqlCmd.Parameters.Add("@PHSNCode", Trim(.Rows(k)("PHSNCode")))
                        Param = SqlCmd.Parameters.Add("@Tax_Id", Val(.Rows(k)("Tax_Id")))
                        Param = SqlCmd.Parameters.Add("@Openning_Balance", Val(.Rows(k)("Openning_Balance")))
                        Param = SqlCmd.Parameters.Add("@Modify_By", Val(.Rows(k)("Modify_By")))
                        Param = SqlCmd.Parameters.Add("@Modify_Date", Trim(.Rows(k)("Modify_Date")))
                        Param = SqlCmd.Parameters.Add("@WarrantyYears", Trim(.Rows(k)("WarrantyYears")))
                        Param = SqlCmd.Parameters.Add("@WarrantyMonths", Trim(.Rows(k)("WarrantyMonths")))
                        Param = SqlCmd.Parameters.Add("@Optype", Trim(.Rows(k)("OpType")))
                        Param = SqlCmd.Parameters.Add("@Margin", Val(.Rows(k)("Margin")))
                        Param = SqlCmd.Parameters.Add("@Active", Trim(.Rows(k)("Active")))
                        ' Added last so the direction and type set next apply to this parameter.
                        Param = SqlCmd.Parameters.Add("@Product_Details_Id", Val(.Rows(k)("Product_Details_Id")))

                        Param.Direction = ParameterDirection.InputOutput
                        Param.DbType = DbType.Int32

                        Dim ExecResult As Integer = SqlCmd.ExecuteNonQuery()
                        ' The result comes from the input row rather than from the output
                        ' parameter: rows with ids 5 and then 8 make the method return "8".
                        ReturnValue = Val(.Rows(k)("Product_Details_Id"))

                    Next

                End With

            End If

            sqlTran.Commit()

            Return ReturnValue

        Catch ex As Exception
            ' Rollback undoes every row already updated in this batch.
            sqlTran.Rollback()
            Return ex.Message

        Finally
            SqlCmd = Nothing
            Param = Nothing
            sqlTran = Nothing
            DisposeConnect()

        End Try

    End Function

End Class
