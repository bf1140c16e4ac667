Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Web

Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "M_CountryMaster "

    ''' <summary>
    ''' Converts the posted XML to a DataSet and sends the first row of tblCountryMst to the
    ''' rCountrySave procedure inside a transaction on the shared connection. If the converted
    ''' DataSet has no tables, a transaction is still begun and committed, but no command runs. A
    ''' SqlException is rolled back and its message is returned. Other exception types are not
    ''' caught here, so they leave the method once the Finally clause has run.
    ''' </summary>
    <WebMethod(Description:="Country Master Save")>
    Public Function rCountrySave(ByVal xmlDoc As XmlDocument) As String
        Dim DS As New DataSet
        ' cnvtToDs runs before the Try, so if the XML cannot be converted the method exits before
        ' any connection is opened.
        DS = cnvtToDs(xmlDoc)
        Dim SqlCmd As SqlCommand
        Dim SqlParam As New SqlParameter
        Try
            MakeConnect()
            ' BeginTransaction needs the connection that MakeConnect just opened. The transaction
            ' is stored in the shared sqlTran field, which the Catch and Finally clauses also
            ' read.
            sqlTran = SqlCon.BeginTransaction
            If DS.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                SqlParam = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "rCountrySave"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                ' Only row 0 is read, so any further rows in tblCountryMst are ignored.
                With DS.Tables("tblCountryMst").Rows(0)
                    ' Trim turns each cell into a string and strips the spaces around it before it
                    ' becomes the parameter value. For example, "  abc " is sent as "abc".
                    SqlParam = SqlCmd.Parameters.Add("@Country", Trim(.Item("Country")))
                    ' Val reads only the leading numeric characters of the cell and returns a
                    ' Double. For example, "12" gives 12, "12x" gives 12 and an empty string gives
                    ' 0. The parameter's type is inferred from that Double.
                    SqlParam = SqlCmd.Parameters.Add("@CountryId", Val(.Item("CountryId")))
                    SqlParam = SqlCmd.Parameters.Add("@Curr", Trim(.Item("Curr")))
                    SqlParam = SqlCmd.Parameters.Add("@Symbol", Trim(.Item("Symbol")))
                    SqlParam = SqlCmd.Parameters.Add("@Exchange", Trim(.Item("Exchange")))
                    SqlParam = SqlCmd.Parameters.Add("@IntegerPart", Trim(.Item("IntegerPart")))
                    SqlParam = SqlCmd.Parameters.Add("@RealPart", Trim(.Item("RealPart")))
                    ' OpType is passed to the procedure unchanged. This method does not branch on
                    ' it.
                    SqlParam = SqlCmd.Parameters.Add("@OpType", Trim(.Item("OpType")))
                    SqlCmd.ExecuteNonQuery()
                End With
            End If
            ' Commit is reached only when no SqlException was raised, so the procedure's changes
            ' are kept or dropped together.
            sqlTran.Commit()
        Catch SqlExp As SqlException
            ' The null check covers a SqlException raised before BeginTransaction had assigned
            ' sqlTran.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            ' Finally still runs after this Return. It clears sqlTran and calls DisposeConnect, so
            ' a finished transaction is not left in the shared field for the next call.
            Return SqlExp.Message
        Finally : SqlParam = Nothing : sqlTran = Nothing : SqlParam = Nothing : DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a country by id through the rCountryDelete procedure in its own transaction. If the
    ''' procedure raises a SqlException, the error message is returned instead.
    ''' </summary>
    <WebMethod(Description:="Country Master Delete")> _
    Public Function rCountryDelete(ByVal intCountryId As Integer) As String
        Dim SqlCmd As SqlCommand
        Dim SqlParam As New SqlParameter
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction()
            SqlCmd = New SqlCommand
            SqlParam = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "rCountryDelete"
                .CommandType = CommandType.StoredProcedure
                .Transaction = sqlTran
            End With
            ' Val of an Integer yields a Double with the same value. For example, 7 is sent as
            ' 7.0.
            SqlParam = SqlCmd.Parameters.Add("@CountryId", Val(intCountryId))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            ' The procedure runs directly through ExecuteNonQuery on SqlCmd, inside sqlTran.
            SqlCmd.ExecuteNonQuery()
            sqlTran.Commit()
        Catch SqlExp As SqlException
            ' Rollback undoes whatever the procedure changed before it raised the SqlException.
            sqlTran.Rollback()
            Return SqlExp.Message
        Finally : SqlParam = Nothing : sqlTran = Nothing : SqlParam = Nothing : DisposeConnect()
        End Try
    End Function

#End Region

#Region "User"
    ''' <summary>
    ''' Saves one user row through USP_USER_SAVE and returns the user's id as text. For OpType "New"
    ''' it returns the id the procedure writes back; for any other OpType it returns the posted
    ''' User_Id. On a SqlException the same String carries the error message instead of an id.
    ''' </summary>
    <WebMethod(Description:="User Save")> _
    Public Function UserSave(ByVal xmlDoc As XmlDocument) As String
        ' l_Trans keeps its default of 0 when the DataSet has no tables, so that case returns "0".
        Dim l_Trans As Long
        Dim SqlCmd As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim DS As New DataSet
        DS = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If DS.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                SqlParam = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "USP_USER_SAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With DS.Tables("TBS_USER_MST").Rows(0)
                    SqlParam = SqlCmd.Parameters.Add("@User_Code", Trim(.Item("User_Code")))
                    SqlParam = SqlCmd.Parameters.Add("@User_Name", Trim(.Item("User_Name")))
                    SqlParam = SqlCmd.Parameters.Add("@Password", Trim(.Item("Password")))
                    SqlParam = SqlCmd.Parameters.Add("@Department", Trim(.Item("Department")))
                    SqlParam = SqlCmd.Parameters.Add("@Designation", Trim(.Item("Designation")))
                    SqlParam = SqlCmd.Parameters.Add("@EmailId", Trim(.Item("EmailId")))
                    SqlParam = SqlCmd.Parameters.Add("@User_Active", Trim(.Item("User_Active")))
                    ' Created_By and Modify_By go through Val and are sent as numbers. The date
                    ' fields go through Trim and are sent as text.
                    SqlParam = SqlCmd.Parameters.Add("@Created_By", Val(.Item("Created_By")))
                    SqlParam = SqlCmd.Parameters.Add("@Created_Date", Trim(.Item("Created_Date")))
                    SqlParam = SqlCmd.Parameters.Add("@Modify_By", Val(.Item("Modify_By")))
                    SqlParam = SqlCmd.Parameters.Add("@Modify_Date", Trim(.Item("Modify_Date")))
                    SqlParam = SqlCmd.Parameters.Add("@Special_User", Trim(.Item("Special_User")))
                    SqlParam = SqlCmd.Parameters.Add("@SalesMan", Trim(.Item("SalesMan")))
                    SqlParam = SqlCmd.Parameters.Add("@Customer_Log", Trim(.Item("Customer_Log")))
                    SqlParam = SqlCmd.Parameters.Add("@Branch_Log", Trim(.Item("Branch_Log")))
                    SqlParam = SqlCmd.Parameters.Add("@Optype", Trim(.Item("OpType")))
                    SqlParam = SqlCmd.Parameters.Add("@AdminUser", Trim(.Item("AdminUser")))
                    SqlParam = SqlCmd.Parameters.Add("@Auth_User", Trim(.Item("Auth_User")))
                    SqlParam = SqlCmd.Parameters.Add("@Trans_Alert_Reqd", Trim(.Item("Trans_Alert_Reqd")))
                    SqlParam = SqlCmd.Parameters.Add("@SalesInvAlert", Trim(.Item("SalesInvAlert")))
                    SqlParam = SqlCmd.Parameters.Add("@PhoneNo", Trim(.Item("PhoneNo")))
                    SqlParam = SqlCmd.Parameters.Add("@MobileNo", Trim(.Item("MobileNo")))
                    SqlParam = SqlCmd.Parameters.Add("@New_Password", Trim(.Item("New_Password")))
                    SqlParam = SqlCmd.Parameters.Add("@PaymentFollowUpAlert", Trim(.Item("PaymentFollowUpAlert")))
                    SqlParam = SqlCmd.Parameters.Add("@Credit_Access", Trim(.Item("Credit_Access")))
                    SqlParam = SqlCmd.Parameters.Add("@Credit_Password", Trim(.Item("Credit_Password")))
                    ' @User_Id is added last, so SqlParam ends up referring to it. The next two
                    ' lines make that one parameter InputOutput and Int32, so the procedure can
                    ' write an id back into it.
                    SqlParam = SqlCmd.Parameters.Add("@User_Id", Val(.Item("User_Id")))
                    SqlParam.Direction = ParameterDirection.InputOutput
                    SqlParam.DbType = DbType.Int32
                    SqlCmd.ExecuteNonQuery()
                    ' Example: OpType "New" with a posted User_Id of 0 returns the value the
                    ' procedure stored in @User_Id, say 58. Any other OpType with User_Id 58
                    ' returns 58 without reading the output value.
                    If Trim(.Item("OpType")) = "New" Then
                        l_Trans = SqlParam.Value
                    Else
                        l_Trans = Val(.Item("User_Id"))
                    End If
                End With
            End If
            sqlTran.Commit()
            ' The Long is converted to the String return type, so 58 becomes "58".
            Return l_Trans
        Catch SqlExp As SqlException
            ' Rollback discards the save only when sqlTran was set before the SqlException
            ' occurred.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            Return SqlExp.Message
        Finally : SqlParam = Nothing : sqlTran = Nothing : SqlCmd = Nothing : DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Runs bUserDet for one user id and fills the shared DS field with every result set the
    ''' procedure returns. GetXMLDoc then turns that DataSet into the XML response. No transaction
    ''' is used because the method only reads data.
    ''' </summary>
    <WebMethod(Description:="User Details To Get")> _
    Public Function UserRet(ByVal lngUserid As Integer) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlParam As New SqlParameter
        ' DS is not declared here, so this replaces the class-level field on each call.
        DS = New DataSet()
        ' MakeConnect sits outside the Try, so a connection failure propagates without the Catch
        ' calling DisposeConnect.
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlParam = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "bUserDet"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlCmd.Parameters.Add("@Userid", Val(lngUserid))
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            ' The connection is closed as soon as Fill returns, so the XML conversion runs without
            ' holding it.
            DisposeConnect()
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            UserRet = xmlDoc
        Catch ex As Exception
            DisposeConnect()
            ' The Catch only releases the connection. Throw then rethrows the original exception,
            ' with its stack trace, to the web method caller.
            Throw
        End Try
    End Function
#End Region

#Region "M_CustomerUserMst"

    ''' <summary>
    ''' Saves one customer user row through USP_CUSTOMER_USER_SAVE and returns either the user's id
    ''' or the SqlException message. It follows the same flow as UserSave, but the column set adds
    ''' mail server, approval and head-office fields.
    ''' </summary>
    <WebMethod(Description:="Customer User Save")> _
    Public Function CustomerUserSave(ByVal xmlDoc As XmlDocument) As String
        ' l_Trans stays 0 when the DataSet has no tables, so the result is then "0".
        Dim l_Trans As Long
        Dim SqlCmd As SqlCommand
        Dim SqlParam As New SqlParameter
        Dim DS As New DataSet
        DS = cnvtToDs(xmlDoc)
        Try
            MakeConnect()
            sqlTran = SqlCon.BeginTransaction
            If DS.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                SqlParam = New SqlParameter
                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "USP_CUSTOMER_USER_SAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With
                With DS.Tables("TBS_CUSTOMER_USER_MST").Rows(0)
                    SqlParam = SqlCmd.Parameters.Add("@User_Code", Trim(.Item("User_Code")))
                    SqlParam = SqlCmd.Parameters.Add("@User_Name", Trim(.Item("User_Name")))
                    SqlParam = SqlCmd.Parameters.Add("@Password", Trim(.Item("Password")))
                    SqlParam = SqlCmd.Parameters.Add("@Department", Trim(.Item("Department")))
                    SqlParam = SqlCmd.Parameters.Add("@Designation", Trim(.Item("Designation")))
                    SqlParam = SqlCmd.Parameters.Add("@EmailId", Trim(.Item("EmailId")))
                    SqlParam = SqlCmd.Parameters.Add("@User_Active", Trim(.Item("User_Active")))
                    SqlParam = SqlCmd.Parameters.Add("@Created_By", Val(.Item("Created_By")))
                    SqlParam = SqlCmd.Parameters.Add("@Created_Date", Trim(.Item("Created_Date")))
                    SqlParam = SqlCmd.Parameters.Add("@Modify_By", Val(.Item("Modify_By")))
                    SqlParam = SqlCmd.Parameters.Add("@Modify_Date", Trim(.Item("Modify_Date")))
                    SqlParam = SqlCmd.Parameters.Add("@Special_User", Trim(.Item("Special_User")))
                    SqlParam = SqlCmd.Parameters.Add("@ApprovalReq", Trim(.Item("ApprovalReq")))
                    ' Here Customer_Log and Branch_Log go through Val, so they are sent as
                    ' numbers. Non-numeric text becomes 0.
                    SqlParam = SqlCmd.Parameters.Add("@Customer_Log", Val(.Item("Customer_Log")))
                    SqlParam = SqlCmd.Parameters.Add("@Branch_Log", Val(.Item("Branch_Log")))
                    SqlParam = SqlCmd.Parameters.Add("@Optype", Trim(.Item("OpType")))
                    SqlParam = SqlCmd.Parameters.Add("@AdminUser", Trim(.Item("AdminUser")))
                    SqlParam = SqlCmd.Parameters.Add("@Auth_User", Trim(.Item("Auth_User")))
                    SqlParam = SqlCmd.Parameters.Add("@Trans_Alert_Reqd", Trim(.Item("Trans_Alert_Reqd")))
                    SqlParam = SqlCmd.Parameters.Add("@SalesInvAlert", Trim(.Item("SalesInvAlert")))
                    SqlParam = SqlCmd.Parameters.Add("@PhoneNo", Trim(.Item("PhoneNo")))
                    SqlParam = SqlCmd.Parameters.Add("@MobileNo", Trim(.Item("MobileNo")))
                    SqlParam = SqlCmd.Parameters.Add("@mailpassword", Trim(.Item("mailpassword")))
                    SqlParam = SqlCmd.Parameters.Add("@SMTPServer", Trim(.Item("SMTPServer")))
                    SqlParam = SqlCmd.Parameters.Add("@SMTPPort", Trim(.Item("SMTPPort")))
                    ' SSLRequired also goes through Val. For example, "1" is sent as 1, while a
                    ' non-numeric cell such as "True" is sent as 0.
                    SqlParam = SqlCmd.Parameters.Add("@SSLRequired", Val(.Item("SSLRequired")))
                    SqlParam = SqlCmd.Parameters.Add("@CustomerHo_Name", Trim(.Item("CustomerHo_Name")))
                    SqlParam = SqlCmd.Parameters.Add("@CustomerHo_Id", Val(.Item("CustomerHo_Id")))
                    SqlParam = SqlCmd.Parameters.Add("@Approval2", Trim(.Item("Approval2")))
                    SqlParam = SqlCmd.Parameters.Add("@Approval3", Trim(.Item("Approval3")))
                    SqlParam = SqlCmd.Parameters.Add("@Indend", Trim(.Item("Indend")))
                    SqlParam = SqlCmd.Parameters.Add("@ccmailid", Trim(.Item("ccmailid")))
                    ' Because @User_Id is the last parameter added, SqlParam refers to it. Making
                    ' it InputOutput Int32 lets the procedure return a new id for OpType "New".
                    SqlParam = SqlCmd.Parameters.Add("@User_Id", Val(.Item("User_Id")))
                    SqlParam.Direction = ParameterDirection.InputOutput
                    SqlParam.DbType = DbType.Int32
                    SqlCmd.ExecuteNonQuery()
                    ' For "New", the value written back into @User_Id is returned. Otherwise the
                    ' posted User_Id is returned.
                    If Trim(.Item("OpType")) = "New" Then
                        l_Trans = SqlParam.Value
                    Else
                        l_Trans = Val(.Item("User_Id"))
                    End If
                End With
            End If
            sqlTran.Commit()
            Return l_Trans
        Catch SqlExp As SqlException
            ' Rollback discards the customer user save when the procedure raises a SqlException.
            sqlTran.Rollback()
            Return SqlExp.Message
        Finally : SqlParam = Nothing : sqlTran = Nothing : SqlCmd = Nothing : DisposeConnect()
        End Try
    End Function

    ''' <summary>
    ''' Reads through the same bUserDet procedure and the shared DS field as UserRet. The same id
    ''' therefore yields the same XML from both methods.
    ''' </summary>
    <WebMethod(Description:="User Details To Get")> _
    Public Function CustUserRet(ByVal lngUserid As Integer) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim SqlParam As New SqlParameter
        DS = New DataSet()
        MakeConnect()
        Try
            SqlCmd = New SqlCommand
            SqlParam = New SqlParameter
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "bUserDet"
                .CommandType = CommandType.StoredProcedure
            End With
            SqlParam = SqlCmd.Parameters.Add("@Userid", Val(lngUserid))
            ' Fill opens no transaction; the procedure's result sets land in DS as separate
            ' tables.
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Dim xmlDoc As New XmlDocument
            xmlDoc = GetXMLDoc(DS)
            CustUserRet = xmlDoc
        Catch ex As Exception
            DisposeConnect()
            Throw
        End Try
    End Function

#End Region

End Class
