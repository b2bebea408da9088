''' <summary>One test a job of the library, run as a calling program runs it.</summary>
Public Class JobTests

    <Fact>
    Sub InitGivesToolsWhoseSilentModeGoesIntoReportsLoadedAfterIt()
        Dim tools = DalneTra.CrystalLibTools.init("Tests")
        Dim file = NewFile(Ventes)
        Dim before = tools.loadreport(file)
        ' Only `after` is loaded in silent mode. `before` keeps the mode that was in force when it
        ' was loaded.
        tools.SilentMode = True
        Dim after = tools.loadreport(file)
        before.ParamValue("Client") = "Dupont"
        ' `after` has no Client, so printing fails. In silent mode it throws and opens no window,
        ' not even the confirmation.
        Assert.Null(Window(Sub() Assert.Throws(Of Exception)(Sub() after.PrintTo("p", True))))
        ' The confirmation box takes its caption from the name given to init.
        Assert.Equal("Tests", Window(Sub() before.PrintTo("p", True), DialogResult.No).Text)
    End Sub

    <Fact>
    Sub LoadreportOpensAFileAndRefusesAMissingOrMisrootedPath()
        ' Counts only the main report's two rows; the subreport's row is left out.
        Assert.Equal(2, Open().getRowsCount())
        Dim tools = DalneTra.CrystalLibTools.init("Tests")
        Assert.Equal("Le fichier 'absent.xml' n'existe pas!", Assert.Throws(Of Exception)(Function() tools.loadreport("absent.xml")).Message)
        ' A missing path is reported as missing before its start is checked.
        Assert.Contains("n'existe pas", Assert.Throws(Of Exception)(Function() tools.loadreport("\\\absent.xml")).Message)
        ' Under Mono a backslash is part of a file name, so this names a file in the current folder.
        Dim misrooted = "\\\" & Guid.NewGuid().ToString("N") & ".xml"
        File.WriteAllText(misrooted, Ventes)
        Try
            ' An existing file whose path starts with three backslashes is refused with its own
            ' message.
            Assert.Contains("commence par '\\\'", Assert.Throws(Of Exception)(Function() tools.loadreport(misrooted)).Message)
        Finally
            File.Delete(misrooted)
        End Try
    End Sub

    <Fact>
    Sub ParamsListsTheMainReportsParametersWithTheirTypeAndOptionality()
        Dim report = Open()
        ' Lists the main report's parameters in file order; the subreport's Numero is not listed.
        Assert.Equal({"Client", "Depuis"}, report.Params.Cast(Of String)())
        Assert.Equal(ICrystalReport.en_ParamType.String, report.ParamType("Client"))
        Assert.Equal(ICrystalReport.en_ParamType.Date, report.ParamType("Depuis"))
        Assert.False(report.IsOptionalParam("Client"))
        Assert.True(report.IsOptionalParam("Depuis"))
    End Sub

    <Fact>
    Sub ParamValueSetsAValueAndNothingClearsOnlyAnOptionalOne()
        Dim report = Open()
        report.ParamValue("Depuis") = #3/1/2026#
        ' The export writes values with the invariant culture, which puts the month first.
        Assert.Contains("Parameter Depuis: 03/01/2026", Export(report))
        report.ParamValue("Depuis") = Nothing
        report.ParamValue("Client") = Nothing
        Dim text = Export(report)
        Assert.Contains("Parameter Depuis: no value", text)
        ' Nothing left the required Client at Dupont but cleared the optional Depuis.
        Assert.Contains("Parameter Client: Dupont", text)
        Assert.Equal("Aucun paramètre de nom Inconnu", Assert.Throws(Of Exception)(Sub() report.ParamValue("Inconnu") = 1).Message)
    End Sub

    <Fact>
    Sub SetLogonAndSetTrustedLogonRedirectTheConnections()
        Dim report = Open()
        report.setLogon("SRV2", "PROD", "admin", "pw")
        Dim text = Export(report)
        Assert.Contains("Connection SRV2, PROD, user admin, integrated security False", text)
        ' In Normal mode the subreport's connection keeps its server and database and takes only
        ' the new user.
        Assert.Contains("Connection DRIVER={HDBODBC}, B1, user admin, integrated security False", text)
        report.ReplaceConType = ICrystalReport.en_ReplaceConType.None
        report.setLogon("HANA", "SBO", "u", "p", ICrystalReport.en_ModeCnx.Transaction)
        text = Export(report)
        ' With ReplaceConType None, Transaction mode writes a connection string on the subreport's
        ' table.
        Assert.Contains("Table LIGNES: DRIVER={B1CRHPROXY32};SERVERNODE=HANA;DATABASE=SBO", text)
        Assert.Contains("Connection HANA, SBO, user u, integrated security False", text)
        report.setTrustedLogon("SRV3", "TEST")
        ' The trusted logon keeps user u and turns integrated security on.
        Assert.Contains("Connection SRV3, TEST, user u, integrated security True", Export(report))
    End Sub

    <Fact>
    Sub GetRowsCountCountsTheMainReportsRowsOnceRequiredParametersHaveValues()
        Dim tools = DalneTra.CrystalLibTools.init("Tests")
        Dim report = tools.loadreport(NewFile(Ventes))
        ' Client is required and has no value yet, so counting fails.
        Assert.ThrowsAny(Of Exception)(Function() report.getRowsCount())
        report.ParamValue("Client") = "Durand"
        Assert.Equal(2, report.getRowsCount())
    End Sub

    <Fact>
    Sub PreviewShowsTheReportInTheViewer()
        Dim viewer = Window(Sub() Open().Preview())
        Assert.IsType(Of DalneTra.frmCRWViewer)(viewer)
        ' The viewer window is titled with the report's title, not its name.
        Assert.Equal("Ventes du mois", viewer.Text)
        Assert.Contains("Row Durand;80.00", ShownText)
        ' A silent preview throws instead of showing the failure in a window.
        Assert.Null(Window(Sub() Assert.Throws(Of Exception)(Sub() Open(silent:=True).Preview())))
    End Sub

    <Fact>
    Sub PrintToPrintsItsCopiesStraightOrOnConfirmation()
        Dim printer = Guid.NewGuid().ToString("N")
        Dim report = Open()
        ' Without confirmation, the given number of copies prints at once.
        Assert.True(report.PrintTo(printer, pNbCopy:=2))
        Assert.Contains("Printer " & printer & ", copies 2" & Environment.NewLine & "Ventes du mois", Printed(printer))
        ' Answering Yes prints one copy.
        Assert.Equal("Tests", Window(Sub() Assert.True(report.PrintTo(printer, True)), DialogResult.Yes).Text)
        Assert.Contains("Printer " & printer & ", copies 1", Printed(printer))
        ' A report with no rows prints nothing and returns False.
        Assert.False(Open(Empty).PrintTo(printer))
        Assert.Null(Window(Sub() Assert.Throws(Of Exception)(Function() Open(silent:=True).PrintTo(printer, True))))
    End Sub

    <Fact>
    Sub ExportToFileChoosesTheFormatByTheExtension()
        Dim report = Open()
        For Each extensionAndFormat In {".pdf PortableDocFormat", ".xls Excel", ".doc WordForWindows", ".rtf RichText", ".html HTML40", ".htm HTML32"}
            Dim pair = extensionAndFormat.Split(" "c)
            Assert.StartsWith(pair(1) & Environment.NewLine & "Ventes du mois", Export(report, pair(0)))
        Next
        ' The extension is matched regardless of case.
        Assert.StartsWith("PortableDocFormat", Export(report, ".PDF"))
        ' An extension missing from the table throws.
        Assert.Throws(Of Exception)(Function() Export(report, ".txt"))
    End Sub

    <Fact>
    Sub DisposeClosesTheReport()
        Dim report = Open()
        report.Dispose()
        ' After Dispose the report is closed, so running it fails.
        Assert.ThrowsAny(Of Exception)(Function() report.getRowsCount())
    End Sub

End Class
