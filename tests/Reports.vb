<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: small report files in the stand-in's XML form, and what a report
''' exports, prints or shows in a window.
''' </summary>
Module Reports

    Public Const Ventes As String = "<Report Name='Ventes' Title='Ventes du mois'>
  <Parameter Name='Client' Type='String' />
  <Parameter Name='Depuis' Type='Date' Optional='true' Value='2026-01-01' />
  <Connection Server='SRV1' Database='GESCOM' User='lecteur' Password='secret' />
  <Table Name='FACTURES' />
  <Row>Dupont;120.50</Row>
  <Row>Durand;80.00</Row>
  <Subreport Name='Lignes'>
    <Parameter Name='Numero' Type='Number' Value='1' />
    <Connection Server='DRIVER={HDBODBC}' Database='B1' />
    <Table Name='LIGNES' />
    <Row>1;Vis</Row>
  </Subreport>
</Report>"

    Public Const Empty As String = "<Report Name='Vide'><Connection Server='SRV1' Database='GESCOM' /></Report>"

    Function NewFile(ByVal content As String) As String
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")
        System.IO.File.WriteAllText(file, content)
        Return file
    End Function

    ''' <summary>Loads the report as a calling program does; Ventes gets its required Client.</summary>
    Function Open(Optional ByVal xml As String = Ventes, Optional ByVal silent As Boolean = False) As ICrystalReport
        Dim tools = DalneTra.CrystalLibTools.init("Tests")
        tools.SilentMode = silent
        Dim report = tools.loadreport(NewFile(xml))
        If xml = Ventes Then report.ParamValue("Client") = "Dupont"
        Return report
    End Function

    ''' <summary>What ExportToFile writes to a file of that extension, or Nothing where it writes none.</summary>
    Function Export(ByVal report As ICrystalReport, Optional ByVal extension As String = ".pdf") As String
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & extension)
        report.ExportToFile(file)
        Return If(System.IO.File.Exists(file), System.IO.File.ReadAllText(file), Nothing)
    End Function

    ''' <summary>What the stand-in's printer of that name has printed so far.</summary>
    Function Printed(ByVal printer As String) As String
        Dim file As String = Path.Combine(Path.GetTempPath(), printer & ".txt")
        Return If(System.IO.File.Exists(file), System.IO.File.ReadAllText(file), "")
    End Function

    ''' <summary>The text of the controls of the window that Window last answered.</summary>
    Public ShownText As String

    ''' <summary>
    ''' Runs the action, and answers the first window that it opens (the viewer or a message box),
    ''' which closes it. Returns that window, or Nothing where none opened.
    ''' </summary>
    Function Window(ByVal action As Action, Optional ByVal answer As DialogResult = DialogResult.Cancel) As Form
        Dim shown As Form = Nothing
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       If Application.OpenForms.Count = 0 Then Exit Sub
                                       timer.Stop()
                                       shown = Application.OpenForms(0)
                                       ShownText = String.Join(Environment.NewLine, shown.Controls.Cast(Of Control)().Select(Function(c) c.Text))
                                       shown.DialogResult = answer
                                   End Sub
            timer.Start()
            action()
        End Using
        Return shown
    End Function

End Module
