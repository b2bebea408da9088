''' <summary>The rules and error paths that the jobs rest on.</summary>
Public Class RuleTests

    <Fact>
    Sub LoadDropsTheMainReportsSavedValuesAndSubreportParametersAreReachedByNameOnly()
        Dim report = Open()
        ' Loading dropped the main report's saved Depuis value. The subreport's Numero keeps its
        ' saved 1.
        Assert.Contains("Parameter Depuis: no value", Export(report))
        Assert.Contains("Parameter Numero: 1", Export(report))
        report.ParamValue("Numero") = 7
        Assert.Contains("Parameter Numero: 7", Export(report))
        Assert.False(report.IsOptionalParam("Numero"))
        ' ParamType knows only the main report's parameters, so a subreport's parameter throws.
        ' IsOptionalParam answers False for it instead.
        Assert.Throws(Of Exception)(Function() report.ParamType("Numero"))
        Assert.Throws(Of Exception)(Function() report.IsOptionalParam("Inconnu"))
    End Sub

    <Fact>
    Sub ParamTypeGivesNumberAndTakesADateTimeForADate()
        ' Neither report element has a Name. A DateTime parameter is reported as Date.
        Dim report = Open("<Report><Parameter Name='N' Type='Number' /><Parameter Name='T' Type='DateTime' /></Report>")
        Assert.Equal(ICrystalReport.en_ParamType.Number, report.ParamType("N"))
        Assert.Equal(ICrystalReport.en_ParamType.Date, report.ParamType("T"))
    End Sub

    <Fact>
    Sub TransactionModeRewritesTheConnectionsThatReplaceConTypeChooses()
        Dim report = Open()
        report.setTrustedLogon("", "")
        report.setLogon("HANA", "SBO", "u", "p", ICrystalReport.en_ModeCnx.Transaction)
        Dim text = Export(report)
        ' Transaction mode kept the integrated security turned on by the trusted logon with empty
        ' server and database.
        Assert.Contains("Connection HANA, SBO, user u, integrated security True", text)
        Assert.Contains("Connection DRIVER={HDBODBC}, B1, user u", text)
        ' With the default ReplaceConType no table gets the proxy connection string.
        Assert.DoesNotContain("B1CRHPROXY32", text)
        report.ReplaceConType = ICrystalReport.en_ReplaceConType.OnlyTransaction
        report.setLogon("HANA2", "SBO2", "u", "p", ICrystalReport.en_ModeCnx.Transaction)
        text = Export(report)
        Assert.Contains("Connection HANA, SBO, user u", text)
        Assert.Contains("Connection HANA2, SBO2, user u", text)
        ' With OnlyTransaction the main connection stays HANA/SBO, one connection moves to
        ' HANA2/SBO2, and FACTURES gets the string.
        Assert.Contains("Table FACTURES: DRIVER={B1CRHPROXY32};SERVERNODE=HANA2;DATABASE=SBO2", text)
    End Sub

    <Fact>
    Sub NormalModeTurnsIntegratedSecurityOffAndKeepsWhatIsNotGiven()
        Dim report = Open()
        report.setTrustedLogon("SRV2", "PROD")
        report.setLogon("SRV3", "", "", "")
        ' The empty database and user kept PROD and lecteur. Normal mode turned integrated
        ' security off.
        Assert.Contains("Connection SRV3, PROD, user lecteur, integrated security False", Export(report))
        report.setTrustedLogon("SRV2", "PROD")
        report.setLogon("", "", "admin", "pw")
        Assert.Contains("Connection SRV2, PROD, user admin, integrated security False", Export(report))
    End Sub

    <Fact>
    Sub PreviewSaysWhenThereIsNoDataButShowsEngineErrorsInTheViewer()
        ' With no rows, a message box opens instead of the viewer.
        Assert.IsNotType(Of DalneTra.frmCRWViewer)(Window(Sub() Open(Empty).Preview()))
        ' Rows in a subreport alone are enough to open the viewer.
        Assert.IsType(Of DalneTra.frmCRWViewer)(Window(Sub() Open("<Report><Subreport><Row>1</Row></Subreport></Report>").Preview()))
        Dim missingClient = DalneTra.CrystalLibTools.init("Tests").loadreport(NewFile(Ventes))
        Window(Sub() missingClient.Preview())
        ' The engine error for the missing Client is shown inside the viewer rather than thrown.
        Assert.Contains("Parameter Client: no value", ShownText)
    End Sub

    <Fact>
    Sub PrintToShowsAPrinterFailureOrThrowsItInSilentModeAndPrintsNothingWhenRefused()
        Dim printer = Guid.NewGuid().ToString("N")
        ' A folder with the printer file's name makes every print to this printer fail.
        Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), printer & ".txt"))
        ' The failure appears in a message box, and PrintTo still returns True.
        Assert.Equal("Tests", Window(Sub() Assert.True(Open().PrintTo(printer))).Text)
        Assert.Null(Window(Sub() Assert.ThrowsAny(Of Exception)(Function() Open(silent:=True).PrintTo(printer))))
        Dim other = Guid.NewGuid().ToString("N")
        Assert.Null(Window(Sub() Assert.True(Open(silent:=True).PrintTo(other))))
        Dim printedBefore = Printed(other)
        Assert.Contains("copies 1", printedBefore)
        Window(Sub() Assert.True(Open().PrintTo(other, True)), DialogResult.No)
        ' Answering No printed nothing more.
        Assert.Equal(printedBefore, Printed(other))
    End Sub

End Class
