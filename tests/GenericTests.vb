Imports System.Data
Imports System.IO
Imports Xunit

' Generic jobs (A1 to A9) and the city master (B2).
Public Class GenericTests
    ' A SqlParameter as the client's proxy sends it in a Parameters array.
    Private Shared Function Param(name As String, type As String, value As Object, Optional direction As String = "Input") As String
        ' Builds one SqlParameter element by joining strings. The value's string form goes in
        ' unchanged, and its type is named through the xsd prefix, for example Param("@Code",
        ' "int", 5) gives a Value of xsi:type xsd:int holding 5.
        Return "<SqlParameter><ParameterName>" & name & "</ParameterName><Direction>" & direction & "</Direction><Value xsi:type=""xsd:" & type & """>" & value & "</Value></SqlParameter>"
    End Function

    ''' <summary>
    ''' A GUID-based name keeps the rows of each run apart, so the counts below see only the two
    ''' rows inserted here. Each service answers in its own way: the affected row count as text, a
    ''' Boolean for ChkRecords, an empty string for EcecuteQuery (named as the service names it) and
    ''' Table elements for the dataset calls.
    ''' </summary>
    <Fact>
    Public Sub SqlTextRunsAsSentWithItsParametersBound()
        Dim name = "Q" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Assert.Equal("2", Soap.Text("ExecuteNonQuery", "Query", "insert into TBS_CITY_MST (City_Name, City_Code) values ('" & name & "', 1), ('" & name & "', 2)"))
        Assert.True(CBool(Soap.Text("ChkRecords", "StrQry", "select City_Id from TBS_CITY_MST where City_Name = '" & name & "'")))
        Assert.False(CBool(Soap.Text("ChkRecords", "StrQry", "select City_Id from TBS_CITY_MST where City_Name = 'none" & name & "'")))

        Assert.Equal("", Soap.Text("EcecuteQuery", "Query", "update TBS_CITY_MST set City_Code = @Code where City_Name = @Name",
            "Parameters", New Soap.Raw(Param("@Code", "int", 5) & Param("@Name", "string", name))))
        Dim filled = Soap.Call("FillDatasetFromQuery", "Query", "select City_Code from TBS_CITY_MST where City_Name = @Name",
            "Parameters", New Soap.Raw(Param("@Name", "string", name)))
        ' Both inserted rows share the name, so the bound update must have set the code to 5 on
        ' each of them.
        Assert.Equal({"5", "5"}, filled.Descendants("Table").Select(Function(r) Soap.Col(r, "City_Code")))

        Dim ds = Soap.Call("ExecuteQuery_DS", "StrQry", "select City_Code from TBS_CITY_MST where City_Name = '" & name & "'")
        Assert.Equal(2, ds.Descendants("Table").Count())
    End Sub

    ''' <summary>
    ''' The ChkRecords call is handed as a delegate to Soap.ClosesItsConnections, which does the
    ''' checking.
    ''' </summary>
    <Fact>
    Public Sub ChkRecordsClosesItsConnection()
        Soap.ClosesItsConnections(Sub() Soap.Text("ChkRecords", "StrQry", "select 1"))
    End Sub

    <Fact>
    Public Sub ProceduresNamedByTheClientRunWithTheirParameters()
        Dim buyer = "B" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' Creates the buyer straight in the database with a returning clause, so the procedures
        ' below have a known BuyerId to work on.
        Dim id = Soap.Col(Soap.Query("insert into tblBuyerMst (Buyer) values ('" & buyer & "') returning BuyerId").Single(), "BuyerId")
        Dim byId = New Soap.Raw(Param("@BuyerId", "int", id))
        ' All three fill services must pass the same parameter array to rBuyerDet and give back
        ' exactly one Table row holding the buyer.
        For Each fill In {"ReturnDatasetFromProcedure", "FillDatasetFromProcedure", "FillDatasetFromProcedure_DS"}
            Dim rows = Soap.Call(fill, "ProcedureName", "rBuyerDet", "Parameters", byId).Descendants("Table")
            Assert.Equal(buyer, Soap.Col(rows.Single(), "Buyer"))
        Next
        Assert.Equal(id, Soap.Text("ExecuteProcedure", "ProcedureName", "rBuyerMstDelete", "Parameters", byId))
        Assert.Empty(Soap.Query("select * from tblBuyerMst where BuyerId = " & id))
        ' The row is already deleted, so this second delete changes nothing, and EcecuteProcedure
        ' still answers an empty string.
        Assert.Equal("", Soap.Text("EcecuteProcedure", "ProcedureName", "rBuyerMstDelete", "Parameters", byId))

        ' ExecuteProcedure answers the first parameter as the procedure left it, and needs none.
        Dim city = Soap.Text("ExecuteProcedure", "ProcedureName", "USP_CityMst_Save", "Parameters", New Soap.Raw(Param("@City_Id", "int", 0, "InputOutput") &
            Param("@City_Code", "int", 3) & Param("@City_Name", "string", buyer) & Param("@Active", "string", "Y") & Param("@IsSecondary", "string", "N") & Param("@Optype", "string", "New")))
        ' The id that came back must be the new row's City_Id, proving the InputOutput parameter
        ' sent as 0 was returned as the procedure left it.
        Assert.Equal(buyer, Soap.Col(Soap.Row("select City_Name from TBS_CITY_MST where City_Id = " & city), "City_Name"))
        Assert.Null(Soap.Text("ExecuteProcedure", "ProcedureName", "aRepCountryMst"))

        ' An error comes back as the message, or as the fills' Error table.
        Dim wrong = New Soap.Raw(Param("@NoSuch", "int", 1))
        Assert.Contains("NoSuch", Soap.Text("EcecuteProcedure", "ProcedureName", "rBuyerMstDelete", "Parameters", wrong))
        ' For a fill, the error is expected as exactly one Message element rather than as the
        ' answer's text.
        Assert.Contains("NoSuch", Soap.Call("FillDatasetFromProcedure", "ProcedureName", "rBuyerDet", "Parameters", wrong).Descendants("Message").Single().Value)
    End Sub

    ''' <summary>
    ''' Single() requires exactly one company 1 row with value 2 in the seed data. The company 99
    ''' row is inserted first so the delete has something to clear.
    ''' </summary>
    <Fact>
    Public Sub ParametersDeleteClearsOnlyThatCompany()
        Soap.Text("ExecuteNonQuery", "Query", "insert into TBS_PARAMETERS (Company_Id, Parameter_Name, Parameter_Value) values (99, 'Decimal', '3')")
        Assert.Null(Soap.Text("ParametersDelete", "Company_Id", 99))
        Assert.Empty(Soap.Query("select * from TBS_PARAMETERS where Company_Id = 99"))
        Assert.Equal("2", Soap.Col(Soap.Query("select Parameter_Value from TBS_PARAMETERS where Company_Id = 1").Single(), "Parameter_Value"))
    End Sub

    <Fact>
    Public Sub DBBackUpWritesTheFileOrAnswersTheFailure()
        ' The folder is emptied first so that Single() below finds only the backup made by this
        ' call. The file name must be TARGET, eight digits, an underscore, a number and .bak.
        Const folder = "/tmp/target-backup"
        For Each old In Directory.GetFiles(folder)
            File.Delete(old)
        Next
        Assert.StartsWith(" Back Up Completed Sucessfully", Soap.Text("DB_BackUp"))
        Dim backup = Directory.GetFiles(folder).Single()
        Assert.Matches("TARGET\d{8}_\d+\.bak$", backup)
        Assert.Contains("TBS_CITY_MST", File.ReadAllText(backup), StringComparison.OrdinalIgnoreCase)

        ' With the folder moved away the backup cannot be written, and the Finally block moves it
        ' back even if the assertion fails, so later runs find the folder again.
        Directory.Move(folder, folder & ".away")
        Try
            Assert.StartsWith("Back Up Process Failed", Soap.Text("DB_BackUp"))
        Finally
            Directory.Move(folder & ".away", folder)
        End Try
    End Sub

    <Fact>
    Public Sub SaveDeleteHistoryRecordsTheDocument()
        Dim doc = "DOC" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' The parameter name DOc is used as the service spells it. The transaction number is
        ' echoed back and must also be stored against the unique document name.
        Assert.Equal("4711", Soap.Text("SaveDeleteHistory", "DOc", doc, "TranNo", 4711))
        Assert.Equal("4711", Soap.Col(Soap.Query("select TranNO from TBS_DELETE_HISTORY where HeaderDoc = '" & doc & "'").Single(), "TranNO"))
    End Sub

    <Fact>
    Public Sub BHouseAndOtherDatabaseQueriesRunOnTheirOwnDatabases()
        Dim table = "bh" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' CREATE TABLE is expected to answer -1 and the one-row insert 1. The last check looks in
        ' the main database's pg_tables to prove the table was made only in the BHouse database.
        Assert.Equal("-1", Soap.Text("UpdateQueryToBHouse", "StrQry", "create table " & table & " (Name varchar(20))"))
        Assert.Equal("1", Soap.Text("UpdateQueryToBHouse", "StrQry", "insert into " & table & " values ('bhouse')"))
        Assert.Equal("bhouse", Soap.Col(Soap.Call("ExecuteQueryToBHouse", "StrQry", "select * from " & table).Descendants("Table").Single(), "Name"))
        Assert.Single(Soap.Call("ReturnDatasetFromQuery_FromBHouseDB", "StrQry", "select * from " & table).Descendants("Table"))
        Assert.Equal("OtherDB", Soap.Col(Soap.Call("ReturnDatasetFromQuery_FromOtherDB", "StrQry", "select current_database() as Name").Descendants("Table").Single(), "Name"))
        Assert.Empty(Soap.Query("select * from pg_tables where tablename = '" & table & "'"))
    End Sub

    <Fact>
    Public Sub UploadFileWritesUnderTheUploadFolderAndRefusesAnEscape()
        ' The upload folder must be FileUpload/Files/ under the source folder, ending in a slash,
        ' so folder & name is the full path the service reports.
        Dim folder = Soap.Text("GetServerURL")
        Assert.Equal(Path.Combine(Soap.SrcDir, "FileUpload/Files/"), folder)
        Dim name = "up" & Guid.NewGuid().ToString("N") & ".bin"
        Dim bytes As Byte() = {1, 2, 3, 250}
        Assert.Equal(folder & name, Soap.Text("UploadFile", "f", bytes, "fileName", name))
        Assert.Equal(bytes, File.ReadAllBytes(folder & name))
        File.Delete(folder & name)

        ' A name starting with ../ must give Nothing, and no file may appear one level up in
        ' FileUpload.
        Assert.Null(Soap.Text("UploadFile", "f", bytes, "fileName", "../" & name))
        Assert.False(File.Exists(Path.Combine(Soap.SrcDir, "FileUpload", name)))
    End Sub

    <Fact>
    Public Sub MakeDirCreatesThePublicFolder()
        Dim folder = Path.Combine(Soap.SrcDir, "Public")
        ' Deleting the folder first means its existence afterwards can only come from makeDir.
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Soap.Call("makeDir")
        Assert.True(Directory.Exists(folder))
    End Sub

    <Fact>
    Public Sub SaveUserdtlsinXmlAddsThenUpdatesTheScreenRow()
        Dim screen = "S" & Guid.NewGuid().ToString("N")
        ' The same screen is saved twice with different positions. Exactly one row in UserDtl.xml
        ' holding the second position shows the second save updated the row instead of adding one.
        For Each position In {"10,20", "30,40"}
            Dim ds As New DataSet("NewDataSet")
            Dim table = ds.Tables.Add("UserDtl")
            For Each column In {"ScreenI", "ScreenP", "ScreenL"}
                table.Columns.Add(column)
            Next
            table.Rows.Add(screen, position, "Grid")
            Soap.Call("SaveUserdtlsinXml", "ds", ds)
        Next
        Dim stored As New DataSet()
        stored.ReadXml(Path.Combine(Soap.SrcDir, "bin", "UserDtl.xml"))
        Dim rows = stored.Tables(0).Select("ScreenI = '" & screen & "'")
        Assert.Single(rows)
        Assert.Equal("30,40", CStr(rows(0)("ScreenP")))
    End Sub

    <Fact>
    Public Sub CityMasterSaveInsertsThenEditsKeepingTheId()
        ' City_Id 0 with OpType New inserts and must return a positive id. The Edit call then
        ' sends that id and must return it unchanged while replacing the name and code.
        Dim id = Soap.Text("CityMasterSave", "xmlDoc", Soap.Doc("TBS_CITY_MST", {"City_Id", 0, "City_Code", 7, "City_Name", "Madurai",
            "Created_By", 1, "Created_Date", "12/15/2026", "Active", "Y", "IsSecondary", "N", "OpType", "New"}))
        Assert.True(CInt(id) > 0, id)
        Dim row = Soap.Query("select * from TBS_CITY_MST where City_Id = " & id).Single()
        Assert.Equal("Madurai", Soap.Col(row, "City_Name"))

        Assert.Equal(id, Soap.Text("CityMasterSave", "xmlDoc", Soap.Doc("TBS_CITY_MST", {"City_Id", id, "City_Code", 8, "City_Name", "Salem",
            "Modify_By", 2, "Modify_Date", "12/16/2026", "Active", "Y", "IsSecondary", "N", "OpType", "Edit"})))
        row = Soap.Query("select * from TBS_CITY_MST where City_Id = " & id).Single()
        Assert.Equal("Salem", Soap.Col(row, "City_Name"))
        Assert.Equal("8", Soap.Col(row, "City_Code"))
    End Sub
End Class
