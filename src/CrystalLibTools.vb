Imports IXVINOR_CrystalInterface

''' <summary>
''' Wraps the Crystal Reports engine behind the ICrystalDefinition interfaces so callers open a
''' report file, set parameters and database logon, then preview, print, count rows or export
''' it. Callers first get a tools object from init, which records the application name, and then
''' call loadreport for each file. loadreport checks the path and creates a nested Report
''' object. It copies AppName and the current SilentMode into that Report, and the Report then
''' loads the file into its own ReportDocument. Every later call works on that one document and
''' its subreports, and Dispose should be called when the caller is done with it.
''' </summary>
Public Class CrystalLibTools

    Implements ICrystalDefinition
    Public Property SilentMode() As Boolean Implements ICrystalDefinition.SilentMode
        Get
            Return _SilentMode
        End Get
        Set(ByVal value As Boolean)
            ' The value is copied into each Report only when loadreport runs, so changing it
            ' later has no effect on reports already loaded.
            _SilentMode = value
        End Set
    End Property
    Private _SilentMode As Boolean = False
    Private AppName As String

    ''' <summary>
    ''' Being private, this constructor forces callers through init. It builds a throwaway
    ''' Report, which creates and disposes one ReportDocument while the tools object is
    ''' constructed.
    ''' </summary>
    Private Sub New()
        Dim R As New Report
        R.Dispose()

    End Sub

    Public Function RuntimeCrystalReportVersion() As String Implements ICrystalDefinition.RuntimeCrystalReportVersion
        ' Returns a fixed string, whatever Crystal runtime is actually installed.
        Return "12"
    End Function

    ''' <summary>
    ''' Any exception raised while constructing the object is swallowed, and the caller gets
    ''' Nothing instead, so callers must test the result.
    ''' </summary>
    Public Shared Function init(ByVal pAppName As String) As CrystalLibTools
        Try
            Dim objClassLib As New CrystalLibTools
            objClassLib.AppName = pAppName
            Return objClassLib
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Function loadreport(ByVal pfileName As String) As ICrystalDefinition.ICrystalReport Implements ICrystalDefinition.loadreport
        ' The existence check runs first, so a missing file always reports that error, even
        ' when its path would also fail the prefix test below.
        If Not System.IO.File.Exists(pfileName) Then
            Throw New Exception("Le fichier '" & pfileName & "' n'existe pas!")
        End If
        If pfileName.StartsWith("\\\") Then Throw New Exception("Le chemin du fichier '" & pfileName & "' commence par '\\\' et n'est pas conforme au chemin réseau!")

        Dim RT As New Report
        RT.AppName = AppName
        RT.SilentMode = _SilentMode
        RT.load(pfileName)

        Return RT
    End Function


    Public Class Report

        Implements ICrystalDefinition.ICrystalReport
        Friend AppName As String
        ''' <summary>
        ''' Each Report owns one ReportDocument for its whole life. Every method below reads or
        ''' changes it, and Dispose closes it.
        ''' </summary>
        Private M As CrystalDecisions.CrystalReports.Engine.ReportDocument = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Friend SilentMode As Boolean
        ''' <summary>
        ''' Holds only the main report's parameters, keyed by name. Subreport parameters are
        ''' left out, although ParamValue and IsOptionalParam can still find them through
        ''' M.ParameterFields.
        ''' </summary>
        Private ReportParams As New Dictionary(Of String, CrystalDecisions.Shared.ParameterField)

        Public Sub load(ByVal pfileName As String) Implements ICrystalDefinition.ICrystalReport.load
            ' OpenReportByTempCopy makes the engine work on a temporary copy of the file
            ' rather than on the file itself.
            M.Load(pfileName, CrystalDecisions.Shared.OpenReportMethod.OpenReportByTempCopy)
            ReportParams.Clear()
            For Each P As CrystalDecisions.Shared.ParameterField In M.ParameterFields
                ' A parameter belongs to the main report when its ReportName equals the
                ' document name. Clearing HasCurrentValue drops any value saved in the file,
                ' so the caller must supply fresh values.
                If P.ReportName = M.Name Then
                    ReportParams.Add(P.Name, P)
                    P.HasCurrentValue = False
                End If
            Next

        End Sub
        WriteOnly Property ParamValue(ByVal ParamName As String) As Object Implements ICrystalDefinition.ICrystalReport.ParamValue
            Set(ByVal value As Object)
                ' Searches every parameter field, including subreport ones. The first field
                ' whose name matches decides the outcome, and the property then exits.
                For Each Param As CrystalDecisions.Shared.ParameterField In M.ParameterFields
                    If ParamName = Param.Name Then
                        ' Nothing clears the value and marks it as no value only when the
                        ' prompt is optional. For a required parameter, Nothing leaves the
                        ' current value unchanged and raises no error.
                        If value Is Nothing Then
                            If M.ParameterFields(ParamName).IsOptionalPrompt Then
                                M.ParameterFields(ParamName).CurrentValues.Clear()
                                M.ParameterFields(ParamName).CurrentValues.IsNoValue = True
                            End If
                        ElseIf Param.ReportName = M.Name Then
                            M.SetParameterValue(Param.Name, value)
                        Else
                            M.SetParameterValue(Param.Name, value, Param.ReportName)
                        End If
                        Exit Property
                    End If
                Next
                ' Reached only when no field has that exact, case-sensitive name.
                Throw New Exception("Aucun paramètre de nom " & ParamName)
            End Set
        End Property

        ReadOnly Property IsOptionalParam(ByVal ParamName As String) As Boolean Implements ICrystalDefinition.ICrystalReport.IsOptionalParam
            Get
                For Each Param As CrystalDecisions.Shared.ParameterField In M.ParameterFields
                    If ParamName = Param.Name Then
                        Return M.ParameterFields(ParamName).IsOptionalPrompt
                    End If
                Next
                Throw New Exception("Aucun paramètre de nom " & ParamName)
            End Get
        End Property

        ReadOnly Property Params() As Collection Implements ICrystalDefinition.ICrystalReport.Params
            Get
                ' Returns the main-report parameter names in load order, in a one-based VB
                ' Collection.
                Dim res As New Collection
                For Each k As String In ReportParams.Keys
                    res.Add(k)
                Next
                Return res
            End Get
        End Property

        ReadOnly Property ParamType(ByVal ParamName As String) As ICrystalDefinition.ICrystalReport.en_ParamType Implements ICrystalDefinition.ICrystalReport.ParamType
            Get
                Dim P As CrystalDecisions.Shared.ParameterField
                ' Unlike ParamValue, this lookup sees only the main-report parameters gathered
                ' by load.
                If ReportParams.ContainsKey(ParamName) Then
                    P = ReportParams(ParamName)
                Else
                    Throw New Exception("Aucun paramètre de nom " & ParamName)
                End If

                Select Case P.ParameterValueType
                    Case CrystalDecisions.Shared.ParameterValueKind.StringParameter
                        Return ICrystalDefinition.ICrystalReport.en_ParamType.String
                    Case CrystalDecisions.Shared.ParameterValueKind.NumberParameter
                        Return ICrystalDefinition.ICrystalReport.en_ParamType.Number
                    ' Date and DateTime parameters both map to the same Date kind.
                    Case CrystalDecisions.Shared.ParameterValueKind.DateParameter, CrystalDecisions.Shared.ParameterValueKind.DateTimeParameter
                        Return ICrystalDefinition.ICrystalReport.en_ParamType.Date
                End Select
            End Get
        End Property

        Public Sub Preview() Implements ICrystalDefinition.ICrystalReport.Preview
            ' Silent mode forbids any window, so this check runs before the viewer is created.
            If SilentMode Then Throw New Exception("Impossible de prévisualiser un rapport lorsque silent mode est définit")
            Try
                Using frm As New frmCRWViewer()
                    frm.AppName = AppName
                    ' IIf evaluates both arguments. The file name becomes the window title only
                    ' when the report has an empty title.
                    frm.Text = IIf(M.SummaryInfo.ReportTitle = "", M.FileName, M.SummaryInfo.ReportTitle)
                    frm.TopMost = True
                    Try
                        frm.report = M

                        ' Refreshing runs the query, so the row count below reflects current data.
                        M.Rows.Refresh()
                        ' The message is shown only when there are no subreports and no rows. If
                        ' a report has one subreport, the viewer opens even with no main rows.
                        If M.Subreports.Count = 0 And M.Rows.Count = 0 Then
                            MsgBox("Aucune donnée trouvée", MsgBoxStyle.Information)
                            Exit Sub
                        End If
                        frm.ShowDialog()
                    Catch ex As Exception
                        ' If the refresh or the checks throw, the viewer is still shown, so the
                        ' engine can surface its own prompt or error there.
                        frm.ShowDialog()
                        Exit Sub
                    End Try
                End Using

            Catch ex As Exception
                ' Failures while creating or showing the form are reported in a message box
                ' and are not rethrown.
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            End Try
        End Sub

        Public Function PrintTo(ByVal pPrinterName As String, Optional ByVal pWithconfirmation As Boolean = False, Optional ByVal pNbCopy As Integer = 1) As Boolean Implements ICrystalDefinition.ICrystalReport.PrintTo
            ' Printing without confirmation is allowed in silent mode. Only the confirmation
            ' dialog is refused.
            If pWithconfirmation AndAlso SilentMode Then
                Throw New Exception("Impossible de demander une confirmation en mode silencieux")
            End If

            Using frm As New frmCRWViewer()
                frm.AppName = AppName
                frm.report = M
                frm.Text = IIf(M.SummaryInfo.ReportTitle = "", M.FileName, M.SummaryInfo.ReportTitle)
                M.Rows.Refresh()
                ' Uses the same no-data test as Preview. False tells the caller that nothing was
                ' printed.
                If M.Subreports.Count = 0 And M.Rows.Count = 0 Then
                    Return False
                End If
                If pWithconfirmation = True Then
                    ' The form handles the confirmation. pNbCopy is not passed on this path, and
                    ' True means only that data existed.
                    frm.AskForPrint(pPrinterName)
                    Return True
                End If

                frm.PrintToPrinter(pPrinterName, pNbCopy, SilentMode)
                Return True
            End Using
        End Function

        Public Sub ExportToFile(ByVal pExportFileName As String) Implements ICrystalDefinition.ICrystalReport.ExportToFile
            ' The match ignores case, and each extension is tested in turn. A name with any
            ' other extension is refused.
            If Not {".pdf", ".xls", ".doc", ".rtf", ".html", ".htm"}.Contains(LCase(System.IO.Path.GetExtension(pExportFileName))) Then Throw New Exception("Le format d'export du fichier '" & pExportFileName & "' n'est pas géré!")
            If LCase(pExportFileName).EndsWith(".pdf") Then M.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, pExportFileName)
            If LCase(pExportFileName).EndsWith(".xls") Then M.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.Excel, pExportFileName)
            If LCase(pExportFileName).EndsWith(".doc") Then M.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.WordForWindows, pExportFileName)
            If LCase(pExportFileName).EndsWith(".rtf") Then M.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.RichText, pExportFileName)
            ' "a.html" matches only this test, because it does not end with ".htm". "a.htm"
            ' gets the older HTML format.
            If LCase(pExportFileName).EndsWith(".html") Then M.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.HTML40, pExportFileName)
            If LCase(pExportFileName).EndsWith(".htm") Then M.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.HTML32, pExportFileName)
        End Sub

        Public Sub setLogon(ByVal Server As String, ByVal Db As String, ByVal Login As String, ByVal pass As String, Optional ByVal pMode As ICrystalDefinition.ICrystalReport.en_ModeCnx = ICrystalDefinition.ICrystalReport.en_ModeCnx.Normal) Implements ICrystalDefinition.ICrystalReport.setLogon
            ' Connection settings are rewritten for the main report first and then for each
            ' subreport. The last argument passed as False means credentials are used, not
            ' integrated security.
            setLogon(M, Server, Db, Login, pass, False, pMode)
            Dim i As Integer, ix As Integer
            For i = 0 To M.Subreports.Count - 1
                setLogon(M.Subreports(i), Server, Db, Login, pass, False, pMode)
            Next

            ' With both login and password set, it scans every connection of the main report
            ' and its subreports. The flag becomes True as soon as any connection's UserID or
            ' Password differs from the ones given. For example, two connections where one
            ' still has another password cause SetDatabaseLogon on all documents. If all
            ' already match, nothing more is done.
            If Login <> "" AndAlso pass <> "" Then
                Dim bLoginDiffers As Boolean = False
                For ix = 0 To M.DataSourceConnections.Count - 1
                    With M.DataSourceConnections(ix)
                        bLoginDiffers = bLoginDiffers OrElse .UserID <> Login OrElse .Password <> pass
                    End With
                Next
                For i = 0 To M.Subreports.Count - 1
                    For ix = 0 To M.Subreports(i).DataSourceConnections.Count - 1
                        With M.Subreports(i).DataSourceConnections(ix)
                            bLoginDiffers = bLoginDiffers OrElse .UserID <> Login OrElse .Password <> pass
                        End With
                    Next
                Next
                If bLoginDiffers Then
                    M.SetDatabaseLogon(Login, pass)
                    For i = 0 To M.Subreports.Count - 1
                        M.Subreports(i).SetDatabaseLogon(Login, pass)
                    Next
                End If
            End If

        End Sub

        Public Sub setTrustedLogon(ByVal Server As String, ByVal Db As String, Optional ByVal IntegratedSecurity As Boolean = True) Implements ICrystalDefinition.ICrystalReport.setTrustedLogon
            ' Passes empty credentials. When IntegratedSecurity is False, the helper falls
            ' through to SetConnection with integrated security off and no login.
            setLogon(M, Server, Db, "", "", IntegratedSecurity, ICrystalDefinition.ICrystalReport.en_ModeCnx.Normal)
            For i As Integer = 0 To M.Subreports.Count - 1
                setLogon(M.Subreports(i), Server, Db, "", "", IntegratedSecurity, ICrystalDefinition.ICrystalReport.en_ModeCnx.Normal)
            Next

        End Sub

        Private Sub setLogon(ByRef report As CrystalDecisions.CrystalReports.Engine.ReportDocument, _
                             ByVal Server As String, _
                             ByVal Db As String, _
                             ByVal Login As String, _
                             ByVal Pass As String, _
                             ByVal UseTrusted As Boolean, _
                             ByVal pMode As ICrystalDefinition.ICrystalReport.en_ModeCnx _
                             )
            ' Table connection strings are rewritten only in Transaction mode, only when the
            ' replace type allows transaction connections, and only when both server and
            ' database are given. With the default ExcludeTransaction, this block never runs.
            If pMode = ICrystalDefinition.ICrystalReport.en_ModeCnx.Transaction AndAlso _replaceConType <> ICrystalDefinition.ICrystalReport.en_ReplaceConType.ExcludeTransaction Then
                If Server <> "" AndAlso Db <> "" Then
                    For p As Integer = 0 To report.Database.Tables.Count - 1
                        report.Database.Tables(p).LogOnInfo.ConnectionInfo.LogonProperties.Set("Connection String", "DRIVER={B1CRHPROXY32};SERVERNODE=" & Server & ";DATABASE=" & Db)
                    Next
                End If
            End If
            For p As Integer = 0 To report.DataSourceConnections.Count - 1
                With report.DataSourceConnections(p)
                    ' Chooses which connections to rewrite. None takes all of them.
                    ' OnlyTransaction takes those whose ServerName starts with "DRIVER=", in
                    ' any case, and ExcludeTransaction takes all the others.
                    If _replaceConType = ICrystalDefinition.ICrystalReport.en_ReplaceConType.None _
                       OrElse (_replaceConType = ICrystalDefinition.ICrystalReport.en_ReplaceConType.OnlyTransaction And .ServerName.ToUpper.StartsWith("DRIVER=")) _
                       OrElse (_replaceConType = ICrystalDefinition.ICrystalReport.en_ReplaceConType.ExcludeTransaction And Not .ServerName.ToUpper.StartsWith("DRIVER=")) Then

                        ' An empty argument keeps the connection's own server or database.
                        Dim ConServer As String = IIf(Server = "", .ServerName, Server)
                        Dim ConDb As String = IIf(Db = "", .DatabaseName, Db)

                        If UseTrusted Then
                            .SetConnection(ConServer, ConDb, True)
                        Else
                            If Login <> "" AndAlso Pass <> "" Then
                                ' Integrated security is switched off explicitly only in
                                ' Normal mode. In Transaction mode, the connection keeps its
                                ' current setting.
                                If pMode = ICrystalDefinition.ICrystalReport.en_ModeCnx.Normal Then
                                    .IntegratedSecurity = False
                                End If
                                .SetConnection(ConServer, ConDb, Login, Pass)
                            Else
                                .SetConnection(ConServer, ConDb, False)
                            End If
                        End If
                    End If
                End With
            Next
        End Sub

        Public Function getRowsCount() As Integer Implements ICrystalDefinition.ICrystalReport.getRowsCount
            ' Runs the query again on each call and counts only main-report rows, so subreport
            ' data is never included.
            M.Rows.Refresh()
            Return M.Rows.Count
        End Function

        Public Sub Dispose() Implements ICrystalDefinition.ICrystalReport.Dispose
            ' The document is closed before it is disposed. The Report must not be used after
            ' this call.
            M.Close()
            M.Dispose()
        End Sub

        ''' <summary>
        ''' The default is ExcludeTransaction, so unless a caller changes it, only connections
        ''' whose ServerName does not start with "DRIVER=" are rewritten.
        ''' </summary>
        Private _replaceConType As ICrystalDefinition.ICrystalReport.en_ReplaceConType = ICrystalDefinition.ICrystalReport.en_ReplaceConType.ExcludeTransaction
        Public Property ReplaceConType() As ICrystalDefinition.ICrystalReport.en_ReplaceConType Implements ICrystalDefinition.ICrystalReport.ReplaceConType
            Get
                Return _replaceConType
            End Get
            Set(ByVal value As ICrystalDefinition.ICrystalReport.en_ReplaceConType)
                _replaceConType = value
            End Set
        End Property
    End Class

End Class
