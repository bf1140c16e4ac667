' Holds shared helpers for a web application. When the module loads, it asks WovenService for the
' "Decimal" setting and turns it into a numeric format string. Other helpers turn an XmlDocument
' into a DataSet, check that a DataSet has usable first-table rows, and round doubles through
' en-US number formatting.
Imports System.Xml
Imports CALLAVEL.CORE
Imports System.Globalization
Imports Newtonsoft.Json.Linq


Module modCommon
    Private Service As WovenService = New WovenService()

    Public Gen_Reqd_Roundoff As String = Service.GET_DecimalParameters("Decimal")
    Public Gen_Roundoff_Format As String = Get_Decimal_Format(CInt(Gen_Reqd_Roundoff))

    Public Update_Visible As Boolean = False
    Public ServerTransientStorage As String = "~/TransientStorage/"
    Public Server_FilesUpload As String = "~/FileUpload/Files/"
    Public Server_FilesUpload1 As String = "~/Public/"

    Public Function cnvtToDs(ByVal xdoc As XmlDocument) As DataSet
        cnvtToDs = New DataSet()
        Dim xNode1 As XmlNode
        Dim xNode2 As XmlNode
        Dim Dtable As DataTable
        Dim Drow As DataRow
        Dim i As Long
        If xdoc.DocumentElement.HasChildNodes Then
            For Each xNode1 In xdoc.DocumentElement.ChildNodes
                ' A new table starts at the first element of each name; later elements of that
                ' name add rows to it, wherever they stand.
                If Not cnvtToDs.Tables.Contains(xNode1.Name) Then
                    Dtable = New DataTable(xNode1.Name)
                    Drow = Dtable.NewRow()
                    For i = 0 To xNode1.ChildNodes.Count - 1
                        xNode2 = xNode1.ChildNodes.Item(CInt(i))
                        ' Columns come only from the first element of each name. Two children with
                        ' the same name there make Columns.Add throw.
                        Dtable.Columns.Add(xNode2.Name)
                        ' Values are trimmed and stored as untyped strings.
                        Drow(xNode2.Name) = Trim(xNode1.ChildNodes(CInt(i)).InnerText())
                    Next
                    Dtable.Rows.Add(Drow)
                    cnvtToDs.Tables.Add(Dtable)
                Else
                    Dtable = cnvtToDs.Tables(xNode1.Name)
                    Drow = Dtable.NewRow()
                    For i = 0 To xNode1.ChildNodes.Count - 1
                        xNode2 = xNode1.ChildNodes.Item(CInt(i))
                        ' If a later element has a child name that was not a column in the first
                        ' one, the row indexer throws.
                        Drow(xNode2.Name) = Trim(xNode1.ChildNodes(CInt(i)).InnerText())
                    Next
                    Dtable.Rows.Add(Drow)
                End If
            Next
        End If
        Return cnvtToDs
    End Function

    Public Function CheckData(ByVal AssDs As DataSet) As Boolean
        CheckData = False
        If AssDs.HasErrors Then : Exit Function : End If
        If AssDs.Tables.Count = 0 Then : Exit Function : End If
        ' Only the first table is checked for errors and rows. Any other tables are ignored.
        If AssDs.Tables(0).HasErrors Then : Exit Function : End If
        If AssDs.Tables(0).Rows.Count = 0 Then : Exit Function : End If
        CheckData = True
    End Function

    Function GetNumber(ByVal dblTot As Double, Optional ByVal intDec As Int16 = 2) As Double
        Dim ci As CultureInfo
        Dim nf As NumberFormatInfo

        ci = New CultureInfo("en-Us", False)
        nf = ci.NumberFormat
        nf.NumberDecimalDigits = intDec
        ' The value is rounded by formatting it and parsing it back. With intDec 2, 1234.5678
        ' becomes "1,234.57", which parses back to 1234.57.
        GetNumber = Double.Parse(dblTot.ToString("N", nf), nf)
    End Function

    ''' <summary>
    ''' Maps 0 through 10 to that many fixed decimals; for example, 3 gives "#0.000", so 2.5 shows
    ''' as "2.500". Any other value returns Nothing.
    ''' </summary>
    Public Function Get_Decimal_Format(ByVal Digits As Integer)
        Select Case Digits
            Case 0
                Return "#0"
            Case 1
                Return "#0.0"
            Case 2
                Return "#0.00"
            Case 3
                Return "#0.000"
            Case 4
                Return "#0.0000"
            Case 5
                Return "#0.00000"
            Case 6
                Return "#0.000000"
            Case 7
                Return "#0.0000000"
            Case 8
                Return "#0.00000000"
            Case 9
                Return "#0.000000000"
            Case 10
                Return "#0.0000000000"
        End Select
    End Function
End Module
