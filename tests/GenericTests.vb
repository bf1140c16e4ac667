Imports Xunit

' Jobs A9 and B2: settings read at start, and the city master.
Public Class GenericTests
    <Fact>
    Public Sub CityMasterSaveInsertsThenEditsKeepingTheId()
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
