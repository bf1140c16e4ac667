Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Web.Services.WebService
Imports Newtonsoft.Json


Partial Public Class WovenService
    Inherits System.Web.Services.WebService

    <WebMethod(Description:="Buyer PortFolio Details Reterival")> _
    Public Function bBuyerPortFolioReterive(ByVal lngBuyerId As Long) As System.Xml.XmlDocument
        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        ' DS is named tblBuyerPortFolio rather than taking the default name, and that name goes
        ' with DS into GetXMLDoc.
        DS = New DataSet("tblBuyerPortFolio")


        MakeConnect()

        Try
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter
            With SqlComm
                .Connection = SqlCon
                .CommandText = "bBuyerPortFolioRet"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val turns the Long into a Double, so @BuyerId is sent as a Float here, while
            ' bBuyerPortFolioSave passes its Long directly.
            SqlParam = SqlComm.Parameters.Add("@BuyerId", Val(lngBuyerId))
            SqlParam = SqlComm.Parameters.Add("@Type", "C")

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            ' Fill with a table name puts the first result set in that table; if a call returns
            ' more, the adapter adds tblBuyerContactDtl1 and so on.
            SqlDataAdap.Fill(DS, "tblBuyerContactDtl")
            'clearing all parameters
            SqlComm.Parameters.Clear()
            ' Nominated

            SqlParam = New SqlParameter

            ' The parameters were cleared above, so @BuyerId is added again with the new @Type;
            ' without the clear the command would carry two parameters of each name.
            SqlParam = SqlComm.Parameters.Add("@BuyerId", Val(lngBuyerId))
            SqlParam = SqlComm.Parameters.Add("@Type", "N")

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS, "tblBuyerNomDtl")
            'clearing all parameters
            SqlComm.Parameters.Clear()
            ' Approval 
            SqlParam = New SqlParameter

            SqlParam = SqlComm.Parameters.Add("@BuyerId", Val(lngBuyerId))
            SqlParam = SqlComm.Parameters.Add("@Type", "A")

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS, "tblBuyerApp")
            'clearing all parameters
            SqlComm.Parameters.Clear()

            SqlParam = New SqlParameter

            SqlParam = SqlComm.Parameters.Add("@BuyerId", Val(lngBuyerId))
            SqlParam = SqlComm.Parameters.Add("@Type", "I")

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS, "tblBuyerIns")
            'clearing all parameters
            SqlComm.Parameters.Clear()
            'lab
            SqlParam = New SqlParameter

            SqlParam = SqlComm.Parameters.Add("@BuyerId", Val(lngBuyerId))
            SqlParam = SqlComm.Parameters.Add("@Type", "L")
            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS, "tblBuyerLab")

            ' Released once all five fills have finished, before the XML conversion.
            DisposeConnect()

            Dim XmlDoc As New XmlDocument()
            XmlDoc = Me.GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    <WebMethod()> _
    Public Function bBuyerPortFolioDelete(ByVal lngBuyerId As Integer) As String

        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        MakeConnect()
        Try
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter
            With SqlComm
                .Connection = SqlCon
                .CommandText = "bBuyerPortFolioRet"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlComm.Parameters.Add("@BuyerId", Val(lngBuyerId))
            SqlParam = SqlComm.Parameters.Add("@Type", "D")

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlComm.ExecuteNonQuery()

        Catch SqlExc As SqlException
            DisposeConnect()
            Return SqlExc.Message
        End Try
        DisposeConnect()

    End Function

    ''' <summary>
    ''' Saves one general master record by sending row 0 of tblGenMst to rGenMstSave as 29
    ''' parameters in a transaction, with AccId through Val and the rest as trimmed strings. Unlike
    ''' rBuyerSave, no parameter is made InputOutput. Returns the SqlException message after a
    ''' rollback; otherwise returns Nothing, including when the XML yields no tables.
    ''' </summary>
    <WebMethod(Description:="General Master Save")> _
    Public Function rGenMstSave(ByVal xmlDoc As System.Xml.XmlDocument) As String
        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        ' This local DS hides the class-level field, so the save leaves the shared DataSet as the
        ' last retrieval left it.
        Dim DS As New DataSet
        DS = cnvtToDs(xmlDoc)
        Try
            MakeConnect()

            sqlTran = SqlCon.BeginTransaction
            If DS.Tables.Count <> 0 Then

                SqlComm = New SqlCommand
                SqlParam = New SqlParameter
                With SqlComm
                    .Connection = SqlCon
                    .CommandText = "rGenMstSave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With DS.Tables("tblGenMst").Rows(0)
                    SqlParam = SqlComm.Parameters.Add("@AccId", Val(.Item("AccId")))
                    SqlParam = SqlComm.Parameters.Add("@AccName", Trim(.Item("AccName")))
                    SqlParam = SqlComm.Parameters.Add("@ShCode", Trim(.Item("ShCode")))
                    SqlParam = SqlComm.Parameters.Add("@Addr1", Trim(.Item("Addr1")))
                    SqlParam = SqlComm.Parameters.Add("@Addr2", Trim(.Item("Addr2")))
                    SqlParam = SqlComm.Parameters.Add("@Addr3", Trim(.Item("Addr3")))
                    SqlParam = SqlComm.Parameters.Add("@Area", Trim(.Item("Area")))
                    SqlParam = SqlComm.Parameters.Add("@City", Trim(.Item("City")))
                    SqlParam = SqlComm.Parameters.Add("@State", Trim(.Item("State")))
                    SqlParam = SqlComm.Parameters.Add("@Country", Trim(.Item("Country")))
                    SqlParam = SqlComm.Parameters.Add("@Pincode", Trim(.Item("Pincode")))
                    SqlParam = SqlComm.Parameters.Add("@Tel", Trim(.Item("Tel")))
                    SqlParam = SqlComm.Parameters.Add("@Cell", Trim(.Item("Cell")))
                    SqlParam = SqlComm.Parameters.Add("@Fax", Trim(.Item("Fax")))
                    SqlParam = SqlComm.Parameters.Add("@Person", Trim(.Item("Person")))
                    SqlParam = SqlComm.Parameters.Add("@MailId", Trim(.Item("MailId")))

                    SqlParam = SqlComm.Parameters.Add("@WebSite", Trim(.Item("WebSite")))
                    SqlParam = SqlComm.Parameters.Add("@STaxNo", Trim(.Item("STaxNo")))
                    SqlParam = SqlComm.Parameters.Add("@CTaxNo", Trim(.Item("CTaxNo")))
                    SqlParam = SqlComm.Parameters.Add("@AreaCode", Trim(.Item("AreaCode")))
                    SqlParam = SqlComm.Parameters.Add("@IACNo", Trim(.Item("IACNo")))
                    SqlParam = SqlComm.Parameters.Add("@SBINo", Trim(.Item("SBINo")))
                    SqlParam = SqlComm.Parameters.Add("@RegNo", Trim(.Item("RegNo")))
                    SqlParam = SqlComm.Parameters.Add("@AccType", Trim(.Item("AccType")))
                    SqlParam = SqlComm.Parameters.Add("@UnitPerProd", Trim(.Item("UnitPerProd")))
                    SqlParam = SqlComm.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    SqlParam = SqlComm.Parameters.Add("@STINNo", Trim(.Item("STINNo")))
                    SqlParam = SqlComm.Parameters.Add("@Type", Trim(.Item("Type")))

                    SqlParam = SqlComm.Parameters.Add("@SwiftCode", Trim(.Item("SwiftCode")))

                    SqlComm.ExecuteNonQuery()
                End With
            End If
            sqlTran.Commit()
        Catch sqlExc As SqlException
            sqlTran.Rollback()
            ' Return inside Catch still runs Finally, so the connection is released before the
            ' message reaches the caller.
            Return sqlExc.Message
        Finally
            sqlTran = Nothing
            SqlComm = Nothing
            SqlParam = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Runs rGeneralDet for one AccId, fills a fresh DS, releases the connection and returns
    ''' GetXMLDoc's XML; a SqlException releases the connection and is rethrown unchanged.
    ''' </summary>
    <WebMethod(Description:="General Master Retrieve")> _
    Public Function rGeneralDet(ByVal lngAccId As Integer) As System.Xml.XmlDocument
        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        MakeConnect()
        Try

            SqlComm = New SqlCommand
            SqlParam = New SqlParameter
            With SqlComm
                .Connection = SqlCon
                .CommandText = "rGeneralDet"
                .CommandType = CommandType.StoredProcedure
            End With
            ' Val turns the Integer into a Double, so the id travels as a Float.
            SqlParam = SqlComm.Parameters.Add("@AccId", Val(lngAccId))

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim XmlDoc As New XmlDocument()
            XmlDoc = Me.GetXMLDoc(DS)
            Return XmlDoc
        Catch SqlExc As SqlException
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes through rGeneralMstDelete for one AccId in its own transaction; a SqlException rolls
    ''' back and returns its message, and success returns Nothing.
    ''' </summary>
    <WebMethod(Description:="General Master Delete")> _
    Public Function rGeneralMstDelete(ByVal intAccId As Integer) As String
        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            SqlComm = New SqlCommand
            SqlParam = New SqlParameter
            With SqlComm
                .Connection = SqlCon
                .CommandText = "rGeneralMstDelete "
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            SqlParam = SqlComm.Parameters.Add("@AccId", Val(intAccId))

            SqlDataAdap = New SqlDataAdapter(SqlComm)
            SqlComm.ExecuteNonQuery()
            sqlTran.Commit()
        Catch SqlExc As SqlException
            sqlTran.Rollback()
            Return SqlExc.Message
        Finally
            SqlParam = Nothing
            sqlTran = Nothing
            SqlParam = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Writes every row of tblBankAssignDtl through RSaveBankAssign in one transaction, one command
    ''' per row, with all five values passed through Val as Doubles. A SqlException rolls back every
    ''' row already sent and returns its message; success returns Nothing.
    ''' </summary>
    <WebMethod(Description:="Company Save")> _
    Public Function RSaveBankAssign(ByVal xmlDoc As XmlDocument) As String

        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim DsBankAssign As New DataSet

        Try
            ' Conversion sits inside the Try here, but only SqlException is caught, so an XML
            ' failure still reaches the caller after Finally runs.
            DsBankAssign = cnvtToDs(xmlDoc)
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If DsBankAssign.Tables.Count <> 0 Then

                ' When the converted DataSet has any table, one named tblBankAssignDtl must be
                ' among them, since Tables(...) returns Nothing for a missing name and reading
                ' Rows then throws.
                For i As Integer = 0 To DsBankAssign.Tables("tblBankAssignDtl").Rows.Count - 1
                    SqlComm = New SqlCommand
                    SqlParam = New SqlParameter
                    With SqlComm
                        .Connection = SqlCon
                        .CommandText = "RSaveBankAssign"
                        .CommandType = CommandType.StoredProcedure
                        .Transaction = sqlTran
                    End With

                    With DsBankAssign.Tables("tblBankAssignDtl").Rows(i)

                        ' A blank CompanyId, like any blank value here, goes through Val as 0.
                        SqlParam = SqlComm.Parameters.Add("@CompanyId", Val(.Item("CompanyId")))

                        SqlParam = SqlComm.Parameters.Add("@BuyerId", Val(.Item("BuyerId")))

                        SqlParam = SqlComm.Parameters.Add("@GenId", Val(.Item("GenId")))

                        SqlParam = SqlComm.Parameters.Add("@BankId", Val(.Item("BankId")))

                        SqlParam = SqlComm.Parameters.Add("@Slno", Val(.Item("Slno")))

                        SqlComm.ExecuteNonQuery()

                    End With

                Next

            End If
            ' Commit follows the loop, so it happens once for all rows; with no tables the
            ' transaction commits empty.
            sqlTran.Commit()

        Catch sqlExc As SqlException
            sqlTran.Rollback()
            Return sqlExc.Message
        Finally
            SqlParam = Nothing
            SqlComm = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try

    End Function

    ''' <summary>
    ''' Runs ARepBuyerMst with no parameters and returns its result sets as XML through GetXMLDoc,
    ''' releasing the connection before the conversion; any failure releases it and is rethrown.
    ''' </summary>
    <WebMethod(Description:="Buyer Details To be Entered")> _
    Public Function RepBuyerMst() As System.Xml.XmlDocument
        DS = New DataSet
        MakeConnect()
        Try
            Dim SqlCmd As New SqlCommand
            With SqlCmd
                .Connection = SqlCon
                .CommandType = CommandType.StoredProcedure
                .CommandText = "ARepBuyerMst"
            End With
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim XmlDoc As New XmlDocument()
            XmlDoc = Me.GetXMLDoc(DS)
            Return XmlDoc
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Runs the caller's SQL text against the connection string under the BHouseConnectionString
    ''' app setting. The adapter is given a connection string, so Fill opens and closes its own
    ''' connection and SqlCon is not involved. The return value is set before the fill, so the
    ''' caller receives this same DataSet either way: filled on success, or empty or partly filled
    ''' when the empty Catch discards an error.
    ''' </summary>
    <WebMethod()> _
    Public Function ReturnDatasetFromQuery_FromBHouseDB(StrQry As String) As System.Data.DataSet
        Try
            DS = New DataSet
            ReturnDatasetFromQuery_FromBHouseDB = DS
            SqlDataAdap = New SqlDataAdapter(StrQry, System.Configuration.ConfigurationSettings.AppSettings("BHouseConnectionString"))
            SqlDataAdap.Fill(DS)
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Same query path as above, but DS.GetXml is loaded into an XmlDocument, so a single result
    ''' set comes back under the default NewDataSet root with Table elements. On any error the empty
    ''' Catch leaves XmlDoc with no content, and that empty document is returned.
    ''' </summary>
    <WebMethod()> _
    Public Function ExecuteQueryToBHouse(StrQry As String) As System.Xml.XmlDocument
        Dim XmlDoc As New XmlDocument()
        DS = New DataSet
        Try
            SqlDataAdap = New SqlDataAdapter(StrQry, System.Configuration.ConfigurationSettings.AppSettings("BHouseConnectionString"))
            SqlDataAdap.Fill(DS)
            XmlDoc.LoadXml(DS.GetXml)
        Catch ex As Exception
        End Try
        Return XmlDoc
    End Function

    ''' <summary>
    ''' Executes the caller's SQL on a new connection to the BHouse database and returns
    ''' ExecuteNonQuery's count as text. An UPDATE touching 3 rows returns "3", and statements that
    ''' report no count return "-1". On an exception the connection is closed and the exception's
    ''' message is returned instead, so the caller tells the cases apart by whether the text is a
    ''' number.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateQueryToBHouse(StrQry As String) As String
        Dim SqlCmd As New SqlCommand(StrQry, New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("BHouseConnectionString")))
        Try
            SqlCmd.Connection.Open()
            UpdateQueryToBHouse = SqlCmd.ExecuteNonQuery()
            SqlCmd.Connection.Close()
        Catch ex As Exception
            SqlCmd.Connection.Close()
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Same as the BHouse dataset method but against OtherDBConnectionString; the return value is
    ''' set before the Try, so a failure discarded by the empty Catch still returns this DataSet.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function ReturnDatasetFromQuery_FromOtherDB(StrQry As String) As System.Data.DataSet
        DS = New DataSet
        ReturnDatasetFromQuery_FromOtherDB = DS
        Try
            SqlDataAdap = New SqlDataAdapter(StrQry, System.Configuration.ConfigurationSettings.AppSettings("OtherDBConnectionString"))
            SqlDataAdap.Fill(DS)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Imports the rows of the CustomerMaster table in one transaction, one
    ''' USP_Customer_AccessImport call per row. Each call carries the given CompanyId and fixed zero
    ''' and 01/01/1900 audit values. ToString turns DBNull cells into empty strings before Trim.
    ''' Returns the total of positive affected-row counts as text after commit, or the SqlException
    ''' message after rollback.
    ''' </summary>
    <WebMethod(Description:="AccesImport")> _
    Public Function Import_Customer_From_Access(ByVal Ds As System.Data.DataSet, ByVal CompanyId As Long) As String
        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim Success As Integer
        Dim Impcnt As Integer = 0

        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction

            For i As Integer = 0 To Ds.Tables("CustomerMaster").Rows.Count - 1
                SqlComm = New SqlCommand
                SqlParam = New SqlParameter
                With SqlComm
                    .Connection = SqlCon
                    .CommandText = "USP_Customer_AccessImport"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                SqlParam = SqlComm.Parameters.AddWithValue("@Customer_Name", Trim(Ds.Tables("CustomerMaster").Rows(i).Item("sCustomerName").ToString))
                ' Substring(2) drops the first two characters of the code, so "CU0042" is sent as
                ' "0042". A code shorter than two characters makes Substring throw
                ' ArgumentOutOfRangeException, which the SqlException Catch does not handle.
                SqlParam = SqlComm.Parameters.AddWithValue("@Customer_Code", Trim(Ds.Tables("CustomerMaster").Rows(i).Item("psCustomerCode").ToString.Substring(2)))
                SqlParam = SqlComm.Parameters.AddWithValue("@Contact_Person", Trim(Ds.Tables("CustomerMaster").Rows(i).Item("scontactperson").ToString))
                SqlParam = SqlComm.Parameters.AddWithValue("@Type", Trim(Ds.Tables("CustomerMaster").Rows(i).Item("SCustype").ToString))
                SqlParam = SqlComm.Parameters.AddWithValue("@Address1", Trim(Ds.Tables("CustomerMaster").Rows(i).Item("sAddress1").ToString))
                SqlParam = SqlComm.Parameters.AddWithValue("@Address2", Trim(Ds.Tables("CustomerMaster").Rows(i).Item("sAddress2").ToString))
                ' sPinCode feeds both @Area_Code here and @Zip_Code on the next line.
                SqlParam = SqlComm.Parameters.AddWithValue("@Area_Code", Trim(Ds.Tables("CustomerMaster").Rows(i).Item("sPinCode").ToString))
                SqlParam = SqlComm.Parameters.AddWithValue("@Zip_Code", Trim(Ds.Tables("CustomerMaster").Rows(i).Item("sPinCode").ToString))
                SqlParam = SqlComm.Parameters.AddWithValue("@City", Trim(Ds.Tables("CustomerMaster").Rows(i).Item("Scity").ToString))
                SqlParam = SqlComm.Parameters.AddWithValue("@State", Trim(Ds.Tables("CustomerMaster").Rows(i).Item("sState").ToString))
                SqlParam = SqlComm.Parameters.AddWithValue("@Country", Trim(Ds.Tables("CustomerMaster").Rows(i).Item("sCountry").ToString))
                SqlParam = SqlComm.Parameters.AddWithValue("@Phone", Trim(Ds.Tables("CustomerMaster").Rows(i).Item("sPhone").ToString))
                SqlParam = SqlComm.Parameters.AddWithValue("@Fax", Trim(Ds.Tables("CustomerMaster").Rows(i).Item("sFax").ToString))
                SqlParam = SqlComm.Parameters.AddWithValue("@EmailId", Trim(Ds.Tables("CustomerMaster").Rows(i).Item("sEmailId").ToString))
                SqlParam = SqlComm.Parameters.AddWithValue("@TIN_No", Trim(Ds.Tables("CustomerMaster").Rows(i).Item("STinNo").ToString))
                SqlParam = SqlComm.Parameters.AddWithValue("@Company_Id", Val(CompanyId))
                SqlParam = SqlComm.Parameters.AddWithValue("@Common", 0)
                SqlParam = SqlComm.Parameters.AddWithValue("@Created_By", 0)
                ' The dates are passed as the string "01/01/1900", so AddWithValue types them
                ' NVarChar and the procedure does any conversion.
                SqlParam = SqlComm.Parameters.AddWithValue("@Created_Date", "01/01/1900")
                SqlParam = SqlComm.Parameters.AddWithValue("@Modify_By", 0)
                SqlParam = SqlComm.Parameters.AddWithValue("@Modify_Date", "01/01/1900")
                Success = 0

                ' ExecuteNonQuery returns the rows affected, or -1 when the procedure reports no
                ' count. Only positive values are added, so counts of 1, 1 and -1 give 2.
                Success = SqlComm.ExecuteNonQuery()
                If Val(Success) > 0 Then
                    Impcnt = Impcnt + Val(Success)
                End If
            Next
            sqlTran.Commit()
            ' Set after Commit, so a failed commit returns the SQL message instead of a count.
            Import_Customer_From_Access = Impcnt.ToString
        Catch sqlExc As SqlException
            sqlTran.Rollback()
            Return sqlExc.Message
        Finally
            SqlParam = Nothing
            SqlComm = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Imports the CategoryMaster rows the same way as the customer import, one
    ''' USP_Category_AccessImport call per row in a single transaction. Returns the summed positive
    ''' affected-row counts as text, or the SqlException message after rollback.
    ''' </summary>
    <WebMethod(Description:="AccesImport")> _
    Public Function Import_Category_From_Access(ByVal Ds As System.Data.DataSet) As String
        Dim SqlComm As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim Success As Integer
        Dim Impcnt As Integer = 0
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            For i As Integer = 0 To Ds.Tables("CategoryMaster").Rows.Count - 1
                SqlComm = New SqlCommand
                SqlParam = New SqlParameter
                With SqlComm
                    .Connection = SqlCon
                    .CommandText = "USP_Category_AccessImport"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                SqlParam = SqlComm.Parameters.AddWithValue("@Category_Description", Trim(Ds.Tables("CategoryMaster").Rows(i).Item("sDescription").ToString))
                ' The stored code loses its first two characters, while @AccessCode below keeps
                ' the full value untrimmed: "CT015" is sent as Category_Code "015" and AccessCode
                ' "CT015". A code under two characters makes Substring throw.
                SqlParam = SqlComm.Parameters.AddWithValue("@Category_Code", Trim(Ds.Tables("CategoryMaster").Rows(i).Item("psCategoryCode").ToString.Substring(2)))
                SqlParam = SqlComm.Parameters.AddWithValue("@Created_By", 0)
                SqlParam = SqlComm.Parameters.AddWithValue("@Created_Date", "01/01/1900")
                SqlParam = SqlComm.Parameters.AddWithValue("@Modify_By", 0)
                SqlParam = SqlComm.Parameters.AddWithValue("@Modify_Date", "01/01/1900")
                SqlParam = SqlComm.Parameters.AddWithValue("@AccessCode", Ds.Tables("CategoryMaster").Rows(i).Item("psCategoryCode").ToString)
                Success = 0

                Success = SqlComm.ExecuteNonQuery()
                If Val(Success) > 0 Then
                    Impcnt = Impcnt + Val(Success)
                End If
            Next
            sqlTran.Commit()
            Import_Category_From_Access = Impcnt.ToString
        Catch sqlExc As SqlException
            sqlTran.Rollback()
            Return sqlExc.Message
        Finally
            SqlParam = Nothing
            SqlComm = Nothing
            sqlTran = Nothing
            DisposeConnect()
        End Try
    End Function
End Class
