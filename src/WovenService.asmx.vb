Imports CALLAVEL.TARGET.BS.BC
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System
Imports System.Data
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Xml
Imports targetjs.TARGET.BS.Common.Models
Imports System.Net.Mail
Imports System.IO

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<System.ComponentModel.ToolboxItem(False)> _
Partial Public Class WovenService
    Inherits System.Web.Services.WebService

#Region "Declarations"
    ''' <summary>
    ''' The methods below declare their own local SqlCmd, which hides this field, so none of them
    ''' reads or writes it.
    ''' </summary>
    Public SqlCmd As SqlCommand
    Public Storagelocation As String = "/TransientStorage/"
    Public StorageLogolocation As String = "~/TransientStorage/logo.jpg"
    Public Constr As String = ""

    ''' <summary>
    ''' Opens a connection from the ConnectionString app setting into the class-level SqlCon and
    ''' copies the same string into Constr. Each web method below calls this before building its
    ''' command and pairs it with DisposeConnect. A bad setting or an unreachable server throws from
    ''' Open(); in the methods that call this outside their Try, that error goes straight to the
    ''' caller.
    ''' </summary>
    Sub MakeConnect()
        SqlCon = New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("ConnectionString"))
        Constr = System.Configuration.ConfigurationSettings.AppSettings("ConnectionString")
        SqlCon.Open()
    End Sub
    ''' <summary>
    ''' Closes SqlCon and sets it to Nothing. The empty Catch lets this run twice in a row: on the
    ''' second call SqlCon is Nothing, so the NullReferenceException from Close is swallowed.
    ''' ExecuteQuery and ExecuteQuery_DS rely on this, because they call it once in their Catch and
    ''' again after the Try.
    ''' </summary>
    Sub DisposeConnect()
        Try
            SqlCon.Close()
            SqlCon = Nothing
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Back up code"
    <WebMethod()> _
    Public Function DB_BackUp() As String
        Dim mysqlCmd As New SqlCommand, Str As String, Default_Path As String
        Default_Path = ""
        MakeConnect()
        Try
            Default_Path = System.Configuration.ConfigurationSettings.AppSettings("Default_DB_Packup_Path")
            ' Builds a T-SQL BACKUP DATABASE statement for the current database. The file goes in
            ' the folder named by the Default_DB_Packup_Path setting. VB does not escape
            ' backslashes, so "\\" puts two backslash characters into the path. Hour and minute
            ' are not zero-padded: at 9:07 the name ends in "_97.bak", day-month-year coming first
            ' as ddMMyyyy.
            Str = " Backup Database " & SqlCon.Database & " To Disk = '" & Default_Path & "\\TARGET" & Date.Now.Date.ToString("ddMMyyyy") & "_" & Date.Now.Hour.ToString & Date.Now.Minute.ToString & ".bak'"
            With mysqlCmd
                .Connection = SqlCon
                .CommandText = Str
                .CommandType = CommandType.Text
                ' The timeout is 300 seconds because a backup can run far longer than the default
                ' command timeout.
                .CommandTimeout = 300
            End With
            mysqlCmd.ExecuteNonQuery()
        Catch ex As Exception
            ' The failure text shows the server's DataSource and the configured folder so the
            ' operator can check the path. The exception detail itself is dropped.
            Dim FailMessage As String = "Back Up Process Failed, Please Check Configured Backup File Path :  " & SqlCon.DataSource.ToString & "\\" & Default_Path
            DisposeConnect()
            Return FailMessage
        End Try
        DisposeConnect()
        ' The success message rebuilds the name from a fresh clock reading rather than reusing
        ' Str.
        Return " Back Up Completed Sucessfully  (Path:-  " & Default_Path & "\\TARGET" & Date.Now.Date.ToString("ddMMyyyy") & "_" & Date.Now.Hour.ToString & Date.Now.Minute.ToString
    End Function
#End Region

#Region "Find MAC Address"
    <WebMethod(description:="MAC Address")> _
    Public Function FindMACAddress()
        Dim nics As System.Net.NetworkInformation.NetworkInterface()
        Dim nic As System.Net.NetworkInformation.NetworkInterface
        Dim MACAddress As String
        Try
            nics = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            MACAddress = String.Empty
            ' Returns the first Ethernet adapter whose hardware address, as uppercase hex with no
            ' separators, is non-empty and is not the one excluded value. Exit For stops at the
            ' first match, so the order that GetAllNetworkInterfaces returns decides which adapter
            ' wins.
            For Each nic In nics
                Select Case nic.NetworkInterfaceType
                    Case System.Net.NetworkInformation.NetworkInterfaceType.Ethernet

                        If (nic.GetPhysicalAddress().ToString() <> String.Empty) And (nic.GetPhysicalAddress().ToString() <> "00000000000000E0") Then
                            MACAddress = nic.GetPhysicalAddress().ToString()
                            Exit For

                        End If

                    ' PPP, loopback and tunnel adapters fall into an empty case, so they are
                    ' skipped just like every other non-Ethernet type.
                    Case System.Net.NetworkInformation.NetworkInterfaceType.Ppp, _
                    System.Net.NetworkInformation.NetworkInterfaceType.Loopback, _
                     System.Net.NetworkInformation.NetworkInterfaceType.Tunnel

                End Select
            Next
            ' Gives an empty string when no adapter qualifies or when enumeration throws.
            Return MACAddress
        Catch ex As Exception
            Return String.Empty
        End Try

    End Function
#End Region

#Region "Execute Procedure with Parameter"
    <WebMethod()> _
    Function EcecuteProcedure(ByVal ProcedureName As String, ByRef Parameters As SqlParameter()) As String
        Dim SqlCmd As New SqlCommand
        Try
            MakeConnect()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = ProcedureName
                .CommandType = CommandType.StoredProcedure
            End With
            ' The caller's own SqlParameter objects are attached to the new command. An
            ' SqlParameter can belong to only one collection, so passing the same objects to a
            ' second call on the same instances raises an error.
            If Not (Parameters Is Nothing) Then
                Dim sParam As SqlParameter
                For Each sParam In Parameters
                    SqlCmd.Parameters.Add(sParam)
                Next
            End If
            SqlCmd.Connection = SqlCon
            SqlCmd.ExecuteNonQuery()

        Catch ex As Exception
            DisposeConnect()
            ' Parameters is ByRef, so this clears the caller's array reference on both paths. The
            ' result is "" on success or the raw exception message on failure.
            Parameters = Nothing
            Return (ex.Message)
        End Try
        DisposeConnect()
        Parameters = Nothing
        Return ""
    End Function
#End Region

#Region "Get Updated Exe Date REMARKS"
    <WebMethod(description:="Get Updated Exe Date")>
    Public Function GetUpdatedExeDate()
        Dim ExeDate As Date
        Try
            ' Reads the last-write time of the update executable under the service's TargetUpdate
            ' folder. The function has no declared type, so it returns either a Date or the
            ' exception message as Object.
            ExeDate = FileDateTime(Server.MapPath("TargetUpdate/TARGET.exe"))
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ExeDate
    End Function


#End Region

#Region "Execute Procedure with Parameter Values"
    <WebMethod()> _
    Function ExecuteProcedure(ByVal ProcedureName As String, ByRef Parameters As SqlParameter()) As String
        Dim SqlCmd As New SqlCommand
        Try
            MakeConnect()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = ProcedureName
                .CommandType = CommandType.StoredProcedure
            End With
            If Not (Parameters Is Nothing) Then
                Dim sParam As SqlParameter
                For Each sParam In Parameters
                    ' AddWithValue builds new parameters from each name, value and direction, so
                    ' the caller's objects are never attached to this command. This avoids the
                    ' single-collection rule that EcecuteProcedure hits.
                    SqlCmd.Parameters.AddWithValue(sParam.ParameterName, sParam.Value).Direction = sParam.Direction
                Next
            End If
            SqlCmd.Connection = SqlCon
            SqlCmd.ExecuteNonQuery()

        Catch ex As Exception
            DisposeConnect()
            Parameters = Nothing
            Return "Error: " & ex.Message
        End Try
        DisposeConnect()
        ' After the call, the first parameter's value comes back as text, typically an output
        ' parameter placed first. A DBNull value gives "". With no parameters the function result
        ' is never set, so the caller gets Nothing. Errors come back prefixed "Error: " so callers
        ' can tell them apart from a value.
        If SqlCmd.Parameters.Count > 0 Then ExecuteProcedure = SqlCmd.Parameters(0).Value.ToString
        Parameters = Nothing
    End Function
#End Region

#Region "Save Delete History"
    <WebMethod()> _
    Function SaveDeleteHistory(ByVal DOc As String, ByVal TranNo As Long) As String
        Dim SqlCmd As New SqlCommand
        Dim param As New SqlParameter
        Try
            MakeConnect()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = "MsaveDelhistory"
                .CommandType = CommandType.StoredProcedure
            End With
            ' HeaderDoc is passed as a plain input. TranNO is re-typed as an Int InputOutput
            ' parameter, so the procedure can overwrite it.
            param = SqlCmd.Parameters.Add("@HeaderDoc", DOc)
            param = SqlCmd.Parameters.Add("@TranNO", TranNo)
            param.Direction = ParameterDirection.InputOutput
            param.SqlDbType = SqlDbType.Int
            SqlCmd.ExecuteNonQuery()

        Catch ex As Exception
            DisposeConnect()
            Return "Error: " & ex.Message
        End Try

        DisposeConnect()
        ' Returns whatever the procedure left in @TranNO, converted to String, or the incoming
        ' TranNo if the procedure did not assign it.
        Return (param.Value)
    End Function
#End Region

#Region "Contract_details Save"
    <WebMethod(Description:="Contract_details Save")> _
    Public Function customerContractdetailsave(ByVal xmlDoc As XmlDocument) As String
        Dim SqlCmd As SqlCommand
        Dim param As New SqlParameter
        Dim ContractDs As New DataSet, ContractId As Long
        ' The XML payload becomes a DataSet before the connection opens, so a malformed document
        ' fails outside the Try and no transaction is started.
        ContractDs = cnvtToDs(xmlDoc)
        Try

            MakeConnect()
            ' The single procedure call runs inside a transaction, so a SqlException can roll it
            ' back. The Finally block closes the connection on every path, including after the
            ' Return statements.
            sqlTran = SqlCon.BeginTransaction

            If ContractDs.Tables.Count <> 0 Then
                SqlCmd = New SqlCommand
                param = New SqlParameter()

                With SqlCmd
                    .Connection = SqlCon
                    .CommandText = "USP_customer_Contract_details_SAVE"
                    .CommandType = CommandType.StoredProcedure
                    .Transaction = sqlTran
                End With

                ' Only row 0 of TBS_CUSTOMER_CONTRACT_DETAILS is used. Val turns numeric text into
                ' a number and yields 0 for empty or non-numeric text ("12abc" gives 12). The
                ' other columns are trimmed and sent as text.
                With ContractDs.Tables("TBS_CUSTOMER_CONTRACT_DETAILS").Rows(0)
                    param = SqlCmd.Parameters.Add("@Contract_date", Trim(.Item("Contract_date")))
                    param = SqlCmd.Parameters.Add("@Customer_id", Val(.Item("Customer_id")))
                    param = SqlCmd.Parameters.Add("@Contract_No", Val(.Item("Contract_No")))
                    param = SqlCmd.Parameters.Add("@Contract_Detail_No", Trim(.Item("Contract_Detail_No")))
                    param = SqlCmd.Parameters.Add("@Contract_from_date", Trim(.Item("Contract_from_date")))
                    param = SqlCmd.Parameters.Add("@Contract_To_date", Trim(.Item("Contract_To_date")))
                    param = SqlCmd.Parameters.Add("@Contract_Value", Val(.Item("Contract_Value")))
                    param = SqlCmd.Parameters.Add("@Created_By", Val(.Item("created_by")))
                    param = SqlCmd.Parameters.Add("@create_date", Trim(.Item("create_date")))
                    param = SqlCmd.Parameters.Add("@Active", Trim(.Item("Active")))
                    param = SqlCmd.Parameters.Add("@company_id", Val(.Item("company_id")))
                    param = SqlCmd.Parameters.Add("@Optype", Trim(.Item("OpType")))
                    param = SqlCmd.Parameters.Add("@contract_ID", Val(.Item("contract_ID")))
                    ' Only contract_ID is InputOutput. Every other parameter stays input-only.
                    param.Direction = ParameterDirection.InputOutput
                    param.DbType = DbType.Int32

                    SqlCmd.ExecuteNonQuery()
                    ' For OpType "New", the id comes from the procedure's output. For any other
                    ' OpType, the id the client sent is echoed back. If the DataSet has no tables,
                    ' an empty transaction commits and 0 is returned.
                    If Trim(.Item("OpType")) = "New" Then
                        ContractId = param.Value
                    Else
                        ContractId = (Val(.Item("contract_ID")))
                    End If
                End With

            End If

            sqlTran.Commit()
            Return ContractId

        Catch ex As SqlException
            sqlTran.Rollback()
            Return ex.Message
        Finally
            param = Nothing
            sqlTran = Nothing
            SqlCmd = Nothing
            DisposeConnect()
        End Try

    End Function
#End Region

#Region "Execute Query with Parameter"
    <WebMethod()> _
    Function EcecuteQuery(ByVal Query As String, ByRef Parameters As SqlParameter()) As String
        Dim SqlCmd As New SqlCommand

        Try
            MakeConnect()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = Query
                .CommandType = CommandType.Text
            End With
            ' This follows EcecuteProcedure except the text is run as ad-hoc SQL. The caller's
            ' parameter objects are attached directly, and the same "" or message result contract
            ' applies.
            If Not (Parameters Is Nothing) Then
                Dim sParam As SqlParameter
                For Each sParam In Parameters
                    SqlCmd.Parameters.Add(sParam)
                Next
            End If
            SqlCmd.Connection = SqlCon
            SqlCmd.ExecuteNonQuery()


        Catch ex As Exception
            DisposeConnect()
            Parameters = Nothing
            Return (ex.Message)
        End Try
        DisposeConnect()
        Parameters = Nothing
        Return ""
    End Function
#End Region

#Region "Execute Non Query"
    <WebMethod()> _
    Function ExecuteNonQuery(ByVal Query As String) As String
        Dim SqlCmd As New SqlCommand
        Dim result As String = ""
        Try
            MakeConnect()
            With SqlCmd
                .Connection = SqlCon
                .CommandText = Query
                .CommandType = CommandType.Text
            End With
            SqlCmd.Connection = SqlCon
            ' ExecuteNonQuery returns the affected row count, stored as text. An UPDATE touching 3
            ' rows gives "3"; statements that report no count give "-1".
            result = SqlCmd.ExecuteNonQuery()


        Catch ex As Exception
            DisposeConnect()
            Return (ex.Message)
        End Try
        DisposeConnect()
        Return result
    End Function
#End Region

#Region "Fill a DS From a Query"
    <WebMethod()> _
    Function FillDatasetFromQuery(ByVal Query As String, ByRef Parameters As SqlParameter()) As XmlDocument
        Dim SqlCmd As SqlCommand
        ' The class-level DS and SqlDataAdap are reused. DS is reset to a new DataSet on each
        ' call, so no rows carry over from earlier calls.
        DS = New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand

            With SqlCmd
                .Connection = SqlCon
                .CommandText = Query
                .CommandType = CommandType.Text
            End With
            If Not (Parameters Is Nothing) Then
                Dim sParam As SqlParameter
                For Each sParam In Parameters
                    SqlCmd.Parameters.Add(sParam)
                Next
            End If
            SqlDataAdap = New SqlDataAdapter(SqlCmd)
            ' Fill leaves an already-open connection open, so DisposeConnect must follow here
            ' rather than rely on the adapter.
            SqlDataAdap.Fill(DS)
            DisposeConnect()
            Parameters = Nothing
            Return GetXMLDoc(DS)
        Catch ex As Exception
            DisposeConnect()

            ' On failure the caller still receives XML, shaped as one table named Error with a
            ' single Message column. Clients must check for that table instead of catching a SOAP
            ' fault.
            Dim Dt As New DataTable("Error")
            Try
                Dt.Columns.Add("Message", System.Type.GetType("System.String"))
                Dim Drow As DataRow = Dt.NewRow
                Drow("Message") = ex.Message
                Dt.Rows.Add(Drow)
                DS.Tables.Add(Dt)
                Parameters = Nothing
                Return GetXMLDoc(DS)
            Catch ex1 As Exception

            End Try

        End Try
    End Function
#End Region

#Region "Fill a DS From a Procedure with Parm"
    <WebMethod()> _
    Function ReturnDatasetFromProcedure(ByVal ProcedureName As String, ByRef Parameters As SqlParameter()) As DataSet
        Dim SqlCmd As SqlCommand
        Dim adp As SqlDataAdapter
        Dim ResultDs As New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand

            With SqlCmd
                .Connection = SqlCon
                .CommandText = ProcedureName
                .CommandType = CommandType.StoredProcedure
            End With
            If Not (Parameters Is Nothing) Then
                Dim sParam As SqlParameter
                For Each sParam In Parameters
                    ' Only name and value are copied, so any Direction set by the caller is lost
                    ' and output values never reach the returned DataSet.
                    SqlCmd.Parameters.AddWithValue(sParam.ParameterName, sParam.Value)
                Next
            End If

            ' Each result set from the procedure becomes its own table in ResultDs (Table, Table1,
            ' ...).
            adp = New SqlDataAdapter(SqlCmd)
            adp.Fill(ResultDs)
            DisposeConnect()

            Parameters = Nothing
            Return ResultDs
        Catch ex As Exception
            DisposeConnect()
            Dim Dt As New DataTable("Error")
            Try
                Dt.Columns.Add("Message", System.Type.GetType("System.String"))
                Dim Drow As DataRow = Dt.NewRow
                Drow("Message") = ex.Message
                Dt.Rows.Add(Drow)
                ResultDs.Tables.Add(Dt)
                Parameters = Nothing
                Return ResultDs
            Catch ex1 As Exception

            End Try

        End Try
    End Function
#End Region

#Region "Fill a DS From a Procedure with Parm"
    <WebMethod()> _
    Function FillDatasetFromProcedure(ByVal ProcedureName As String, ByRef Parameters As SqlParameter()) As XmlDocument
        Dim SqlCmd As SqlCommand
        Dim adp As SqlDataAdapter
        Dim ResultDs As New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand

            With SqlCmd
                .Connection = SqlCon
                .CommandText = ProcedureName
                .CommandType = CommandType.StoredProcedure
                ' This variant allows 240 seconds for long-running reports and returns XML instead
                ' of a DataSet.
                .CommandTimeout = 240

            End With
            If Not (Parameters Is Nothing) Then
                Dim sParam As SqlParameter
                For Each sParam In Parameters
                    SqlCmd.Parameters.AddWithValue(sParam.ParameterName, sParam.Value)
                Next
            End If

            adp = New SqlDataAdapter(SqlCmd)
            adp.Fill(ResultDs)
            DisposeConnect()
            Parameters = Nothing
            Return GetXMLDoc(ResultDs)
        Catch ex As Exception
            DisposeConnect()
            Dim Dt As New DataTable("Error")
            Try
                Dt.Columns.Add("Message", System.Type.GetType("System.String"))
                Dim Drow As DataRow = Dt.NewRow
                Drow("Message") = ex.Message
                Dt.Rows.Add(Drow)
                ResultDs.Tables.Add(Dt)
                Parameters = Nothing
                Return GetXMLDoc(ResultDs)
            Catch ex1 As Exception

            End Try

        End Try

    End Function
#End Region

#Region "Fill a DS From a Qury SP"
    <WebMethod()> _
    Function FillDatasetFromProcedure_DS(ByVal ProcedureName As String, ByRef Parameters As SqlParameter()) As DataSet
        Dim SqlCmd As SqlCommand
        Dim adp As SqlDataAdapter
        Dim ResultDs As New DataSet
        MakeConnect()
        Try
            SqlCmd = New SqlCommand

            With SqlCmd
                .Connection = SqlCon
                .CommandText = ProcedureName
                .CommandType = CommandType.StoredProcedure
            End With
            If Not (Parameters Is Nothing) Then
                Dim sParam As SqlParameter
                For Each sParam In Parameters
                    SqlCmd.Parameters.AddWithValue(sParam.ParameterName, sParam.Value)
                Next
            End If

            adp = New SqlDataAdapter(SqlCmd)
            adp.Fill(ResultDs)
            DisposeConnect()
            Parameters = Nothing
            Return ResultDs
        Catch ex As Exception
            DisposeConnect()
            Dim Dt As New DataTable("Error")
            Try
                Dt.Columns.Add("Message", System.Type.GetType("System.String"))
                Dim Drow As DataRow = Dt.NewRow
                Drow("Message") = ex.Message
                Dt.Rows.Add(Drow)
                ResultDs.Tables.Add(Dt)
                Parameters = Nothing
                Return ResultDs
            Catch ex1 As Exception

            End Try

        End Try
        ' This line runs only if building the Error table itself throws and the inner Catch
        ' swallows it. In that case the function then returns Nothing.
        DisposeConnect()
    End Function
#End Region

#Region "Chk Records"
    <WebMethod()> _
    Function ChkRecords(ByVal StrQry As String) As Boolean
        DS = New DataSet
        DS.Clear()
        MakeConnect()
        SqlDataAdap = New SqlDataAdapter(StrQry, SqlCon)
        SqlDataAdap.Fill(DS)
        DisposeConnect()
        ' Returns True when the first result set has any row. The query must return at least one
        ' result set, or Tables(0) throws.
        If DS.Tables(0).Rows.Count <> 0 Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region


#Region "Public File Location MakeDir"
    <WebMethod(description:="makeDir")> _
    Function makeDir()
        Dim path As String = "D:/ProductImages"
        Dim PathNew As String = ""

        PathNew = System.Configuration.ConfigurationSettings.AppSettings("Default_DB_Packup_Path")
        path = PathNew & "Public"

        ' CreateDirectory also creates any missing parent folders. The target is
        ' Server_FilesUpload1 mapped to a physical path by the hosting environment.
        If (System.IO.Directory.Exists(Server_FilesUpload1) = False) Then
            System.IO.Directory.CreateDirectory(System.Web.Hosting.HostingEnvironment.MapPath(Server_FilesUpload1))

        End If

    End Function
#End Region


#Region "Base File Location"
    <WebMethod(description:="GetDir")> _
    Public Function GetDir(ByVal Str As String) As String


        Try

            ' Maps a virtual path such as "~/TransientStorage/" to a physical path. If mapping
            ' throws, the empty Catch leaves the function result as Nothing.
            GetDir = System.Web.Hosting.HostingEnvironment.MapPath(Str)
        Catch
        End Try

    End Function
#End Region

#Region "Other functions for Widows Client"
    <WebMethod()> _
    Function ReturnConString() As String
        Return System.Configuration.ConfigurationSettings.AppSettings("ConnectionString")
    End Function

    <WebMethod()> _
    Function ExecuteQuery(ByVal StrQry As String) As XmlDocument
        DS = New DataSet
        Dim xmldoc As New XmlDocument
        Try
            MakeConnect()
            SqlDataAdap = New SqlDataAdapter(StrQry, SqlCon)
            SqlDataAdap.Fill(DS)
            ' The DataSet is serialized to XML and loaded into xmldoc. If the query fails, xmldoc
            ' stays empty with no root element, and no error text reaches the caller.
            xmldoc.LoadXml(DS.GetXml)
        Catch ex As Exception
            DisposeConnect()
            StrQry = ""
        End Try

        DisposeConnect()
        StrQry = ""
        Return xmldoc

    End Function
    <WebMethod()> _
    Function ExecuteQuery_DS(ByVal StrQry As String) As DataSet
        ' This is the same as ExecuteQuery but returns the DataSet itself. On failure it is
        ' whatever Fill had added before the error, usually no tables.
        DS = New DataSet

        Try
            MakeConnect()
            SqlDataAdap = New SqlDataAdapter(StrQry, SqlCon)
            SqlDataAdap.Fill(DS)

        Catch ex As Exception
            DisposeConnect()
            StrQry = ""
        End Try

        DisposeConnect()
        StrQry = ""
        Return DS

    End Function
#End Region


#Region "Decimal Parameters"
    ''' <summary>
    ''' There is no WebMethod attribute, so only code inside the service can call this.
    ''' ExecuteScalar returns the first column of the first matching row. With no matching row the
    ''' result is Nothing.
    ''' </summary>
    Public Function GET_DecimalParameters(ByVal ParameterName As String) As String
        Dim SqlCmd As New SqlCommand
        MakeConnect()
        With SqlCmd
            .Connection = SqlCon
            .CommandText = "Select Parameter_Value From TBS_PARAMETERS Where Parameter_Name = @Parameter_Name"
            .CommandType = CommandType.Text
        End With
        SqlCmd.Parameters.AddWithValue("@Parameter_Name", ParameterName)
        GET_DecimalParameters = SqlCmd.ExecuteScalar()
        DisposeConnect()
    End Function
#End Region

#Region "Get Xmldoc from Dataset"
    Function GetXMLDoc(ByVal AdoDs As DataSet) As XmlDocument
        Dim ObjxmlDoc As New XmlDocument
        ' GetXml writes the DataSet name as the root element and each row as an element named
        ' after its table. This is how the Error table from the failure paths reaches the client
        ' as XML.
        ObjxmlDoc.LoadXml(AdoDs.GetXml)
        Return ObjxmlDoc
    End Function
#End Region

End Class
