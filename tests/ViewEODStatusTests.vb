''' <summary>
''' Drives the OM_ViewEODStatus screen through FnRun with requests built by FnRequest, expecting
''' "-1" in the first result slot and screen XML or list data after it; the "db" collection keeps
''' these tests off parallel runs with other collection members.
''' </summary>
<Collection("db")>
Public Class ViewEODStatusTests
    <Fact>
    Public Sub InitPageReturnsTheScreen()
        Dim arrRes() As String = FnRun("OM_ViewEODStatus", "FnInitPage", FnRequest("ViewEODStatus"))
        Assert.Equal("-1", arrRes(0))
        Assert.Contains("<Freq>D</Freq>", arrRes(1))
    End Sub

    <Fact>
    Public Sub ListItemsComeFromTheDatabase()
        ' The FREQ list comes back as XML text, so it is parsed into a DataSet before counting
        ' rows.
        Dim ds = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(CStr(FnRun("OM_ViewEODStatus", "FnRtnListItem", FnRequest("ViewEODStatus"), "FREQ")))
        Assert.Equal(6, ds.Tables(0).Rows.Count)
        Assert.Equal("Daily", CStr(ds.Tables(0).Rows(0)("Description")))
    End Sub

    <Fact>
    Public Sub SetToDBAndUIEventReturnTheScreen()
        ' The same request XML, carrying Freq=W, feeds both calls, so W appearing in the event
        ' result shows the value passed through.
        Dim strXml As String = FnRequest("ViewEODStatus", "TBLCONTROL.Freq=W")
        Dim arrSet() As String = FnRun("OM_ViewEODStatus", "FnSetToDB", strXml, "False")
        Dim arrEvt() As String = FnRun("OM_ViewEODStatus", "FnCallFrmUIEvent", strXml, "Freq", "OnChange")
        Assert.Equal("-1", arrSet(0))
        Assert.Equal("-1", arrEvt(0))
        Assert.Contains("<Freq>W</Freq>", arrEvt(1))
    End Sub
End Class
