Option Strict Off
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Web.HttpContext
Imports System.Web.Hosting
Imports System.Math

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "SalesPortal..."
    ''' <summary>
    ''' Runs USP_SalesUpdateInPortal once per row of TBS_SALES_PORTAL_UPLOAD, all in one
    ''' transaction. It returns "True" after the commit or the SqlException message after a
    ''' rollback. An empty or missing upload table still commits and returns "True".
    ''' </summary>
    <WebMethod(Description:="Sales Update In Portal")>
    Public Function SalesUpdateInPortal(ByVal xmlDoc As XmlDocument) As String
        Dim lngCnt_Upload As Int32
        Dim SQLCMD_Upload As SqlCommand
        Dim SqlParam_upload As New SqlParameter
        Dim DSTBS_SALES_PORTAL As New DataSet
        DSTBS_SALES_PORTAL = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If DSTBS_SALES_PORTAL.Tables.Count <> 0 Then
                Try
                    ' Exit Try jumps past the loop straight to the commit. A missing table has the
                    ' same effect through the NullReferenceException handler.
                    If DSTBS_SALES_PORTAL.Tables("TBS_SALES_PORTAL_UPLOAD").Rows.Count = 0 Then
                        Exit Try
                    Else
                        Dim Dt_Upload As Data.DataTable = DSTBS_SALES_PORTAL.Tables("TBS_SALES_PORTAL_UPLOAD")
                        Dim lngMaxCnt_Upload As Int32
                        lngMaxCnt_Upload = Dt_Upload.Rows.Count - 1
                        For lngCnt_Upload = 0 To lngMaxCnt_Upload
                            ' A new command is built for each row, so parameters never carry over
                            ' from the previous row.
                            SQLCMD_Upload = New SqlCommand
                            SqlParam_upload = New SqlParameter
                            SQLCMD_Upload.Connection = SqlCon
                            SQLCMD_Upload.CommandText = "USP_SalesUpdateInPortal"
                            SQLCMD_Upload.CommandType = CommandType.StoredProcedure
                            SQLCMD_Upload.Transaction = sqlTran
                            SqlParam_upload = SQLCMD_Upload.Parameters.Add("@Sales_Bill_Id", Val(Dt_Upload.Rows(lngCnt_Upload)("Sales_Bill_Id")))
                            SqlParam_upload = SQLCMD_Upload.Parameters.Add("@Customer_Id", Val(Dt_Upload.Rows(lngCnt_Upload)("Customer_Id")))
                            SqlParam_upload = SQLCMD_Upload.Parameters.Add("@Status ", Trim(Dt_Upload.Rows(lngCnt_Upload)("Status")))
                            SqlParam_upload = SQLCMD_Upload.Parameters.Add("@Update_Date ", Trim(Dt_Upload.Rows(lngCnt_Upload)("Update_Date")))
                            SqlParam_upload = SQLCMD_Upload.Parameters.Add("@Created_Date ", Trim(Dt_Upload.Rows(lngCnt_Upload)("Created_Date")))
                            SqlParam_upload = SQLCMD_Upload.Parameters.Add("@Created_by ", Val(Dt_Upload.Rows(lngCnt_Upload)("Created_By")))
                            SqlParam_upload = SQLCMD_Upload.Parameters.Add("@Optype", Trim(Dt_Upload.Rows(lngCnt_Upload)("Optype")))

                            SqlDataAdap = New SqlDataAdapter(SQLCMD_Upload)
                            SQLCMD_Upload.ExecuteNonQuery()
                        Next
                        Dt_Upload = Nothing
                    End If

                Catch ex As NullReferenceException
                End Try
            End If
            ' Reached for zero or more rows. Any SqlException in the loop skips this and goes to
            ' the rollback below.
            sqlTran.Commit()
            ' Assigning the Boolean True to the String result gives "True".
            SalesUpdateInPortal = True
        Catch sqlExp As SqlException
            ' All rows written so far in this call are undone together, and the caller receives
            ' the message text instead of "True".
            sqlTran.Rollback()
            SalesUpdateInPortal = sqlExp.Message
        Finally
            ' This runs whether the commit or the rollback happened. It clears sqlTran and closes
            ' the shared connection.
            SQLCMD_Upload = Nothing
            SqlParam_upload = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function
    ''' <summary>
    ''' Writes one USP_Sales_Eway call per row of TBL_SALES_E_Invoice_E_WAY in a single transaction.
    ''' Each row supplies its own SalesBillId. The result is "True" on commit or the SqlException
    ''' message after a rollback.
    ''' </summary>
    <WebMethod(Description:="Sales Einvoice_Bill Save")>
    Public Function SalesEwaysavve(ByVal xmlDoc As XmlDocument) As String
        Dim lngCnt_Upload As Int32
        Dim SQLCMD_Upload As SqlCommand
        Dim SqlParam_upload As New SqlParameter
        Dim DSTBS_SALES_E_Invoice_E_WAY As New DataSet
        DSTBS_SALES_E_Invoice_E_WAY = cnvtToDs(xmlDoc)
        Try

            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If DSTBS_SALES_E_Invoice_E_WAY.Tables.Count <> 0 Then
                Try
                    ' Unlike SalesUpdateInPortal, this tests for a non-empty table instead of
                    ' using Exit Try, but an empty or missing table still ends at the commit.
                    If DSTBS_SALES_E_Invoice_E_WAY.Tables("TBL_SALES_E_Invoice_E_WAY").Rows.Count <> 0 Then
                        Dim Dt_Upload As Data.DataTable = DSTBS_SALES_E_Invoice_E_WAY.Tables("TBL_SALES_E_Invoice_E_WAY")
                        Dim lngMaxCnt_Upload As Int32
                        lngMaxCnt_Upload = Dt_Upload.Rows.Count - 1
                        For lngCnt_Upload = 0 To lngMaxCnt_Upload
                            SQLCMD_Upload = New SqlCommand
                            SqlParam_upload = New SqlParameter
                            SQLCMD_Upload.Connection = SqlCon
                            SQLCMD_Upload.CommandText = "USP_Sales_Eway"
                            SQLCMD_Upload.CommandType = CommandType.StoredProcedure
                            SQLCMD_Upload.Transaction = sqlTran
                            ' The bill id comes from each row, so one call can update several
                            ' bills.
                            SqlParam_upload = SQLCMD_Upload.Parameters.Add("@SalesBillId", Val(Dt_Upload.Rows(lngCnt_Upload)("SalesBillId")))
                            SqlParam_upload = SQLCMD_Upload.Parameters.Add("@EwbNo", Trim(Dt_Upload.Rows(lngCnt_Upload)("EwbNo")))
                            SqlParam_upload = SQLCMD_Upload.Parameters.Add("@EwbDt", Trim(Dt_Upload.Rows(lngCnt_Upload)("EwbDt")))
                            SqlParam_upload = SQLCMD_Upload.Parameters.Add("@EwbValidTill", Trim(Dt_Upload.Rows(lngCnt_Upload)("EwbValidTill")))
                            SqlParam_upload = SQLCMD_Upload.Parameters.Add("@Company_Id", Val(Dt_Upload.Rows(lngCnt_Upload)("Company_Id")))
                            SqlParam_upload = SQLCMD_Upload.Parameters.Add("@Remarks", Trim(Dt_Upload.Rows(lngCnt_Upload)("Remarks")))
                            SqlParam_upload = SQLCMD_Upload.Parameters.Add("@InvType", Trim(Dt_Upload.Rows(lngCnt_Upload)("InvType")))
                            SqlParam_upload = SQLCMD_Upload.Parameters.Add("@EwbCreatedBy", Trim(Dt_Upload.Rows(lngCnt_Upload)("EwbCreatedBy")))
                            SqlParam_upload = SQLCMD_Upload.Parameters.Add("@EwayCreateDate", Trim(Dt_Upload.Rows(lngCnt_Upload)("EwayCreateDate")))
                            SqlParam_upload = SQLCMD_Upload.Parameters.Add("@Ewaybilltype", Trim(Dt_Upload.Rows(lngCnt_Upload)("Ewaybilltype")))
                            SqlParam_upload = SQLCMD_Upload.Parameters.Add("@Optype", Trim(Dt_Upload.Rows(lngCnt_Upload)("Optype")))
                            SqlDataAdap = New SqlDataAdapter(SQLCMD_Upload)
                            SQLCMD_Upload.ExecuteNonQuery()
                        Next
                        Dt_Upload = Nothing
                    End If

                Catch ex As NullReferenceException
                End Try
            End If
            sqlTran.Commit()
            ' The Boolean True converts to the String result "True".
            SalesEwaysavve = True
        Catch sqlExp As SqlException
            ' On failure, every row written so far is undone and the caller receives the message
            ' text instead of "True".
            sqlTran.Rollback()
            SalesEwaysavve = sqlExp.Message
        Finally
            SQLCMD_Upload = Nothing
            SqlParam_upload = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try

    End Function
#End Region

#Region "CRM Module"
    ''' <summary>
    ''' Saves an enquiry quotation in one transaction. The header is written first, and the id it
    ''' yields is stamped on every row of TBS_CRM_QUOTATION_DETAIL. The result is the quotation id
    ''' as text, or the SqlException message after a rollback. This follows the same
    ''' header-then-children sequence as SalesBillSave.
    ''' </summary>
    <WebMethod(Description:="EnqQuotationSave")>
    Public Function EnqQuotationSave(ByVal xmlDoc As XmlDocument) As String
        ' lngCnt is never assigned, so it stays 0 and only the first header row is saved.
        Dim QUOTATION_ID, lngCnt As Long
        Dim lngCnt_Upload As Int32
        Dim SQLCMD_HDR As SqlCommand
        Dim SqlParam_hdr As New SqlParameter
        Dim DSTBS_CRM_QUOTATION_HEADER As New DataSet
        DSTBS_CRM_QUOTATION_HEADER = cnvtToDs(xmlDoc)
        Try

            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            '===EnqQuotationHeader SAVE===
            If DSTBS_CRM_QUOTATION_HEADER.Tables.Count <> 0 Then
                SQLCMD_HDR = New SqlCommand
                SqlParam_hdr = New SqlParameter
                With SQLCMD_HDR
                    .Connection = SqlCon
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "USP_EnqQuotation_Header_Save"
                    .Transaction = sqlTran
                End With
                With DSTBS_CRM_QUOTATION_HEADER.Tables("TBS_CRM_QUOTATION_HEADER").Rows(lngCnt)
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@QUOTATION_NO", Val(.Item("QUOTATION_NO")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@QUOTATION_DATE", Trim(.Item("QUOTATION_DATE")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@ENQUIRY_ID", Val(.Item("ENQUIRY_ID")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@COMPANY_ID", Val(.Item("COMPANY_ID")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@BRANCH_ID", Val(.Item("BRANCH_ID")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@CUSTOMER_NAME", Trim(.Item("CUSTOMER_NAME")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@CONTACT_PERSON", Trim(.Item("CONTACT_PERSON")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@ADDRESS1", Trim(.Item("ADDRESS1")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@ADDRESS2", Trim(.Item("ADDRESS2")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@PINCODE", Trim(.Item("PINCODE")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@CITY", Trim(.Item("CITY")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@STATE_ID", Val(.Item("STATE_ID")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@STATE_CODE", Trim(.Item("STATE_CODE")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@STATE_NAME", Trim(.Item("STATE_NAME")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@COUNTRY", Trim(.Item("COUNTRY")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@EMAIL_ID", Trim(.Item("EMAIL_ID")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@REMARKS", Trim(.Item("REMARKS")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@DELIVERY_TERMS", Trim(.Item("DELIVERY_TERMS")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@PAYMENT_TERMS", Trim(.Item("PAYMENT_TERMS")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@PHONE", Trim(.Item("PHONE")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@MOBILE", Trim(.Item("MOBILE")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@GROSS_AMOUNT", Val(.Item("GROSS_AMOUNT")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@DISC_AMOUNT", Val(.Item("DISC_AMOUNT")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@GST_AMOUNT", Val(.Item("GST_AMOUNT")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@CESS_AMOUNT", Val(.Item("CESS_AMOUNT")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@NET_AMOUNT", Val(.Item("NET_AMOUNT")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@FISCAL_YEAR", Trim(.Item("FISCAL_YEAR")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@CREATED_BY", Val(.Item("CREATED_BY")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@CREATED_ON", Trim(.Item("CREATED_ON")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@MODIFIED_BY", Val(.Item("MODIFIED_BY")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@MODIFIED_ON", Trim(.Item("MODIFIED_ON")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@QUOTATION_STATUS", Trim(.Item("QUOTATION_STATUS")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@S_DATE", Trim(.Item("S_DATE")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@STATUS_UPDATEDBY", Val(.Item("STATUS_UPDATEDBY")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@FileName", Trim(.Item("FileName")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@FileType", Trim(.Item("FileType")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@Subjects", Trim(.Item("Subjects")))
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@Customer_Id", Val(.Item("Customer_Id")))

                    ' The id parameter is made InputOutput Int32 after it is added, so the
                    ' procedure can return the id it assigns.
                    SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@QUOTATION_ID", Val(.Item("QUOTATION_ID")))
                    SqlParam_hdr.Direction = ParameterDirection.InputOutput
                    SqlParam_hdr.DbType = DbType.Int32
                    SQLCMD_HDR.ExecuteNonQuery()
                    ' Example: OpType "New" with QUOTATION_ID 0. The procedure sets, say, 12, and
                    ' every detail row is saved under 12. Any other OpType keeps the id that was
                    ' sent in.
                    If Trim(.Item("OpType")) = "New" Then
                        QUOTATION_ID = SqlParam_hdr.Value
                    Else
                        QUOTATION_ID = Val(.Item("QUOTATION_ID"))
                    End If
                End With
                '===EnqQuotationdetail SAVE===
                Try
                    ' Zero detail rows jump to the commit through Exit Try. A missing detail table
                    ' does the same through the NullReferenceException handler.
                    If DSTBS_CRM_QUOTATION_HEADER.Tables("TBS_CRM_QUOTATION_DETAIL").Rows.Count = 0 Then
                        Exit Try
                    Else
                        Dim Dt_Upload As Data.DataTable = DSTBS_CRM_QUOTATION_HEADER.Tables("TBS_CRM_QUOTATION_DETAIL")
                        Dim lngMaxCnt_Upload As Int32
                        lngMaxCnt_Upload = Dt_Upload.Rows.Count - 1
                        For lngCnt_Upload = 0 To lngMaxCnt_Upload
                            SQLCMD_HDR = New SqlCommand
                            SqlParam_hdr = New SqlParameter
                            SQLCMD_HDR.Connection = SqlCon
                            SQLCMD_HDR.CommandText = "USP_EnquiryQuotation_Detail_Save"
                            SQLCMD_HDR.CommandType = CommandType.StoredProcedure
                            SQLCMD_HDR.Transaction = sqlTran
                            ' Each detail row uses the header's id rather than a column of its
                            ' own.
                            SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@QUOTATION_ID", Val(QUOTATION_ID))
                            SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@PRODUCT_ID", Val(Dt_Upload.Rows(lngCnt_Upload)("PRODUCT_ID")))
                            SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@QTY", Val(Dt_Upload.Rows(lngCnt_Upload)("QTY")))
                            SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@UNIT_ID", Val(Dt_Upload.Rows(lngCnt_Upload)("UNIT_ID")))
                            SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@RATE", Val(Dt_Upload.Rows(lngCnt_Upload)("RATE")))
                            SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@DISC_PER", Val(Dt_Upload.Rows(lngCnt_Upload)("DISC_PER")))
                            SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@GST_PER", Val(Dt_Upload.Rows(lngCnt_Upload)("GST_PER")))
                            SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@CESS_PER", Val(Dt_Upload.Rows(lngCnt_Upload)("CESS_PER")))
                            ' AMOUNT and WithImgg are sent as trimmed text, while the other
                            ' numeric detail fields go through Val.
                            SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@AMOUNT", Trim(Dt_Upload.Rows(lngCnt_Upload)("AMOUNT")))
                            SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@OpType", Trim(Dt_Upload.Rows(lngCnt_Upload)("OpType")))
                            SqlParam_hdr = SQLCMD_HDR.Parameters.Add("@WithImgg", Trim(Dt_Upload.Rows(lngCnt_Upload)("WithImgg")))
                            SQLCMD_HDR.ExecuteNonQuery()
                        Next
                        Dt_Upload = Nothing
                    End If

                Catch ex As NullReferenceException
                End Try
            End If
            sqlTran.Commit()
            ' The Long id converts to text. When the DataSet has no tables, nothing runs and the
            ' result is "0".
            EnqQuotationSave = QUOTATION_ID
        Catch sqlExp As SqlException
            ' The rollback covers the header and any detail rows already written. The caller
            ' receives the message text in place of an id.
            sqlTran.Rollback()
            EnqQuotationSave = sqlExp.Message
        Finally
            SQLCMD_HDR = Nothing
            SqlParam_hdr = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try

    End Function
#End Region

#Region "Gallery..."
    ''' <summary>
    ''' Writes the byte array to fileName under the folder mapped from Server_FilesUpload, creating
    ''' the folder first if needed. Names that resolve outside that folder are rejected. It returns
    ''' the path written, or Nothing when anything fails, because the Catch swallows every exception
    ''' and the function then ends without a Return.
    ''' </summary>
    <WebMethod(Description:="Upload File")>
    Public Function UploadFile(ByVal f() As Byte, ByVal fileName As String) As String
        Try
            ' The stream wraps the caller's array directly and is copied to the file in one call
            ' further down.
            Dim ms As New MemoryStream(f)
            ' The folder is created on first use, so the upload works on a fresh deployment.
            If Not Directory.Exists(HostingEnvironment.MapPath(Server_FilesUpload)) Then
                Directory.CreateDirectory(HostingEnvironment.MapPath(Server_FilesUpload))
            End If
            ' The root is normalised to end in exactly one separator. This keeps the prefix check
            ' from accepting a sibling folder whose name merely starts with the same text: a root
            ' of "...\Files\" rejects "...\FilesOld\a.txt".
            Dim uploadRoot As String = Path.GetFullPath(HostingEnvironment.MapPath(Server_FilesUpload)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            ' GetFullPath collapses ".." segments, so "..\web.config" resolves into the parent
            ' folder and fails the check below. fileName is appended with no separator added, so a
            ' plain name passes only when the mapped folder path already ends in a separator.
            Dim targetPath As String = Path.GetFullPath(HostingEnvironment.MapPath(Server_FilesUpload) & fileName)
            If Not targetPath.StartsWith(uploadRoot, StringComparison.OrdinalIgnoreCase) Then
                ' The outer Catch absorbs this exception, so a rejected name makes the method
                ' return Nothing rather than fault.
                Throw New ArgumentException("fileName")
            End If
            ' FileMode.Create overwrites any existing file with the same name.
            Dim fs As New FileStream(targetPath, FileMode.Create)
            ms.WriteTo(fs)
            ms.Close()
            fs.Close()
            fs.Dispose()
            ' The returned path is the raw concatenation, not the normalised targetPath. For a
            ' plain name the two refer to the same file.
            Return HostingEnvironment.MapPath(Server_FilesUpload) & fileName
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Returns the physical path that Server_FilesUpload maps to, or Nothing if mapping throws.
    ''' </summary>
    <WebMethod(Description:="Get URL File")>
    Public Function GetServerURL() As String
        Try
            GetServerURL = HostingEnvironment.MapPath(Server_FilesUpload)
        Catch ex As Exception
        End Try

    End Function
#End Region

#Region "Factory"
    ''' <summary>
    ''' Runs FactoryDet for one factory id, fills the class-level DS and returns it converted by
    ''' GetXMLDoc. On failure it closes the connection and rethrows, so the caller gets a SOAP fault
    ''' instead of an empty document.
    ''' </summary>
    <WebMethod(Description:="Factory Details To Get")>
    Public Function FactoryRet(ByVal lngFactoryId As Integer) As System.Xml.XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlParam As New SqlParameter
        ' DS is a class-level field replaced on every call, so its previous contents never leak
        ' into this result.
        DS = New DataSet
        ' This is called before the Try, so a failure to connect is not followed by DisposeConnect
        ' from this method.
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlParam = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "FactoryDet"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlCmd.Parameters.Add("@FactoryId", Val(lngFactoryId))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            ' The connection is released as soon as Fill has finished, before the XML conversion,
            ' which needs only the in-memory DataSet.
            DisposeConnect()
            Dim docXML As New System.Xml.XmlDocument
            docXML = GetXMLDoc(DS)
            FactoryRet = docXML
            Return FactoryRet
        Catch ex As Exception
            DisposeConnect()
            ' A bare Throw keeps the original exception and its stack trace.
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sends the factory id and trimmed password to the FactoryPasswordUpdate procedure. No value
    ''' is assigned on success, so the result is Nothing. Any exception returns its message. The
    ''' connection is always disposed.
    ''' </summary>
    <WebMethod(Description:="Factory Password to Update ")>
    Public Function FactoryPasswordUpdate(ByVal lngFactoryId As Long, ByVal StrPassword As String) As String
        Dim SqlCmd As New SqlCommand
        Dim SqlParam As New SqlParameter
        SqlCmd = New SqlCommand
        SqlParam = New SqlParameter
        Try
            MakeConnect()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "FactoryPasswordUpdate"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            SqlParam = SqlCmd.Parameters.Add("@FactoryId", Val(lngFactoryId))
            ' Trim drops leading and trailing spaces, so "  abc " is stored as "abc".
            SqlParam = SqlCmd.Parameters.Add("@Password", Trim(StrPassword))
            SqlCmd.ExecuteNonQuery()
            SqlCmd = Nothing
            SqlParam = Nothing
        Catch ex As Exception
            ' This catches every exception type, unlike the save methods, which catch only
            ' SqlException.
            Return ex.Message
        Finally
            DisposeConnect()
        End Try
    End Function
#End Region

#Region "RepCompanyMst"
    ''' <summary>
    ''' Runs ARepCompanyMst with no parameters into the class-level DS and returns it as XML. It
    ''' closes the connection before converting, and closes it and rethrows on failure.
    ''' </summary>
    <WebMethod(Description:="Company Details To Get")>
    Public Function RepCompanyMst() As System.Xml.XmlDocument
        DS = New DataSet
        MakeConnect()
        Try
            Dim SqlCmd As New SqlCommand
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "ARepCompanyMst"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            ' Closing before GetXMLDoc means the conversion never holds the shared connection.
            DisposeConnect()
            Dim docXML As New System.Xml.XmlDocument
            docXML = GetXMLDoc(DS)
            RepCompanyMst = docXML
            Return RepCompanyMst
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function
#End Region

#Region "PayHolidayDelete( Without Pay Holiday)"
    ''' <summary>
    ''' Deletes each HolidayId listed in table Tbldel through HPayHolidayDelete, all in one
    ''' transaction. One SqlException rolls back every delete in the batch. The result is Nothing on
    ''' success or the message text on a SqlException.
    ''' </summary>
    <WebMethod(Description:="PayHoliday Delete")>
    Public Function PayHolidayDelete(ByVal XmlDoc As XmlDocument) As String
        Dim SqlCmd As New SqlCommand
        ' The named DataSet is replaced at once by cnvtToDs's result, so the name "DSdel" is not
        ' what gets read.
        Dim DsDel As New DataSet("DSdel")
        DsDel = cnvtToDs(XmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            With SqlCmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "HPayHolidayDelete"
                .Transaction = sqlTran
            End With
            Dim ValMyParam As SqlParameter
            ' There is no NullReferenceException handler here. If Tbldel is missing, the exception
            ' leaves the method through Finally without the commit or the SqlException rollback
            ' being reached.
            With DsDel.Tables("Tbldel")
                Dim i As Integer
                For i = 0 To .Rows.Count - 1
                    ValMyParam = SqlCmd.Parameters.Add("@HolidayId", Val(.Rows(i).Item("HolidayId")))
                    SqlCmd.ExecuteNonQuery()
                    ' One command is reused for every row. Without Clear, the second iteration
                    ' would add a second @HolidayId to the same command and the call would fail.
                    SqlCmd.Parameters.Clear()
                Next
            End With
            ' This commits only after every listed holiday has been deleted, and an empty Tbldel
            ' commits nothing.
            sqlTran.Commit()

        Catch SqlEx As SqlException
            sqlTran.Rollback()
            PayHolidayDelete = SqlEx.Message
        Finally
            ' The connection is released on both success and failure. Unlike the other
            ' transactional methods, sqlTran is not reset here.
            DisposeConnect()
            SqlCmd = Nothing
        End Try
    End Function

#End Region

End Class
